using TallaLin;
using PelbeFen;
using velveren.Constants;
using evlaDex.Shared.Models;
using AlroRex.Settings;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Cloud;
using AlroRex.Cred;
using AlroRex.Detect;
using AlroRex.Download;
using AlroRex.Notification;
using AlroRex.Strings;
using TordeNia;
using System;
using System.Collections.Generic;
using System.IO;
using System.Management;
using System.Security;
using System.Security.Cryptography;
using System.Xml;


namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        /// <summary>
        /// Best-effort removal of a cleanup staging folder. An access or I/O failure while cleaning up is not an error that
        /// should ever replace the result that produced it, so it is only reported.
        /// </summary>
        void TryDeleteDirectory(string folder)
        {
            try
            {
                if (!string.IsNullOrEmpty(folder) && Directory.Exists(folder))
                {
                    // Recursive delete, so a staging folder with contents is removed in one call.
                    Directory.Delete(folder, true);
                }
            }
            catch (Exception e)
            {
                _log?.LogException("while cleaning up the settings backup staging folder", e);
            }
        }

        /// <summary>
        /// is Cloud translations configured
        /// </summary>
        /// <returns>true if we have the Last 2 public keys and a customer id configured </returns>
        public bool IsCloudConfigured()
        {
            // All three values must be non-blank; any one that is null or whitespace means cloud
            // access is not configured.
            return !string.IsNullOrWhiteSpace(CustomerId) &&
                    !string.IsNullOrWhiteSpace(PublicKey1) &&
                    !string.IsNullOrWhiteSpace(PublicKey2);
        }


        /// <summary>
        /// Writes an XML element containing a string value if the value is not empty or null or matches the specified default value
        /// </summary>
        /// <param name="writer">XmlWriter to write the element to</param>
        /// <param name="elementName">Name of the XML element to write</param>
        /// <param name="value">String value to write to the XML element</param>
        /// <param name="defaultValue">Default value to compare against, element will not be written if value matches this</param>
        /// <param name="stringComparison">StringComparison type to use for comparison, defaults to InvariantCultureIgnoreCase</param>
        void WriteStringIfNonEmptyOrDefault(XmlWriter writer, string elementName, string value, string defaultValue, StringComparison stringComparison = StringComparison.InvariantCultureIgnoreCase)
        {
            // Whitespace-only values are treated as empty, and a value equal to the default is
            // omitted, so a later load falls back to the default.
            if (!string.IsNullOrWhiteSpace(value) && !value.Equals(defaultValue, stringComparison))
            {
                writer.WriteElementString(elementName, value);
            }
        }

        /// <summary>
        /// Saves the current settings to the specified file in XML format.
        /// Note: This will preserve "Featured" settings that are stored in the file
        /// </summary>
        /// <param name="filename">The target file path to save to</param>
        public void SaveTo(string filename)
        {
            var settingsFile = new FileInfo(filename);
            // The temp file sits beside the target so the later move or replace stays within one
            // volume.
            var tempSettingsFile = new FileInfo(Path.Combine(settingsFile.DirectoryName, Path.GetRandomFileName()));

            var featuredSettings = new List<ProductFlags>();
            // If a file already exists, preserve any featured settings
            if (settingsFile.Exists)
            {
                // Flags are read from the existing file before it is overwritten, so they are
                // carried into the new one. The list is never null here, so the null check has no
                // effect.
                featuredSettings?.AddRange(GetAllProductsFlags(settingsFile.FullName));
            }

            using (var settingsStream = new FileStream(tempSettingsFile.FullName, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            {
                SaveToStream(settingsStream, featuredSettings);
            }

            // FileInfo caches its state from construction; without a refresh Exists and Length
            // would still describe the file before it was written.
            tempSettingsFile.Refresh();

            // A missing or zero-length temp file is treated as a failed write, and the current
            // settings file is left untouched.
            if (tempSettingsFile.Exists && tempSettingsFile.Length > 0)
            {
                ReplaceSettingsFile(tempSettingsFile, settingsFile);
            }
            else
            {
                _log?.LogError("Unable to save the current Settings to a temporary file");
                throw new IOException("Unable to save the current Settings to a temporary file. " + tempSettingsFile.FullName);
            }

            // Runs only after the file swap succeeds; any exception above skips it.
            WriteRegistryDisabledFeatures();
        }

        /// <summary>
        /// Replaces the settings file with the newly written temporary file. When the target already exists it is first
        /// moved aside and the new file moved into place; when the move fails the previous file is put back.
        /// </summary>
        /// <param name="tempSettingsFile">The freshly written settings file</param>
        /// <param name="finalSettingsFile">The settings file to replace</param>
        /// <exception cref="IOException">Thrown when the new file could not be moved into place</exception>
        internal static void ReplaceSettingsFile(FileInfo tempSettingsFile, FileInfo finalSettingsFile)
        {
            // Refresh so Exists reflects the disk now rather than when the FileInfo was created.
            finalSettingsFile.Refresh();

            if (!finalSettingsFile.Exists)
            {
                // With no existing file there is nothing to back up, so a plain move is enough.
                File.Move(tempSettingsFile.FullName, finalSettingsFile.FullName);
                return;
            }

            // The replacement file may be in a different directory than the settings file, so the temporary settings file
            // is not relied upon as the backup location.
            var backupFilePath = Path.Combine(finalSettingsFile.DirectoryName, Path.GetRandomFileName());
            var previousSettingsRestored = false;

            try
            {
                // File.Replace moves the temp file over the target and keeps the old target at
                // backupFilePath; the final true ignores metadata merge errors. It can throw on
                // file systems or volumes that do not support it, which is why the narrower rename
                // path follows.
                File.Replace(tempSettingsFile.FullName, finalSettingsFile.FullName, backupFilePath, true);
                // Set only after the swap completes; if the fallback rethrows, this stays false
                // and the backup is kept on disk for recovery.
                previousSettingsRestored = true;
            }
            catch (Exception e) when (e is PlatformNotSupportedException || e is IOException || e is UnauthorizedAccessException)
            {
                _log?.LogWarning("The settings file could not be replaced in a single operation, falling back to a reversible rename: " + e.GetType().Name + ": " + e.Message);
                // The fallback reuses the same backup path, so the finally block below deletes
                // whichever backup either path left behind.
                ReplaceSettingsFileByRename(tempSettingsFile, finalSettingsFile, backupFilePath);
                previousSettingsRestored = true;
            }
            finally
            {
                // The backup is deleted only once the new file is in place; on any escaping
                // exception it is left so the previous settings stay reachable.
                if (previousSettingsRestored)
                {
                    TryDeleteFile(backupFilePath);
                }
            }
        }

        /// <summary>
        /// Replaces the settings file by renaming the previous file out of the way, moving the new file into place and
        /// restoring the previous file when the move fails.
        /// </summary>
        /// <param name="tempSettingsFile">The freshly written settings file</param>
        /// <param name="finalSettingsFile">The settings file to replace</param>
        /// <param name="backupFilePath">The location used to keep the previous settings file reachable</param>
        internal static void ReplaceSettingsFileByRename(FileInfo tempSettingsFile, FileInfo finalSettingsFile, string backupFilePath)
        {
            // Moving the old file aside first frees the target name, since File.Move on this
            // framework fails when the destination exists.
            File.Move(finalSettingsFile.FullName, backupFilePath);

            try
            {
                File.Move(tempSettingsFile.FullName, finalSettingsFile.FullName);
            }
            catch (Exception e)
            {
                _log?.LogError("The new settings file could not be moved into place, restoring the previous one: " + e.GetType().Name + ": " + e.Message);
                // The restore result is ignored and the original move exception is rethrown, so
                // callers see why the save failed rather than why recovery failed.
                TryRestorePreviousSettings(backupFilePath, finalSettingsFile);
                throw;
            }
        }

        /// <summary>
        /// Puts the previously existing settings file back after a failed replacement. Failing to restore is logged but
        /// does not replace the original failure, because the previous settings remain intact at the backup location.
        /// </summary>
        /// <param name="backupFilePath">The location holding the previously existing settings file</param>
        /// <param name="finalSettingsFile">The settings file to restore</param>
        /// <returns>True when the previous settings file was restored</returns>
        internal static bool TryRestorePreviousSettings(string backupFilePath, FileInfo finalSettingsFile)
        {
            try
            {
                File.Move(backupFilePath, finalSettingsFile.FullName);
                return true;
            }
            catch (Exception e)
            {
                _log?.LogError("The previous settings file could not be restored to '" + finalSettingsFile.FullName + "': " + e.GetType().Name + ": " + e.Message +
                    ". The previous settings have been left at '" + backupFilePath + "' and can be renamed back to '" + finalSettingsFile.Name + "' to recover them.");
                return false;
            }
        }

        /// <summary>
        /// Deletes a file, reporting but otherwise ignoring an access or I/O failure.
        /// </summary>
        /// <param name="filePath">The file to delete</param>
        static void TryDeleteFile(string filePath)
        {
            try
            {
                if (!string.IsNullOrEmpty(filePath) && File.Exists(filePath))
                {
                    File.Delete(filePath);
                }
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                // Only I/O and access failures are swallowed; other exceptions still propagate to
                // the caller.
                _log?.LogDebug("The temporary settings file '" + filePath + "' could not be deleted: " + e.GetType().Name + ": " + e.Message);
            }
        }
    }
}
