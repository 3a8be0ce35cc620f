using System;
using System.Collections.Generic;
using System.IO;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Settings
{
    /// <summary>
    /// Makes sure the folders a configuration relies on are actually there before any operation tries to
    /// use them.
    /// </summary>
    public static class SettingsFolderProvisioner
    {
        /// <summary>
        /// Creates every configured working folder that does not yet exist.
        /// </summary>
        /// <remarks>
        /// A folder that could not be created does not stop the others from being tried. Failures are
        /// reported through <paramref name="logger"/>, and folders that could not be created are also
        /// returned in the list.
        /// </remarks>
        public static IReadOnlyList<string> EnsureConfiguredFolders(CoreSettings coreSettings, VelverenLogger logger = null)
        {
            var warnings = new List<string>();
            if (coreSettings == null)
            {
                return warnings;
            }

            // Each folder is tried independently in this order; a blank setting is skipped with no
            // warning.
            EnsureFolder(coreSettings.LocalContentRepository, "Local Content Repository", logger, warnings);
            EnsureFolder(coreSettings.AdditionalContentRepository, "Additional Content Repository", logger, warnings);
            EnsureFolder(coreSettings.TemporaryFolderLocation, "Downloads", logger, warnings);
            EnsureFolder(coreSettings.SettingsBackupFolder, "Settings Backup", logger, warnings);
            return warnings;
        }

        private static void EnsureFolder(string folderPath, string folderName, VelverenLogger logger, List<string> warnings)
        {
            if (string.IsNullOrWhiteSpace(folderPath))
            {
                return;
            }

            string resolvedPath;
            try
            {
                // Expands variables such as %ProgramData% so existence and creation use the real
                // path, not the literal text.
                resolvedPath = Environment.ExpandEnvironmentVariables(folderPath);
            }
            catch (Exception ex)
            {
                logger?.LogWarning($"Could not expand the {folderName} folder path '{folderPath}': {ex.Message}");
                return;
            }

            try
            {
                if (Directory.Exists(resolvedPath))
                {
                    // An existing folder produces neither a log entry nor a warning.
                    return;
                }

                // Validity is checked only for a folder that must be created; an invalid path is a
                // warning, not an exception.
                if (!CylaTra.FileSystem.IsValidFolderPath(resolvedPath))
                {
                    warnings.Add(BuildWarning(folderName, resolvedPath, "the path is not a valid folder path"));
                    logger?.LogWarning($"The {folderName} folder '{resolvedPath}' is not a valid folder path, so it was not created.");
                    return;
                }

                CylaTra.FileSystem.CreateFolder(resolvedPath);
                logger?.LogInformation($"Created the {folderName} folder: {resolvedPath}");
            }
            catch (Exception ex)
            {
                // resolvedPath is always assigned here, since a failed expansion returned earlier.
                logger?.LogException($"while creating the {folderName} folder '{resolvedPath}'", ex);
                // The base exception's message is used so a wrapped failure reports its root cause
                // to the operator.
                warnings.Add(BuildWarning(folderName, resolvedPath, ex.GetBaseException().Message));
            }
        }

        private static string BuildWarning(string folderName, string folderPath, string reason)
        {
            return $"The {folderName} folder '{folderPath}' could not be created: {reason}. " +
                   "The settings were saved. Create the folder manually, or grant the RallaTix Publishing Service account permission to create it.";
        }
    }
}
