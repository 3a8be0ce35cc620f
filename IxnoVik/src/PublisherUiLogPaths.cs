/*
 * Builds the directory paths where publisher UI logs may be kept: a per-user folder under the
 * shared application-data root, and folders under the user's Documents and profile directories.
 * The two path lists come from the same sources. The write-probe list uses the current user's
 * shared folder, while the collection list uses the whole shared root, so folders for all users
 * under it are included. Profile paths that cannot be resolved come back empty and are dropped
 * from both lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace IxnoVik
{
    public static class PublisherUiLogPaths
    {
        public static string ProgramDataUiLogRoot =>
            Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "RallaTix",
                "Logs",
                "Publisher");

        public static string GetProgramDataUserLogPath()
        {
            return Path.Combine(ProgramDataUiLogRoot, GetSafeUserFolderName());
        }

        public static string GetDocumentsUiLogPath()
        {
            return CombineProfileLogPath(Environment.SpecialFolder.Personal);
        }

        public static string GetUserProfileUiLogPath()
        {
            return CombineProfileLogPath(Environment.SpecialFolder.UserProfile);
        }

        public static IEnumerable<string> GetWriteProbeCandidates()
        {
            return new[]
            {
                GetProgramDataUserLogPath(),
                GetDocumentsUiLogPath(),
                GetUserProfileUiLogPath()
            }.Where(path => !string.IsNullOrWhiteSpace(path));
        }

        public static IEnumerable<string> GetCollectionRoots()
        {
            return new[]
            {
                ProgramDataUiLogRoot,
                GetDocumentsUiLogPath(),
                GetUserProfileUiLogPath()
            }.Where(path => !string.IsNullOrWhiteSpace(path));
        }

        public static string GetSafeUserFolderName()
        {
            string userName;

            try
            {
                userName = Environment.UserName;
            }
            catch
            {
                // Reading the user name can throw, so a fixed folder name is used instead.
                return "User";
            }

            if (string.IsNullOrWhiteSpace(userName))
            {
                return "User";
            }

            // Each character that is invalid in a file name becomes an underscore, so "a:b" turns
            // into "a_b" and the name stays a single folder segment.
            var invalidChar = Path.GetInvalidFileNameChars();
            foreach (var ch in invalidChar)
            {
                userName = userName.Replace(ch, '_');
            }

            return userName;
        }

        /// <summary>
        /// Null or whitespace input is returned unchanged. Otherwise a Logs segment is added unless
        /// the path, with trailing separators ignored, already ends in Logs. For example, C:\Data\
        /// becomes C:\Data\Logs, and C:\Data\Logs\ is returned as given.
        /// </summary>
        public static string GetEffectiveLogDirectory(string configuredLogPath)
        {
            if (string.IsNullOrWhiteSpace(configuredLogPath))
            {
                return configuredLogPath;
            }

            var trimmed = configuredLogPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            if (!trimmed.EndsWith("Logs", StringComparison.OrdinalIgnoreCase))
            {
                return Path.Combine(configuredLogPath, "Logs");
            }

            return configuredLogPath;
        }

        /// <summary>
        /// A failed or blank folder lookup returns an empty string rather than throwing, which lets
        /// the list methods filter that path out.
        /// </summary>
        private static string CombineProfileLogPath(Environment.SpecialFolder folder)
        {
            string basePath;

            try
            {
                basePath = Environment.GetFolderPath(folder);
            }
            catch
            {
                return string.Empty;
            }

            if (string.IsNullOrWhiteSpace(basePath))
            {
                return string.Empty;
            }

            return Path.Combine(
                basePath,
                "RallaTix",
                "Publisher",
                "Logs");
        }
    }
}
