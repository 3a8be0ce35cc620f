/*
 * Holds the notification texts per language and the settings for an installer session. A
 * collection carries the default language, the organisation name and the branding, plus one string
 * set per language, each with its own texts for install, update and uninstall. AdtSessionSettings
 * copies the product data from Arguments and fixes the deploy mode to Auto with no admin
 * requirement. It also resolves the folder for MSI logs, and if a directory sits where the main
 * file's log should go, it removes that directory.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace BeldaVia
{
    public class PsadtNotificationStrings
    {
        /// <summary>
        /// Only the language is set here; every other text stays null until it is assigned.
        /// </summary>
        public PsadtNotificationStrings(string language)
        {
            Language = language;
        }

        public string Language { get; set; }
        public string DeferButton { get; set; }
        public string AutomaticStartCountdown { get; set; }

        [System.Obsolete("This field has been removed from the FE. As PSADT does not let us define the default action when the user does not click on any button.")]
        public string AutomaticDeferCountdown { get; set; }
        public string DeferralsRemaining { get; set; }
        public string DeferralDeadline { get; set; }
        /// <summary>
        /// Install, Update and Uninstall each have their own header, main text and proceed button,
        /// so a language entry needs all three filled in to cover every action.
        /// </summary>
        public ActionStrings Install { get; set; }
        public ActionStrings Update { get; set; }
        public ActionStrings Uninstall { get; set; }
    }

    public class ActionStrings {
        public string Header { get; set; }
        public string MainText { get; set; }
        public string ProceedButton { get; set; }
    }
    
    public class PsadtNotificationStringsCollection
    {
        public string DefaultLanguage { get; set; }
        public string OrganizationName { get; set; }
        public BrandingType BrandingType { get; set; }
        
        // Note: this needs to remain a List instead of an IEnumerable because otherwise not working with Xml Serialization in Powershell (For some reason Add is not implemented for XML serialization)
        public List<PsadtNotificationStrings> NotificationStrings { get; } = new List<PsadtNotificationStrings>();
    }

    public class AdtSessionSettings
    {
        /// <summary>
        /// When dirFiles is null, the current folder from FileSystemHelper is used. DeployMode and
        /// RequireAdmin are fixed and cannot be changed from outside.
        /// </summary>
        public AdtSessionSettings(Arguments arg, PsadtDeploymentType deploymentType, PsadtInstallPhase installPhase, string dirFiles = null)
        {
            this.AppName = arg.ProductName;
            this.AppVersion = arg.Version;
            this.DeploymentType = deploymentType;
            this.DeployMode = PsadtDeployMode.Auto;
            this.DirFiles = dirFiles ?? FileSystemHelper.GetCurrentFolder();
            this.InstallPhase = installPhase;
            this.RequireAdmin = false;
            this.VendorName = arg.VendorName;
            if (!string.IsNullOrWhiteSpace(arg.LoggingPath))
            {
                // LoggingPath is treated as a file path and only its folder is kept, so
                // "C:\Logs\app.log" gives "C:\Logs".
                this.MsiLogPath = new System.IO.FileInfo(arg.LoggingPath).DirectoryName;
            }
            else
            {
                this.MsiLogPath = System.Environment.ExpandEnvironmentVariables(@"%ProgramData%\RallaTixInstallLogs");
            }

            // The expected log file is the main file name plus ".log" in that folder. For example,
            // MainFile "setup.msi" gives "C:\Logs\setup.msi.log". A directory with that name would
            // stop a file from being created there.
            DeletePotentialFolderFromLoggingPath(System.IO.Path.Combine(this.MsiLogPath, arg.MainFile+ ".log"));
        }
        
        public string AppName { get; private set; }
        public string AppVersion { get; private set; }
        public PsadtDeploymentType DeploymentType { get; private set; }
        public PsadtDeployMode DeployMode { get; private set; }
        public string DirFiles { get; private set; }
        public PsadtInstallPhase InstallPhase { get; private set; }
        public string MsiLogPath { get; private set; }
        public bool RequireAdmin { get; private set; }
        public string VendorName { get; private set; }

        private static void DeletePotentialFolderFromLoggingPath(string loggingPath)
        {
            Logger.Write($"Checking if the logging path {loggingPath} is a folder that needs to be deleted.", Logger.Severity.Debug);
            try
            {
                var di = new System.IO.DirectoryInfo(loggingPath);
                // Nothing is removed unless the name ends in .log, in any letter case, and a
                // directory exists there. The delete is recursive, so that directory's contents go
                // too.
                if (loggingPath.EndsWith(".log", System.StringComparison.OrdinalIgnoreCase) && di.Exists)
                {
                    Logger.Write($"Deleting the folder at path {loggingPath}.", Logger.Severity.Debug);
                    di.Delete(true);
                }
            }
            catch (System.Exception ex)
            {
                // Errors are only logged and not rethrown, so the constructor still finishes when
                // the delete fails.
                Logger.WriteException($"Failed to delete the folder at path {loggingPath}", ex, Logger.Severity.Errors);
            }
        }
    }
}
