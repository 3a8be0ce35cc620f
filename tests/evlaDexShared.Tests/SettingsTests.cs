using System;
using System.Globalization;
using System.IO;
using evlaDex.Shared;
using evlaDex.Shared.Models;
using evlaDex.Shared.Services;
using Xunit;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace evlaDexShared.Tests
{
    public sealed class SettingsTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

        public SettingsTests() => Directory.CreateDirectory(_folder);

        public void Dispose() => Directory.Delete(_folder, true);

        [Fact]
        public void AppSettingsAreCreatedSavedAndLoadedBack()
        {
            var created = new AppSettings(_folder);
            Assert.True(File.Exists(created.FilePath));
            created.VendorName = "Vendor";
            created.CommandLine = "/MainFile=setup.exeÿ/S";
            created.ApplicationMajorVersionFilter = "";
            created.UseUninstallString = true;
            created.InstallationBehavior = InstallationBehavior.Any;
            created.SaveWithRetry();

            var loaded = new AppSettings(_folder, false);

            Assert.Equal("Vendor", loaded.VendorName);
            Assert.Equal("setup.exe", AppSettings.GetMainFile(loaded.CommandLine));
            Assert.Equal("%", loaded.ApplicationMajorVersionFilter);
            Assert.True(loaded.UseUninstallString);
            Assert.False(loaded.UninstallUseMainFile);
            Assert.Equal(InstallationBehavior.Any, loaded.InstallationBehavior);
        }

        [Fact]
        public void MissingFileIsNotCreatedWhenNotAskedAndBadEnumTextLoadsAsZero()
        {
            var settings = new AppSettings(_folder, false);
            Assert.False(File.Exists(settings.FilePath));
            Assert.Equal(InstallationBehavior.System, settings.InstallationBehavior);

            File.WriteAllText(settings.FilePath, "<Package><InstallationBehavior>Bogus</InstallationBehavior><VendorName /></Package>");
            new AppSettingsRepository().Load(settings);

            Assert.Equal(InstallationBehavior.User, settings.InstallationBehavior);
            Assert.Equal(string.Empty, settings.VendorName);
        }

        [Fact]
        public void SaveWithRetryGivesUpAfterMaxAttempts()
        {
            var repository = new FailingRepository();

            Assert.Throws<IOException>(() => new AppSettings().SaveWithRetry(repository, 3, 0));
            Assert.Equal(3, repository.Saves);
        }

        [Fact]
        public void UpdateMainFileReplacesTheArgumentInPlace()
        {
            var settings = new AppSettings { CommandLine = "/MainFile=a.exeÿ/S" };
            settings.UpdateMainFile("b.exe");
            Assert.Equal("/MainFile=b.exeÿ/S", settings.CommandLine);

            settings.CommandLine = "/Sÿ\"/mainfile=a.exe\"ÿ/Q";
            settings.UpdateMainFile("b.exe");
            Assert.Equal("/Sÿ\"/MainFile=b.exe\"ÿ/Q", settings.CommandLine);
        }

        [Fact]
        public void UpdateMainFileAddsTheArgumentWhenTheCommandLineHasNone()
        {
            var settings = new AppSettings { CommandLine = "/S" };
            settings.UpdateMainFile("b.exe");
            Assert.Equal("/Sÿ/MainFile=b.exe", settings.CommandLine);
        }

        [Fact]
        public void LocalizationCollectionRoundTripsAndFallsBackToDefault()
        {
            var file = Path.Combine(_folder, "sub", LOCALIZATION_FILENAME);
            var en = new LocalizedNotificationSettings(new CultureInfo("en"), true);
            var nl = new LocalizedNotificationSettings(new CultureInfo("nl"));
            nl.UpdateStrings.Header = "Kop";
            nl.InstallStrings.DefaultActionProceed = "Verder";
            var collection = new LocalizedNotificationSettingsCollection { en, nl };
            collection.Save(file);

            var loaded = new LocalizedNotificationSettingsCollection(file);

            Assert.Equal(2, loaded.Count);
            Assert.Equal("Kop", loaded.GetItem("nl").UpdateStrings.Header);
            Assert.Equal("Verder", loaded.GetItem("nl").InstallStrings.DefaultActionProceed);
            Assert.True(loaded.GetItem("NL").IsDefault);
            Assert.True(loaded.Exists("NL"));
            Assert.False(loaded.Remove(loaded.GetItem("en")));
            loaded.RemoveAt(0);
            Assert.Equal(2, loaded.Count);
        }

        [Fact]
        public void LocalizationSaveNeedsADefaultAndDeletesTheFileWhenEmpty()
        {
            var file = Path.Combine(_folder, LOCALIZATION_FILENAME);
            var collection = new LocalizedNotificationSettingsCollection { new LocalizedNotificationSettings(new CultureInfo("de")) };
            Assert.Throws<InvalidOperationException>(() => collection.Save(file));

            File.WriteAllText(file, "<Languages default=\"de\"><Language name=\"de\"><Install><Bogus /></Install></Language></Languages>");
            Assert.Empty(new LocalizedNotificationSettingsCollection(file));

            new LocalizedNotificationSettingsCollection().Save(file);
            Assert.False(File.Exists(file));
        }

        [Fact]
        public void TranslatorLooksUpByLanguageWithEnglishFallback()
        {
            Assert.Equal("&Close All and Update", Translator.Translate("es", LocalizableString.closeandupdate));
            Assert.Equal("days", Translator.Translate("xx", LocalizableString.days));
            Assert.NotEqual(Translator.Translate("en", LocalizableString.day), Translator.Translate(new CultureInfo("de-AT"), LocalizableString.day));
            Assert.Equal(string.Empty, Translator.Translate("de", (LocalizableString)9999));
            Assert.True(Translator.IsLanguageSupported(new CultureInfo("de-AT")));
            Assert.False(Translator.IsLanguageSupported("DE"));
            Assert.Throws<ArgumentException>(() => Translator.IsLanguageSupported(" "));
        }

        [Fact]
        public void ResetToDefaultFillsEveryIntentInTheCulturesLanguage()
        {
            var settings = new LocalizedNotificationSettings(new CultureInfo("fr"));
            Translator.ResetToDefault(settings);

            Assert.True(settings.InstallStrings.IsProperlyConfigured && settings.UninstallStrings.IsProperlyConfigured && settings.UpdateStrings.IsProperlyConfigured);
            Assert.Equal(Translator.Translate("fr", LocalizableString.header_update), settings.UpdateStrings.Header);
            Assert.Throws<ArgumentOutOfRangeException>(() => Translator.ResetToDefault(settings, (NotificationIntent)7));
        }

        private sealed class FailingRepository : IAppSettingsRepository
        {
            public int Saves;

            public void Load(AppSettings instance) { }

            public void Save(AppSettings instance)
            {
                Saves++;
                throw new IOException("locked");
            }
        }
    }
}
