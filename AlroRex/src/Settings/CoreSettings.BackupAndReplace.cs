#region

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using velveren.Logger.Extensions;
using TordeNia;

#endregion

namespace AlroRex.Settings
{
    /// <summary>
    /// Core Settings
    /// </summary>
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        /// <summary>
        /// Schedules a background backup with a single trailing run, coalescing rapid save hooks
        /// </summary>
        /// <param name="installRoot">The application installation root</param>
        /// <param name="initialDelay">Delay before the first backup attempt</param>
        private void QueueDeferredBackgroundBackup(string installRoot, TimeSpan initialDelay)
        {
            // Only one trailing backup task exists at a time. A save hook that arrives while one
            // is scheduled returns here and relies on the loop below seeing the newer save
            // version.
            lock (_trailingBackupLock)
            {
                if (_trailingBackupScheduled)
                {
                    return;
                }

                _trailingBackupScheduled = true;
            }

            // The task is not awaited. Its finally block clears the flag even if staging throws,
            // so later saves can schedule a new backup.
            _ = System.Threading.Tasks.Task.Run(async () =>
            {
                try
                {
                    var delay = initialDelay;

                    while (true)
                    {
                        // A zero or negative initial delay runs the first pass immediately.
                        if (delay > TimeSpan.Zero)
                        {
                            await System.Threading.Tasks.Task.Delay(delay).ConfigureAwait(false);
                        }

                        long snapshotVersion;
                        List<string> stagedRelativeFiles;
                        string stagingFolder;
                        string settingsBackupFolder;

                        // The version, the staged copies and the backup folder are read together
                        // under the save lock, so the staged files correspond to snapshotVersion.
                        lock (_settingSaveLocker)
                        {
                            snapshotVersion = _settingsSaveVersion;
                            stagedRelativeFiles = StagePreSaveSnapshot(installRoot, out stagingFolder);
                            settingsBackupFolder = SettingsBackupFolder;
                        }

                        // A null or empty staging result skips the archive but still goes through
                        // the version check below.
                        if (stagedRelativeFiles != null && stagedRelativeFiles.Any() &&
                            !string.IsNullOrEmpty(stagingFolder))
                        {
                            await CreateBackgroundBackupAsync(
                                installRoot,
                                stagingFolder,
                                stagedRelativeFiles,
                                settingsBackupFolder).ConfigureAwait(false);
                        }

                        // If the version moved while the backup ran, another pass is made so the
                        // latest save is also archived. Otherwise the loop ends.
                        lock (_settingSaveLocker)
                        {
                            if (_settingsSaveVersion == snapshotVersion)
                            {
                                break;
                            }
                        }

                        // Passes after the first are throttled by the configured minimum interval
                        // instead of the initial delay.
                        delay = TimeSpan.FromSeconds(GetBackupMinIntervalSeconds());
                    }
                }
                finally
                {
                    lock (_trailingBackupLock)
                    {
                        _trailingBackupScheduled = false;
                    }
                }
            });
        }

        /// <summary>
        /// Creates the settings backup on a background thread from staged pre-save files
        /// </summary>
        /// <param name="installRoot">The application installation root</param>
        /// <param name="stagingFolder">The staging folder containing pre-save file copies</param>
        /// <param name="stagedRelativeFiles">The staged file paths relative to the install root</param>
        /// <param name="settingsBackupFolder">The network settings backup folder</param>
        private async System.Threading.Tasks.Task CreateBackgroundBackupAsync(
            string installRoot,
            string stagingFolder,
            List<string> stagedRelativeFiles,
            string settingsBackupFolder)
        {
            // Archive creation is gated by _backupSemaphore. The release in finally runs on every
            // path, including failures.
            await _backupSemaphore.WaitAsync().ConfigureAwait(false);

            try
            {
                var backupManager = new SettingsBackupManager();
                
                var backupFile = backupManager.BackupSettingsToCAB(
                    stagedRelativeFiles,
                    "Settings",
                    installRoot,
                    50,
                    31,
                    DefaultLogLimit,
                    overwrite: 1,
                    overwriteToday: 1,
                    sourceOverride: stagingFolder);
                
                // The archive is copied to the shared folder only when a folder is configured and
                // an archive file was produced. The shared copy always uses the fixed name
                // Settings.cab.
                if (!string.IsNullOrEmpty(settingsBackupFolder) &&
                    backupFile != null &&
                    backupFile.Exists)
                {
                    var desination = Path.Combine(settingsBackupFolder, "Settings.cab");
                    CopySettings(backupFile.FullName, desination);
                }
                return;
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed, so the fire-and-forget caller never sees an
                // exception from this method.
                _log?.LogException("while creating the settings backup in the background", ex);
                return;
            }
            finally
            {
                // Staging copies are removed whether the backup succeeded or not.
                TryDeleteDirectory(stagingFolder);
                _backupSemaphore.Release();
            }
        }

