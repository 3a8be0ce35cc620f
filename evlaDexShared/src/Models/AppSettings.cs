/*
 * Holds one package's settings, stored as Package.xml in a folder through AppSettingsRepository.
 * The folder constructors set FilePath first and may then write a defaults file and read it back,
 * since the repository works only through FilePath. The command line is one string of
 * 'ÿ'-separated segments. GetMainFile and UpdateMainFile read and rewrite its /MainFile= segment,
 * matched without regard to case. SaveWithRetry repeats a failed save after a pause before giving
 * up.
 */
using System;
using evlaDex.Shared.Services;
using System.IO;
using System.Threading;
using evlaDex.Shared.Enums;

namespace evlaDex.Shared.Models
{
    public class AppSettings
    {
        public const int DEFAULT_MAX_RETRY_COUNT = 12;
        /// <summary>
        /// Milliseconds for Thread.Sleep between save attempts. With the 12 attempts above, a save
        /// that keeps failing waits through 11 pauses, about 110 seconds, before the last exception
        /// is rethrown.
        /// </summary>
        public const int DEFAULT_RETRY_INTERVAL = 10 * 1000;
        public const string FILENAME = "Package.xml";

        private const string _mainFileArg = "/MainFile=";
        
        /// <summary>
        /// "%" is the default value, and the repository writes AppMajorVersionFilter only when the
        /// value differs from it.
        /// </summary>
        public string ApplicationMajorVersionFilter { get; set; } = "%";

        public string ApplicationNameExclude { get; set; } = string.Empty;

        public string ApplicationNameFilter { get; set; } = string.Empty;

        public string ApplicationRegExNameFilter { get; set; } = string.Empty;

        public string ApplicationVersionFilter { get; set; } = string.Empty;

        public string CommandLine { get; set; } = string.Empty;

        public string EnforcedUninstallArgument { get; set; } = string.Empty;

        public ScriptRunnerEnums.InstallationBehavior InstallationBehavior { get; set; } = ScriptRunnerEnums.InstallationBehavior.System;

        public string PackageID { get; set; } = string.Empty;

        public string ProductName { get; set; } = string.Empty;

        public string SilentUninstallArg { get; set; } = string.Empty;

        public ScriptRunnerEnums.SQLSearchTargets SQLSearchTargets { get; set; } = ScriptRunnerEnums.SQLSearchTargets.TargetDefault;

        public string VendorName { get; set; } = string.Empty;

        public AppSettings()
        {
        }

        public AppSettings(string folderPath) : this(folderPath, true, new AppSettingsRepository())
        {
        }

        public AppSettings(string folderPath, bool createIfNotFound) : this(folderPath, createIfNotFound, new AppSettingsRepository())
        {
        }

        /// <summary>
        /// FilePath must be set before saving or loading, because the repository reads and writes
        /// instance.FilePath. If the file is missing and createIfNotFound is true, the current
        /// defaults are written and then loaded back. If the file is missing and createIfNotFound
        /// is false, every property stays at its default.
        /// </summary>
        public AppSettings(string folderPath, bool createIfNotFound, AppSettingsRepository repository)
        {
            FilePath = Path.Combine(folderPath, FILENAME);

            var fileExists = File.Exists(FilePath);

            if (!fileExists & createIfNotFound)
            {
                SaveWithRetry(repository);
            }

            if (fileExists | createIfNotFound)
            {
                repository.Load(this);
            }
        }

        public string FilePath { get; private set; }

        public bool UninstallUseMainFile { get; set; }

        public bool UseUninstallString { get; set; }
        /// <summary>
        /// Returns the text after /MainFile= from the first segment that starts with it, ignoring
        /// case and surrounding quotes, or an empty string if there is none. For segments /qn and
        /// "/MAINFILE=setup.msi" the result is setup.msi. A null commandLine throws a
        /// NullReferenceException in ParseCommandLine.
        /// </summary>
        public static string GetMainFile(string commandLine)
        {
            foreach (var segment in ParseCommandLine(commandLine))
            {
                var trimmed = segment.Trim('"');

                if (trimmed.ToLower().StartsWith(_mainFileArg.ToLower()))
                {
                    return trimmed.Substring(_mainFileArg.Length);
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Empty segments are dropped, so consecutive or trailing separators produce no blank
        /// entries.
        /// </summary>
        public static string[] ParseCommandLine(string commandLine)
        {
            // Keep SPLIT very identifiable, had issues with commandlines with only 1 argument that ends with a comma or space
            return commandLine.Split(new char[] { 'ÿ' }, StringSplitOptions.RemoveEmptyEntries);
        }

        public void SaveWithRetry()
        {
            SaveWithRetry(new AppSettingsRepository());
        }

        public void SaveWithRetry(IAppSettingsRepository repository)
        {
            SaveWithRetry(repository, DEFAULT_MAX_RETRY_COUNT, DEFAULT_RETRY_INTERVAL);
        }

        /// <summary>
        /// Every exception from Save counts as a failure. When the count reaches maxRetry the
        /// exception is rethrown, so maxRetry is the total number of attempts, and any value of 1
        /// or less gives a single attempt.
        /// </summary>
        public void SaveWithRetry(IAppSettingsRepository repository, int maxRetry, int interval)
        {
            var retryCount = 0;

            while (true)
            {
                try
                {
                    repository.Save(this);
                }
                catch (Exception)
                {
                    retryCount++;

                    if (retryCount >= maxRetry)
                    {
                        throw;
                    }

                    Thread.Sleep(interval);

                    continue;
                }

                break;
            }
        }

        /// <summary>
        /// Rewrites only the first case-insensitive occurrence of the current /MainFile=value text
        /// and keeps the text around it. Quotes around the segment stay in place, because
        /// GetMainFile trims them before the match is built.
        /// </summary>
        public void UpdateMainFile(string newMainFile)
        {
            var currentMainFile = _mainFileArg + GetMainFile(CommandLine);
            var newMainFileArgument = _mainFileArg + newMainFile;
            var index = CommandLine.ToLower().IndexOf(currentMainFile.ToLower());

            if (index < 0)
            {
                // No /MainFile= argument is present yet, so it is added as a new segment.
                CommandLine = string.IsNullOrEmpty(CommandLine)
                    ? newMainFileArgument
                    : CommandLine + 'ÿ' + newMainFileArgument;
                return;
            }

            // For example, "/MainFile=a.msiÿ/qn" set to b.msi gives index 0. Cutting the
            // 15-character old argument leaves "ÿ/qn", and prefixing the new argument gives
            // "/MainFile=b.msiÿ/qn".
            if (index == 0)
            {
                CommandLine = CommandLine.Substring(currentMainFile.Length);
                CommandLine = newMainFileArgument + CommandLine;
            }
            else
            {
                // Removes the old argument and then inserts the new one at the same index. For
                // example, "/qnÿ/MainFile=a.msi" has index 4, removal leaves "/qnÿ", and insertion
                // gives "/qnÿ/MainFile=b.msi".
                CommandLine = CommandLine.Substring(0, index)
                              + CommandLine.Substring(index + currentMainFile.Length, CommandLine.Length - index - currentMainFile.Length);
                
                CommandLine = CommandLine.Substring(0, index)
                              + newMainFileArgument
                              + CommandLine.Substring(index);
            }
        }

    }
}
