using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CylaTra;

namespace AlroRex.Settings
{
    /// <summary>
    /// Packs the settings files into a cabinet under &lt;rootFolder&gt;\Backup and prunes old
    /// cabinets of the same prefix.
    /// </summary>
    public class SettingsBackupManager
    {
        /// <summary>
        /// files are relative to sourceOverride, or to rootFolder when it is not given. With
        /// overwriteToday set, one cabinet a day (prefix_yyyyMMdd.cab) is kept and rewritten;
        /// otherwise each call gets its own time-stamped name. An existing cabinet of the same name
        /// is replaced only when overwrite is set. Afterwards cabinets older than maxAgeDays are
        /// removed, always leaving the newest minimumToKeep, and at most maxFilesToRetain remain.
        /// Returns the cabinet, or null when none of the files exists.
        /// </summary>
        public FileInfo BackupSettingsToCAB(List<string> files, string prefix, string rootFolder, int maxFilesToRetain,
            int maxAgeDays, int minimumToKeep, int overwrite, int overwriteToday, string sourceOverride = null)
        {
            var sourceRoot = string.IsNullOrEmpty(sourceOverride) ? rootFolder : sourceOverride;
            var existing = (files ?? new List<string>()).Where(f => File.Exists(Path.Combine(sourceRoot, f))).ToList();
            if (!existing.Any())
            {
                return null;
            }

            var backupFolder = Path.Combine(rootFolder, "Backup");
            Directory.CreateDirectory(backupFolder);
            var now = DateTime.Now;
            var name = prefix + "_" + (overwriteToday == 1 ? now.ToString("yyyyMMdd") : now.ToString("yyyyMMdd_HHmmss")) + ".cab";
            var cabinet = new FileInfo(Path.Combine(backupFolder, name));
            if (cabinet.Exists && overwrite != 1)
            {
                return cabinet;
            }
            if (cabinet.Exists)
            {
                cabinet.Delete();
            }

            FileSystem.CompressFiles(sourceRoot, existing, cabinet.FullName);
            cabinet.Refresh();
            Prune(backupFolder, prefix, maxFilesToRetain, maxAgeDays, minimumToKeep);
            return cabinet;
        }

        private static void Prune(string backupFolder, string prefix, int maxFilesToRetain, int maxAgeDays, int minimumToKeep)
        {
            var cabinets = new DirectoryInfo(backupFolder).GetFiles(prefix + "*.cab")
                .OrderByDescending(f => f.LastWriteTimeUtc).ToList();
            var cutoff = DateTime.UtcNow.AddDays(-maxAgeDays);
            for (var i = 0; i < cabinets.Count; i++)
            {
                if (i >= maxFilesToRetain || (i >= minimumToKeep && cabinets[i].LastWriteTimeUtc < cutoff))
                {
                    cabinets[i].Delete();
                }
            }
        }
    }
}