        /// <summary>
        /// Attempts to delete a temporary directory
        /// </summary>
        /// <param name="folder">The folder to delete</param>
        private void TryDeleteDirectory(string folder)
        {
            // Cleanup failures are only logged, so a leftover staging folder cannot fail a backup.
            try
            {
                if (!string.IsNullOrEmpty(folder) && Directory.Exists(folder))
                {
                    Directory.Delete(folder, true);
                }
            }
            catch (Exception ex)
            {
                _log?.LogException("while cleaning up the settings backup staging folder", ex);
            }
        }

        /// <summary>
        /// Tells whether all values required to connect to VELVEREN Cloud are set
        /// </summary>
        public bool IsCloudConfigured()
        {
            // Whitespace-only values count as missing.
            return
                !string.IsNullOrWhiteSpace(CustomerId) &&
                !string.IsNullOrWhiteSpace(PublicKey1) &&
                !string.IsNullOrWhiteSpace(PublicKey2);
        }

        /// <summary>
        /// Helper method that outputs a string to XML velverenReader only if it contains a value that differs from the default.
        /// </summary>
        /// <param name="writer">The current XmlTextWriter instance</param>
        /// <param name="elementName">The name of the parent XML element that contains the string being written</param>
        /// <param name="value">The value being written</param>
        /// <param name="defaultValue">The default value to test against</param>
        /// <param name="stringComparison">The comparison or option being used to test for equality between the value and default</param>
        private void WriteStringIfNonEmptyOrDefault(XmlWriter writer, string elementName, string value,
            string defaultValue, StringComparison stringComparison = StringComparison.InvariantCultureIgnoreCase)
        {
            // Null or whitespace values are not written. Values equal to the default are not
            // written either, and that comparison ignores case unless another comparison is
            // passed.
            if (!string.IsNullOrWhiteSpace(value) && !value.Equals(defaultValue, stringComparison))
                writer.WriteElementString(elementName, value);
        }

