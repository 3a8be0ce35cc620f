using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using evlaDex.Shared;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace BeldaVia
{
    /// <summary>
    /// What the PowerShell App Deployment Toolkit (PSADT) runners and prompts need from the package folder: the
    /// toolkit module, the notification texts and pictures, and the texts put into their commands.
    /// </summary>
    internal static class PsadtHelper
    {
        private const string AppIconFileName = "AppIcon.png";

        private static string PackageFolder => FileSystemHelper.GetCurrentFolder();

        /// <summary>
        /// The toolkit module sits in the package folder, where PsadtScriptRunner imports it from.
        /// </summary>
        internal static bool IsPsadtModulePresent() =>
            File.Exists(Path.Combine(PackageFolder, "PSAppDeployToolkit", "PSAppDeployToolkit.psd1"));

        /// <summary>
        /// The notification texts ask for a PSADT prompt through their branding; without a texts file, or with the
        /// legacy branding, the notification application is used.
        /// </summary>
        internal static bool IsPsadtNotificationRequested()
        {
            var path = ObdaDor.Helpers.LocalizationHelper.GetLocalizedStringPath(false);
            return path != null && GetPsadtNotificationStrings(path).BrandingType != BrandingType.Legacy;
        }

        internal static PsadtDeploymentType GetDeploymentType(ScriptRunnerEnums.EngineMode workMode) =>
            workMode == ScriptRunnerEnums.EngineMode.AppUninstallation ? PsadtDeploymentType.Uninstall : PsadtDeploymentType.Install;

        /// <summary>
        /// The names PSADT 3 gives its install phases.
        /// </summary>
        internal static string TranslateInstallPhase(PsadtInstallPhase installPhase)
        {
            switch (installPhase)
            {
                case PsadtInstallPhase.PreInstallation:
                    return "Pre-Installation";
                case PsadtInstallPhase.PostInstallation:
                    return "Post-Installation";
                default:
                    return "Installation";
            }
        }

        /// <summary>
        /// Runs a package script inside a PSADT session; ReplaceTokens fills in its tokens.
        /// </summary>
        internal static string GetPsadtScriptWrapperContent() =>
            "Open-ADTSession -AppVendor '%VendorName%' -AppName '%AppName%' -AppVersion '%AppVersion%'\r\n" +
            "try { . '%ScriptPath%' %ScriptArguments% } finally { Close-ADTSession }";

        internal static string ReplaceTokens(string script, string vendorName, string appName, string appVersion, string scriptPath, string scriptArguments) =>
            script.Replace("%VendorName%", EscapeSingleQuotes(vendorName))
                .Replace("%AppName%", EscapeSingleQuotes(appName))
                .Replace("%AppVersion%", EscapeSingleQuotes(appVersion))
                .Replace("%ScriptPath%", EscapeSingleQuotes(scriptPath))
                .Replace("%ScriptArguments%", scriptArguments ?? string.Empty);

        /// <summary>
        /// Fills the tokens of the notification texts, as the notification application does: %OrganizationName%,
        /// %ProductName%, %DeferralCount% and %DeferralDate%.
        /// </summary>
        internal static void ReplaceTokens(PsadtNotificationStrings text, Arguments arg, string organizationName, int? deferTimesRemaining, DateTime? deferDeadline)
        {
            string Replace(string value) => value?
                .Replace("%OrganizationName%", organizationName ?? string.Empty)
                .Replace("%ProductName%", arg.ApplicationName)
                .Replace("%DeferralCount%", (deferTimesRemaining ?? arg.DeferCount).ToString())
                .Replace("%DeferralDate%", (deferDeadline ?? arg.DeferUntilDate).ToShortDateString());
            Apply(text, Replace);
        }

        /// <summary>
        /// Doubles every single quote, so that each text can stand in a single-quoted PowerShell string.
        /// </summary>
        internal static void EscapeSingleQuotes(PsadtNotificationStrings text) => Apply(text, EscapeSingleQuotes);

        /// <summary>
        /// Reads the notification texts file (the one the notification application reads) into the PSADT texts:
        /// the header, main text and proceed button of each intent, the deferral sentences and the snooze button.
        /// </summary>
        internal static PsadtNotificationStringsCollection GetPsadtNotificationStrings(string filePath)
        {
            var languages = new LocalizedNotificationSettingsCollection(filePath);
            var collection = new PsadtNotificationStringsCollection
            {
                OrganizationName = languages.OrganizationName,
                DefaultLanguage = languages.FirstOrDefault(l => l.IsDefault)?.Culture.Name,
                BrandingType = Enum.TryParse(XDocument.Load(filePath).Root?.Attribute("BrandingType")?.Value, out BrandingType branding)
                    ? branding
                    : BrandingType.Legacy
            };
            foreach (var language in languages)
            {
                var code = language.Culture.TwoLetterISOLanguageName;
                collection.NotificationStrings.Add(new PsadtNotificationStrings(language.Culture.Name)
                {
                    DeferButton = Translator.Translate(code, ScriptRunnerEnums.LocalizableString.snoozeupdate),
                    AutomaticStartCountdown = language.UpdateStrings.DefaultActionProceed,
                    DeferralsRemaining = language.UpdateStrings.DeferralPolicyCount,
                    DeferralDeadline = language.UpdateStrings.DeferralPolicyDate,
                    Install = ToActionStrings(language.InstallStrings, Translator.Translate(code, ScriptRunnerEnums.LocalizableString.closeandinstall)),
                    Update = ToActionStrings(language.UpdateStrings, Translator.Translate(code, ScriptRunnerEnums.LocalizableString.closeandupdate)),
                    Uninstall = ToActionStrings(language.UninstallStrings, Translator.Translate(code, ScriptRunnerEnums.LocalizableString.closeanduninstall))
                });
            }

            return collection;
        }

        internal static bool IsAppIconExists() => File.Exists(GetAppIconPath());

        internal static string GetAppIconPath() => Path.Combine(PackageFolder, AppIconFileName);

        /// <summary>
        /// The banner is the organisation's logo that the notification application shows.
        /// </summary>
        internal static bool IsAppBannerExists() => File.Exists(GetAppBannerPath());

        internal static string GetAppBannerPath() => Path.Combine(PackageFolder, "CompanyLogo");

        private static ActionStrings ToActionStrings(LocalizedNotificationStrings strings, string proceedButton) =>
            new ActionStrings { Header = strings.Header, MainText = strings.MainText, ProceedButton = proceedButton };

        private static string EscapeSingleQuotes(string value) => value?.Replace("'", "''");

        private static void Apply(PsadtNotificationStrings text, Func<string, string> change)
        {
            text.DeferButton = change(text.DeferButton);
            text.AutomaticStartCountdown = change(text.AutomaticStartCountdown);
            text.DeferralsRemaining = change(text.DeferralsRemaining);
            text.DeferralDeadline = change(text.DeferralDeadline);
            foreach (var action in new[] { text.Install, text.Update, text.Uninstall }.Where(a => a != null))
            {
                action.Header = change(action.Header);
                action.MainText = change(action.MainText);
                action.ProceedButton = change(action.ProceedButton);
            }
        }
    }
}
