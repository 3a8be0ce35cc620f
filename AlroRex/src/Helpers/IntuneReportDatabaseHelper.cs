using System;
using System.IO;
using CylaTra;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Helper class for managing Intune Reports database location and naming.
    /// 
    /// Supports multi-tenant architecture where each tenant has its own isolated database file.
    /// Each tenant's database is stored as: Database/IntuneReports/{tenantId}.db
    /// 
    /// Also maintains backward compatibility with legacy single database path.
    /// </summary>
    public static class IntuneReportDatabaseHelper
    {
        /// <summary>
        /// Collection name for Intune Reports
        /// </summary>
        public const string AppInstallStatusCollection = "AppInstallStatus";
        public const string AppInventoryAppsCollection = "AppInventoryApps";
        public const string AppInventoryAppsDevicesCollection = "AppInventoryAppsDevices";
        public const string AppInventoryUpdatesCollection = "AppInventoryUpdates";
        public const string AppInventoryUpdatesDevicesCollection = "AppInventoryUpdatesDevices";
        /// <summary>
        /// Shares the tenant database with the report collections; names must stay distinct from
        /// the report collection names.
        /// </summary>
        public const string MetadataCollection = "_collection_metadata";

        /// <summary>
        /// Directory name where tenant databases are stored
        /// </summary>
        private const string DatabaseDirectoryName = "Database";

        /// <summary>
        /// Directory name where tenant Intune report databases are stored
        /// </summary>
        private const string IntuneReportsDirectoryName = "IntuneReports";

        /// <summary>
        /// Legacy single database filename (for migration purposes)
        /// </summary>
        private const string LegacyDatabaseFileName = "IntuneReports.db";

        /// <summary>
        /// Gets the path to the Intune Reports database directory.
        /// </summary>
        /// <returns>Full path to the IntuneReports directory</returns>
        public static string GetTenantDatabaseDirectory()
        {
            // Every tenant database lives under the install directory, so moving the install moves
            // all tenant data with it.
            var installDir = FileSystem.GetInstallDirectory();
            return Path.Combine(installDir, DatabaseDirectoryName, IntuneReportsDirectoryName);
        }

        /// <summary>
        /// Gets the path to a tenant's Intune Reports database file.
        /// Each tenant has its own isolated database for multi-tenant support.
        /// </summary>
        /// <param name="tenantId">The tenant ID</param>
        /// <returns>Full path to the tenant's Intune Reports database file (e.g., Database/IntuneReports/{tenantId}.db)</returns>
        public static string GetTenantDatabasePath(Guid tenantId)
        {
            var directory = GetTenantDatabaseDirectory();
            // Format "D" gives the hyphenated lowercase form, e.g.
            // 3f2504e0-4f89-11d3-9a0c-0305e82c3301.db, so the same tenant always maps to one file
            // name.
            return Path.Combine(directory, $"{tenantId:D}.db");
        }

        /// <summary>
        /// Gets the legacy single database path (for backward compatibility).
        /// </summary>
        /// <returns>Full path to the legacy Intune Reports database file</returns>
        public static string GetLegacyDatabasePath()
        {
            var installDir = FileSystem.GetInstallDirectory();
            // The legacy file sits beside the IntuneReports folder, not inside it, so both can
            // exist at once during migration.
            return Path.Combine(installDir, DatabaseDirectoryName, LegacyDatabaseFileName);
        }
    }
}