        /// <summary>
        /// Saves the current Settings class instance to a specified file name or path in an atomic operation
        /// </summary>
        /// <param name="filename">A string value containing the path and file name to which the current Settings class instance should be saved to</param>
        public void SaveTo(string filename)
        {
            var fi = new FileInfo(filename);
            // The temporary file sits in the same directory as the target, so the later replace or
            // move stays on one volume.
            var fiTemp = new FileInfo(Path.Combine(fi.DirectoryName, Path.GetRandomFileName()));

            var productFlags = new List<ProductFlags>();
            if (fi.Exists)
            {
                // Product flags are read from the existing file before it is replaced and written
                // into the new content.
                productFlags?.AddRange(GetAllProductsFlags(fi.FullName));
            }

            // FileShare.None keeps other openers off the half-written file. Disposing the stream
            // flushes it before the size check.
            using (var fs = new FileStream(fiTemp.FullName, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            {
                SaveToStream(fs, productFlags);
            }

            fiTemp.Refresh();
            // A missing or zero-length temporary file counts as a failed write. In that case the
            // existing settings file is left untouched.
            if (fiTemp.Exists && fiTemp.Length > 0)
            {
                ReplaceSettingsFile(fiTemp, fi);
            }
            else
            {
                _log?.LogError("Unable to save the current Settings to a temporary file");
                throw new IOException("Unable to save the current Settings to a temporary file. " + fiTemp.FullName);
            }

            // This only runs after the new settings file is in place.
            WriteRegistryDisabledFeatures();
        }

        /// <summary>
        /// Replaces the current settings file with the newly written settings file
        /// </summary>
        /// <param name="tempSettingsFile">The newly written settings file</param>
        /// <param name="finalSettingsFile">The settings file to replace</param>
        /// <remarks>
        /// File.Replace is atomic, but it is not supported by every file system on every platform.
        /// When the platform does not support it, the file is moved aside to a temporary backup, the
        /// new settings file is moved into place, and the temporary backup is only removed once the
        /// new file is in place. A failure at any of those steps never leaves the app without the
        /// previous settings file, because the previous file is restored instead.
        /// </remarks>
        internal static void ReplaceSettingsFile(FileInfo tempSettingsFile, FileInfo finalSettingsFile)
        {
            finalSettingsFile.Refresh();
            // With no existing file there is nothing to preserve, so a plain move is enough.
            if (!finalSettingsFile.Exists)
            {
                File.Move(tempSettingsFile.FullName, finalSettingsFile.FullName);
                return;
            }

            var backupFilePath = Path.Combine(finalSettingsFile.DirectoryName, Path.GetRandomFileName());
            var replaceSucceeded = false;
            try
            {
                // Passing true for ignoreMetadataErrors keeps attribute or ACL merge failures from
                // aborting the replace.
                File.Replace(tempSettingsFile.FullName, finalSettingsFile.FullName, backupFilePath, true);
                replaceSucceeded = true;
            }
            catch (Exception ex) when (ex is PlatformNotSupportedException || ex is IOException ||
                                       ex is UnauthorizedAccessException)
            {
                // File.Replace is not supported by every file system or platform, fall back to a
                // reversible rename so the app never ends up without a settings file.
                _log?.LogWarning(
                    $"The settings file could not be replaced in a single operation, falling back to a reversible rename: {ex.GetType().Name}: {ex.Message}");

                ReplaceSettingsFileByRename(tempSettingsFile, finalSettingsFile, backupFilePath);
                replaceSucceeded = true;
            }
            finally
            {
                // If the rename fallback throws, replaceSucceeded stays false and the backup path
                // is kept. At that point it may hold the only copy of the previous settings.
                if (replaceSucceeded)
                {
                    TryDeleteFile(backupFilePath);
                }
            }
        }

        /// <summary>
        /// Replaces the current settings file with the newly written settings file using a reversible rename
        /// </summary>
        /// <param name="tempSettingsFile">The newly written settings file</param>
        /// <param name="finalSettingsFile">The settings file to replace</param>
        /// <param name="backupFilePath">The temporary path used to keep the previous settings file in place</param>
        /// <remarks>
        /// The previous settings file is only removed once the new file is in place. If the final
        /// move fails, the previous file is restored, and the new file is left at the temporary path
        /// so it is not lost.
        /// </remarks>
        internal static void ReplaceSettingsFileByRename(FileInfo tempSettingsFile, FileInfo finalSettingsFile,
            string backupFilePath)
        {
            // The old file is moved aside first to free the final path. It is deleted only later
            // by the caller, after the new file is in place.
            File.Move(finalSettingsFile.FullName, backupFilePath);

            try
            {
                File.Move(tempSettingsFile.FullName, finalSettingsFile.FullName);
            }
            catch (Exception ex)
            {
                _log?.LogError(
                    $"The new settings file could not be moved into place, restoring the previous one: {ex.GetType().Name}: {ex.Message}");

                TryRestorePreviousSettings(backupFilePath, finalSettingsFile);
                // The exception is rethrown after the restore attempt so SaveTo reports the
                // failure. The new content remains at the temporary path.
                throw;
            }
        }

        /// <summary>
        /// Attempts to restore the previous settings file from its temporary backup
        /// </summary>
        /// <param name="backupFilePath">The temporary path holding the previous settings file</param>
        /// <param name="finalSettingsFile">The settings file to restore</param>
        /// <returns>True if the previous settings file was restored</returns>
        /// <remarks>
        /// When the restore also fails, the previous settings file is left at its temporary path and
        /// the failure is logged, so the settings are not lost and can be recovered manually.
        /// </remarks>
        internal static bool TryRestorePreviousSettings(string backupFilePath, FileInfo finalSettingsFile)
        {
            try
            {
                // File.Move does not overwrite on .NET Framework, so this throws if anything
                // already occupies the final path.
                File.Move(backupFilePath, finalSettingsFile.FullName);
                return true;
            }
            catch (Exception ex)
            {
                _log?.LogError(
                    $"The previous settings file could not be restored to '{finalSettingsFile.FullName}': {ex.GetType().Name}: {ex.Message}. The previous settings have been left at '{backupFilePath}' and can be renamed back to '{finalSettingsFile.Name}' to recover them.");

                return false;
            }
        }

        /// <summary>
        /// Attempts to delete a file, if it is no longer needed
        /// </summary>
        /// <param name="filePath">The file to delete</param>
        private static void TryDeleteFile(string filePath)
        {
            try
            {
                if (!string.IsNullOrEmpty(filePath) && File.Exists(filePath))
                {
                    File.Delete(filePath);
                }
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                _log?.LogDebug(
                    $"The temporary settings file '{filePath}' could not be deleted: {ex.GetType().Name}: {ex.Message}");
            }
        }
    }
}
