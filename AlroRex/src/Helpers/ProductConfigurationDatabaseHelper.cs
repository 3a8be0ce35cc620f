using System.IO;
using CylaTra;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Helper class for managing ProductConfiguration database location and naming.
    /// Uses the payload folder configured in the config file.
    /// </summary>
    public static class ProductConfigurationDatabaseHelper
    {
        /// <summary>
        /// Collection name for ProductConfiguration tracking in LiteDB
        /// </summary>
        public const string TrackingCollection = "ProductConfigurationTracking";

        /// <summary>
        /// Directory name for database files
        /// </summary>
        private const string DatabaseDirectoryName = "Database";

        /// <summary>
        /// Filename for the ProductConfiguration database
        /// </summary>
        private const string DatabaseFileName = "ProductConfigurations.db";

        /// <summary>
        /// Gets the path to the ProductConfiguration database file.
        /// </summary>
        /// <returns>Full path to the database file</returns>
        public static string GetDatabasePath()
        {
            // Returns only the path; the Database folder is created when a connection is opened
            // through LiteDBHelper.
            var installDir = FileSystem.GetInstallDirectory();
            return Path.Combine(installDir, DatabaseDirectoryName, DatabaseFileName);
        }
    }
}
