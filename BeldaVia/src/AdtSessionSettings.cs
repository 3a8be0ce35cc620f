using System;
using System.IO;

namespace BeldaVia
{
    public class AdtSessionSettings
    {
        public AdtSessionSettings(Arguments arg, PsadtDeploymentType deploymentType,
                                  PsadtInstallPhase installPhase, string dirFiles = null)
        {
            AppName = arg.ProductName;
            AppVersion = arg.Version;
            DeploymentType = deploymentType;
            // Without an explicit folder, package files are looked up in the current folder.
            DirFiles = dirFiles ??
                       FileSystemHelper.GetCurrentFolder(); // This could be changed if in the future we consider adding post package patches/hooks
            InstallPhase = installPhase;
            RequireAdmin = false; // Currently we do not enforce admin rights to run the sesstion
            VendorName = arg.VendorName;

            // A whitespace-only logging path counts as unset.
            if (!string.IsNullOrWhiteSpace(arg.LoggingPath))
            {
                MsiLogPath = arg.LoggingPath;
            }
            else
            {
                MsiLogPath = Environment.ExpandEnvironmentVariables(@"%ProgramData%\RallaTixInstallLogs");
            }
            // A directory at the MSI log file's path would prevent creating the log file there.
            // Any such directory is removed recursively.
            DeletePotentialFolderFromLoggingPath(Path.Combine(MsiLogPath, $"{arg.MainFile}.log"));
        }

        /// <summary>
        /// Does nothing if the loggingPath does not end with ".log" extension.
        /// </summary>
        private static void DeletePotentialFolderFromLoggingPath(string loggingPath)
        {
            Logger.Write($"Checking if the logging path {loggingPath} is a folder that needs to be deleted.", Logger.Severity.Debug);
            // Failures are logged and swallowed, so this cleanup never makes the constructor
            // throw.
            try
            {
                //If the loggingPath ends with ".log" extension and an existing folder has that path, delete the folder
                var folder = new DirectoryInfo(loggingPath);
                if (loggingPath.EndsWith(".log", StringComparison.OrdinalIgnoreCase) && folder.Exists)
                {
                    Logger.Write($"Deleting the folder at path {loggingPath}.", Logger.Severity.Debug);
                    folder.Delete(true);
                }
            }
            catch (Exception e)
            {
                Logger.WriteException($"Failed to delete the folder at path {loggingPath}", e, Logger.Severity.Errors);
            }
        }
        #region Public Properties
        public string AppName { get; private set; }
        public string AppVersion { get; private set; }
        public PsadtDeploymentType DeploymentType { get; private set; }
        public string DirFiles { get; private set; }
        public PsadtInstallPhase InstallPhase { get; private set; }
        public string MsiLogPath { get; private set; }
        public bool RequireAdmin { get; private set; }
        public string VendorName { get; private set; }
        #endregion
    }
}
