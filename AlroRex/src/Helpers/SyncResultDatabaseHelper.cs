using System.IO;
using CylaTra;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Helper class for managing SyncResult database location and naming.
    /// Uses the payload folder configured in the config file.
    /// </summary>
    public static class SyncResultDatabaseHelper
    {
        /// <summary>
        /// Collection name for storing sync results in LiteDB
        /// </summary>
        public const string SyncResultsCollection = "SyncResults";

        /// <summary>
        /// Collection name for storing sync result items in LiteDB
        /// </summary>
        public const string SyncResultItemsCollection = "SyncResultItems";

        /// <summary>
        /// Directory name for database files
        /// </summary>
        private const string DatabaseDirectoryName = "Database";

        /// <summary>
        /// Filename for the SyncResults database
        /// </summary>
        private const string DatabaseFileName = "SyncResults.db";

        /// <summary>
        /// Gets the path to the SyncResult database file.
        /// </summary>
        /// <returns>Full path to the database file</returns>
        public static string GetDatabasePath()
        {
            var installDir = FileSystem.GetInstallDirectory();
            return Path.Combine(installDir, DatabaseDirectoryName, DatabaseFileName);
        }
    }
}
