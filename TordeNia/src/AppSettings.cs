using evlaDex.Shared.Models;
using System;
using System.IO;
using System.Linq;
using VellaRix;
using System.Threading;
using evlaDex.Shared.Enums;

namespace TordeNia
{
    public class AppSettings : Model<AppSettings>
    {
        /// <summary>
        /// Filename of the file that will store all of our app's settings
        /// </summary>
        public const string FILENAME = "Package.xml";

        /// <summary>
        /// With these defaults a save that keeps failing makes 12 attempts with 11 sleeps of 10000
        /// ms, about 110 seconds, before rethrowing.
        /// </summary>
        public const int DEFAULT_MAX_RETRY_COUNT = 12;
        public const int DEFAULT_RETRY_INTERVAL = 10000;

        public string ApplicationNameFilter { get; set; } = string.Empty;
        public string ApplicationNameExclude { get; set; } = string.Empty;
        public string ApplicationRegExNameFilter { get; set; } = string.Empty;
        public string ApplicationVersionFilter { get; set; } = string.Empty;
        public string ApplicationMajorVersionFilter { get; set; } = "%";
        public string CommandLine { get; set; } = string.Empty;
        public ScriptRunnerEnums.InstallationBehavior InstallationBehavior { get; set; } = ScriptRunnerEnums.InstallationBehavior.System;
        public string PackageID { get; set; } = string.Empty;
        public string ProductName { get; set; } = string.Empty;
        public string SilentUninstallArg { get; set; } = string.Empty;
        public string EnforcedUninstallArgument { get; set; } = string.Empty;
        public ScriptRunnerEnums.SQLSearchTargets SQLSearchTargets { get; set; } = ScriptRunnerEnums.SQLSearchTargets.TargetDefault;
        public string VendorName { get; set; } = string.Empty;

        /// <summary>
        /// Default constructor needed by AppSettingsRepository
        /// </summary>
        public AppSettings()
        {
        }

        /// <summary>
        /// Constructor used by all client code in our project. Passes all params on to the extended constructor, creating
        ///  the Package XML if it doesn't exist and using a default repository instance.
        /// </summary>
        /// <param name="folderPath">Full folder path to the Package XML file. DOES NOT include the filename (eg - Package.xml)</param>
        public AppSettings(string folderPath) : this(folderPath, true, new AppSettingsRepository()) { }

        /// <summary>
        /// Constructor used by all client code in our project. Passes all params on to the extended constructor, except for the 3rd param,
        ///  which uses a default instance.
        /// </summary>
        /// <param name="folderPath">Full folder path to the Package XML file. DOES NOT include the filename (eg - Package.xml)</param>
        /// <param name="createIfNotFound">TRUE to create a new Package XML if one doesn't already exist; FALSE otherwise.</param>
        public AppSettings(string folderPath, bool createIfNotFound) : this(folderPath, createIfNotFound, new AppSettingsRepository()) { }

        /// <summary>
        /// Extended constructor that loads and saves the settings through the given repository.
        /// </summary>
        /// <param name="folderPath">Full folder path to the Package XML file. DOES NOT include the filename (eg - Package.xml)</param>
        /// <param name="repository">An AppSettingsRepository instance that will actually perform Load/Save operations for us.</param>
        /// <param name="createIfNotFound">TRUE to create a new Package XML if one doesn't already exist; FALSE otherwise.</param>
        public AppSettings(string folderPath, bool createIfNotFound, AppSettingsRepository repository)
        {
            // FilePath must be set before any save or load, because the repository reads and
            // writes instance.FilePath.
            FilePath = Path.Combine(folderPath, FILENAME);
            var fileExists = File.Exists(FilePath);

            // Create a new package xml if it doesn't exist
            if (!fileExists & createIfNotFound)
            {
                // Writes a file holding the property defaults, so the Load below has something to
                // read.
                SaveWithRetry(repository);
            }

            // When the file is missing and createIfNotFound is false, nothing is loaded and the
            // instance keeps its property defaults.
            if (fileExists | createIfNotFound)
            {
                // Load only overwrites properties whose elements are present. Anything absent
                // keeps its current value.
                repository.Load(this);
            }
        }

        /// <summary>
        /// Gets the full path to the Package.xml file that we're representing.
        /// </summary>
        public string FilePath { get; private set; }

        /// <summary>
        /// Added for integrated repacks.
        ///
        /// When true, we'll always attempt to uninstall this application by using e.g. msiexec to
        /// uninstall the executable given by the "/MainFile="XXXXXX"" value from the CommandLine
        /// </summary>
        public bool UninstallUseMainFile { get; set; }

        /// <summary>
        /// Added for integrated repacks.
        ///
        /// When true, we'll always attempt to uninstall this application by using its "UninstallString". For MSIs, this
        /// will often involve running a GUID using msiexec as opposed to using advanced detection techniques.
        /// </summary>
        public bool UseUninstallString { get; set; }

        #region Static Methods

        private const string _mainFileArg = "/MainFile=";

