using System.IO;
using CylaTra;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Helper class for managing Inbox database location and naming.
    /// Uses the payload folder configured in the config file.
    /// </summary>
    public static class InboxDatabaseHelper
    {
        /// <summary>
        /// Collection name for Inbox events in LiteDB
        /// </summary>
        public const string InboxCollection = "EventInbox";

        /// <summary>
        /// Directory name for database files
        /// </summary>
        private const string DatabaseDirectoryName = "Database";

        /// <summary>
        /// Filename for the Inbox database
        /// </summary>
        private const string DatabaseFileName = "EventInbox.db";

        /// <summary>
        /// Gets the path to the Inbox database file.
        /// </summary>
        /// <returns>Full path to the database file</returns>
        public static string GetDatabasePath()
        {
            // The path is rebuilt on each call from the install directory; the file itself is not
            // created here.
            var installDir = FileSystem.GetInstallDirectory();
            return Path.Combine(installDir, DatabaseDirectoryName, DatabaseFileName);
        }
    }
}