        /// <summary>
        /// Added for integrated repacks.
        ///
        /// Get the current uninstall main file value from the command line
        /// </summary>
        /// <param name="commandLine"></param>
        /// <returns></returns>
        public static string GetMainFile(string commandLine)
        {
            // Loop over all the args in the command line
            var args = ParseCommandLine(commandLine);

            foreach (var arg in args)
            {
                // Strips quotes only at the ends, so a quoted "/MainFile=x" still matches.
                // Matching is case-insensitive and the first match wins.
                var trimmedArg = arg.Trim(new char[] { '"' });

                // We want to find our MainFile arg and return its current value
                if (trimmedArg.ToLower().StartsWith(_mainFileArg.ToLower()))
                {
                    // Here we are returning just the filename portion of our MainFile argument
                    return trimmedArg.Substring(_mainFileArg.Length);
                }
            }
            // Empty when no MainFile argument is present.
            return string.Empty;
        }

        /// <summary>
        /// Added for integrated repacks.
        /// Parse the command line arguments so we can save them in the XML
        /// </summary>
        /// <param name="commandLine"></param>
        /// <returns></returns>
        public static string[] ParseCommandLine(string commandLine)
        {
            // Here is our delimiter, its not seen anywhere and is used to glue the arguments back together
            var args = commandLine.Split(new char[] { 'ÿ' }, StringSplitOptions.RemoveEmptyEntries);
            // Arguments are joined with the 'ÿ' character rather than spaces, so values containing
            // spaces stay whole. RemoveEmptyEntries drops blanks left by doubled or trailing
            // delimiters. A null commandLine throws.
            return args;
        }
        #endregion

        /// <summary>
        /// Thread sleep implementation more specific to our Package.xml file.
        /// </summary>
        public void SaveWithRetry()
        {
            SaveWithRetry(new AppSettingsRepository());
        }

        /// <summary>
        /// Attempts to save the current instance multiple times, waiting the default interval in between 
        /// each save attempt. This is called when saving to the Package.xml file.
        /// </summary>
        /// <param name="repository">AppSettingsRepository instance used to perform the Save operation.</param>
        public void SaveWithRetry(IAppSettingsRepository repository)
        {
            SaveWithRetry(repository, DEFAULT_MAX_RETRY_COUNT, DEFAULT_RETRY_INTERVAL);
        }

        /// <summary>
        /// Attempts to save the current instance multiple times, waiting the given interval in between 
        /// each save attempt. This is called when saving to the Package.xml file.
        /// </summary>
        /// <param name="repository">AppSettingsRepository instance used to perform the Save operation.</param>
        /// <param name="maxRetry">Maximum amount of attempts being made to save this file.</param>
        /// <param name="interval">Interval of milliseconds between save attempts.</param>
        public void SaveWithRetry(IAppSettingsRepository repository, int maxRetry, int interval)
        {
            // Counts failed attempts. maxRetry is the total number of saves tried, so 12 means 12
            // attempts, not 1 plus 12 retries.
            int currentRetry = 0;

            while (true)
            {
                try
                {
                    repository.Save(this);
                    // Leaves the loop on the first successful save.
                    break;
                }
                catch (Exception exception)
                {
                    currentRetry++;
                    Logger.WriteException($"while updating package.xml on attempt {currentRetry} of {maxRetry} for [PackageID: {PackageID}]. Will retry in {interval} milliseconds.", exception);
                    // After the last failure the original exception is rethrown with no final
                    // sleep. A maxRetry of 0 or less still makes exactly one attempt.
                    if (currentRetry >= maxRetry)
                        throw;
                    Thread.Sleep(interval);
                }
            }
        }

        /// <summary>
        /// Added for integrated repacks.
        ///
        /// Method to find and replace the main file from a set of install/uninstall commands that will
        /// work regardless of renames or repack type/installer type changes in the future.
        /// </summary>
        /// <param name="newMainFile"></param>
        public void UpdateMainFile(string newMainFile)
        {
            var currentMainFile = _mainFileArg + GetMainFile(CommandLine);
            var replacementMainFile = _mainFileArg + newMainFile;
            // Found case-insensitively. The index is then applied to the original string, which
            // assumes lowering does not change its length.
            var positionOfMainFile = CommandLine.ToLower().IndexOf(currentMainFile.ToLower());

            if (positionOfMainFile < 0)
            {
                // No MainFile argument is present yet, so it is added as a new segment.
                CommandLine = string.IsNullOrEmpty(CommandLine)
                    ? replacementMainFile
                    : CommandLine + 'ÿ' + replacementMainFile;
                return;
            }

            // At the start of the line the old argument is cut off and the replacement is
            // prepended.
            if (positionOfMainFile == 0)
            {
                // Here we need to remove our current MainFile argument and its value from our command line
                //  so we can reset it back to the beginning of the command line
                CommandLine = CommandLine.Substring(currentMainFile.Length);
                CommandLine = replacementMainFile + CommandLine;
            }
            else
            {
                // Removes the old argument, then inserts the new one at the same spot. Example:
                // "aÿ/MainFile=x.msiÿb" has the argument at 2 with length 15, so this gives "aÿÿb"
                // and the next line gives "aÿ/MainFile=y.msiÿb".
                CommandLine = CommandLine.Substring(0, positionOfMainFile) + CommandLine.Substring(positionOfMainFile + currentMainFile.Length, CommandLine.Length - positionOfMainFile - currentMainFile.Length);
                CommandLine = CommandLine.Substring(0, positionOfMainFile) + replacementMainFile + CommandLine.Substring(positionOfMainFile);
            }
        }
    }
}
