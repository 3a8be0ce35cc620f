/*
 * Wraps one SqlConnection to a ConfigMgr site database and runs SELECT queries against its
 * inventory views to find which managed applications are installed, and on which devices or how
 * many. The constructor opens the connection through Connect, and each public query method checks
 * ConnectionState before doing any work, so a failed connection gives empty results instead of an
 * exception. Application searches first probe v_GS_INSTALLED_SOFTWARE with IsDBObjectAvailable.
 * GetManagedAppQuery then turns each app's filters into one or more SELECT statements, whose
 * fourth column names the search target so that callers can map rows back. The query timeout and
 * the switch that forces v_GS_INSTALLED_SOFTWARE are read from the local machine registry each
 * time they are used.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;
using PelbeFen;
using VellaRix;
using TordeNia;
using TordeNia.ConfigMgr;
using AlroRex.Settings;
using Microsoft.Win32;

namespace AlroRex.ConfigMgr
{
    /// <summary>
    /// Class to provide the Tools with access to ConfigMgr database
    /// </summary>
    public class ConfigMgrDbHelper : IDisposable
    {
        /// <summary>
        /// Supplies the server, database, credentials, auth method and optional device collection
        /// that the connection and the queries use.
        /// </summary>
        private readonly CoreSettings _dbSettings;
        /// <summary>
        /// One connection shared by every query; it is created once and afterwards only has its
        /// ConnectionString set and is opened or closed, never replaced.
        /// </summary>
        private readonly SqlConnection _sqlConnection;
        /// <summary>
        /// Default query timeout in seconds; SqlQueryTimeout also compares against it to decide
        /// whether to log.
        /// </summary>
        private readonly int _defaultSqlTimeout = 90;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="dbSettings"></param>
        public ConfigMgrDbHelper(CoreSettings dbSettings)
        {
            _dbSettings = dbSettings;
            _sqlConnection = new SqlConnection();

            // Connect logs rather than throws on failure, so construction succeeds even when the
            // database is unreachable; callers should check ConnectionState afterwards.
            Connect();
        }

        private int SqlQueryTimeout
        {
            get
            {
                // Reads the registry value on every access and clamps it to 1..600 seconds: 1000
                // gives 600, 0 or a negative value gives 1, and a missing key or non-integer value
                // falls back to 90.
                int timeout = Math.Max(Math.Min(GetRegistryIntOrDefault("SOFTWARE\\RallaTix Publishing Service", "SQLTimeoutinSeconds", _defaultSqlTimeout), 600), 1);
                // Logs only when the value differs from the default, so an unset value and a value
                // explicitly set to 90 both stay silent.
                if (timeout != _defaultSqlTimeout)
                    Logger.Write(string.Format("Using SQL query timeout of: {0}", timeout), Logger.Severity.Debug);
                return timeout;
            }
        }

        private bool UseGsInstalledSoftware
        {
            get
            {
                // Any non-zero integer turns the switch on, but it only takes effect when
                // v_GS_INSTALLED_SOFTWARE has rows, because both callers AND it with the
                // IsDBObjectAvailable result.
                return GetRegistryIntOrDefault("SOFTWARE\\RallaTix Publishing Service", "UseGsInstalledSoftware", 0) != 0;
            }
        }

        /// <summary>
        /// Public accessor for retrieving the ConnectionState from the _sqlConnection
        /// </summary>
        public ConnectionState ConnectionState
        {
            // Query methods compare this against Open before they run anything, since Connect
            // swallows its own errors.
            get { return _sqlConnection.State; }
        }

        /// <summary>
        /// Returns an empty list when no app has a non-blank SqlIncludeFilter, and callers then run
        /// no queries. Every statement yields four columns: product name, version, then either a
        /// distinct device count (summarize) or the device NetBIOS name, and finally a FromView
        /// label that callers parse back into the search-target enum.
        /// </summary>
        List<string> GetManagedAppQuery(IEnumerable<ManagedApp> appsToSearch, bool canUseInstalledSoftware, bool enforceUseInstalledSoftware, bool summarize)
        {
            var query = new List<string>();

            var squashedDefaultList = new List<string>();
            var squashedIncludeList = new List<string>();
            var squashedExcludeList = new List<string>();
            var squashedFilterList = new List<string>();

            var deviceCollectionClause = string.Empty;
            // Restricts rows to members of the configured collection by joining
            // v_FullCollectionMembership; single quotes in the collection ID are doubled so the
            // literal stays intact.
            if (!string.IsNullOrWhiteSpace(_dbSettings.DeviceCollection))
                deviceCollectionClause = $"INNER JOIN v_FullCollectionMembership fcm ON fcm.CollectionID = '{_dbSettings.DeviceCollection.Replace("'", "''")}' AND arp.ResourceID IN (fcm.ResourceID)";
            string deviceSelectClause = string.Empty;
            // The device-name column comes from v_R_System, so this join is needed only when
            // per-device rows are wanted; summary queries count ResourceID instead.
            if (!summarize)
                deviceSelectClause = "INNER JOIN v_R_System s ON s.ResourceID = arp.ResourceID";

            foreach (var app in appsToSearch)
            {
                // Apps with a blank include filter are skipped entirely and produce no predicate.
                if (!string.IsNullOrWhiteSpace(app.SqlIncludeFilter))
                {
                    // LIKE is chosen when the filter contains % or _ or both a [ and a ];
                    // otherwise an exact = match is used. The exclude filter picks its own
                    // operator the same way.
                    string lexer = app.SqlIncludeFilter.Contains("%") || app.SqlIncludeFilter.Contains("_") || (app.SqlIncludeFilter.Contains("[") && app.SqlIncludeFilter.Contains("]")) ? "LIKE" : "=";
                    string lexerEx = app.SqlExcludeFilter.Contains("%") || app.SqlExcludeFilter.Contains("_") || (app.SqlExcludeFilter.Contains("[") && app.SqlExcludeFilter.Contains("]")) ? "LIKE" : "=";
                    string includeLiteral = EscapeSqlLiteral(app.SqlIncludeFilter);
                    string excludeLiteral = EscapeSqlLiteral(app.SqlExcludeFilter);
                    string versionLiteral = EscapeSqlLiteral(app.SqlVersionInclude);
                    // Predicate for the add/remove-programs views on DisplayName0 and Version0.
                    // The exclude part is added only for a non-blank exclude filter, and the
                    // version part only when the version is not exactly "%". Example: include
                    // "Foo%", exclude "", version "2.%" gives (arp.DisplayName0 LIKE 'Foo%' AND
                    // arp.Version0 LIKE '2.%'); Trim removes the trailing space before the closing
                    // parenthesis.
                    string squashedInclude = $"(" +
                                 ($"arp.DisplayName0 {lexer} '{includeLiteral}' " +
                                 (string.IsNullOrWhiteSpace(app.SqlExcludeFilter) ? string.Empty : $"AND NOT arp.DisplayName0 {lexerEx} '{excludeLiteral}' ") +
                                 (app.SqlVersionInclude == "%" ? string.Empty : $"AND arp.Version0 LIKE '{versionLiteral}' ")).Trim() +
                                 $")";
                    // The same predicate built on ProductName0 and ProductVersion0, for the
                    // v_GS_INSTALLED_SOFTWARE statement.
                    string squashedFilter = $"(" +
                         ($"arp.ProductName0 {lexer} '{includeLiteral}' " +
                         (string.IsNullOrWhiteSpace(app.SqlExcludeFilter) ? string.Empty : $"AND NOT arp.ProductName0 {lexerEx} '{excludeLiteral}' ") +
                         (app.SqlVersionInclude == "%" ? string.Empty : $"AND arp.ProductVersion0 LIKE '{versionLiteral}' ")).Trim() +
                         $")";

                    // When enforcement is on, every app goes to the installed-software statement
                    // whatever its SqlSearchTarget.
                    if (enforceUseInstalledSoftware)
                    {
                        squashedFilterList.Add(squashedFilter);
                    } else
                    {
                        // 32-bit targets go to squashedIncludeList, which feeds the
                        // v_GS_ADD_REMOVE_PROGRAMS statement, and 64-bit targets go to
                        // squashedExcludeList, which feeds v_GS_ADD_REMOVE_PROGRAMS_64.
                        switch (app.SqlSearchTarget)
                        {
                            case evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets.Target32Bit:
                                squashedIncludeList.Add(squashedInclude);
                                break;
                            case evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets.Target64Bit:
                                squashedExcludeList.Add(squashedInclude);
                                break;
                            default:
                                // Any other target uses v_GS_INSTALLED_SOFTWARE when it has data,
                                // and otherwise both add/remove-programs views.
                                if (canUseInstalledSoftware)
                                {
                                    squashedFilterList.Add(squashedFilter);
                                } else
                                {
                                    squashedDefaultList.Add(squashedInclude);
                                }
                                break;
                        }
                    }
                }
            }

            // All predicates in a bucket are joined with OR, so a single statement covers every
            // app in that bucket. Summary mode adds GROUP BY on name and version, so the count is
            // per product version. This statement is labelled TargetDefault even when enforcement
            // filled the bucket.
            if (squashedFilterList.Any())
            {
                var filters = string.Join(" OR ", squashedFilterList);
                query.Add(
                    $"SELECT DISTINCT arp.ProductName0 AS [ProductName], arp.ProductVersion0 AS [ProductVersion], {(summarize ? "COUNT(DISTINCT arp.ResourceID) as [InstallCount]" : "s.Netbios_Name0 AS [DeviceName]")}, 'TargetDefault' AS [FromView] FROM dbo.v_GS_INSTALLED_SOFTWARE arp {deviceCollectionClause} {deviceSelectClause} WHERE " + filters + " " +
                    (summarize ? "GROUP BY arp.ProductName0, arp.ProductVersion0" : string.Empty));
            }

            // 32-bit bucket, read from v_GS_ADD_REMOVE_PROGRAMS and labelled Target32Bit.
            if (squashedIncludeList.Any())
            {
                var filters = string.Join(" OR ", squashedIncludeList);
                query.Add(
                    $"SELECT DISTINCT arp.DisplayName0 AS [ProductName], arp.Version0 AS [ProductVersion], {(summarize ? "COUNT(DISTINCT arp.ResourceID) as [InstallCount]" : "s.Netbios_Name0 AS [DeviceName]")}, 'Target32Bit' AS [FromView] FROM dbo.v_GS_ADD_REMOVE_PROGRAMS arp {deviceCollectionClause} {deviceSelectClause} WHERE " + filters + " " +
                    (summarize ? "GROUP BY arp.DisplayName0, arp.Version0" : string.Empty));
            }

            // 64-bit bucket, read from v_GS_ADD_REMOVE_PROGRAMS_64 and labelled Target64Bit.
            if (squashedExcludeList.Any())
            {
                var filters = string.Join(" OR ", squashedExcludeList);
                query.Add(
                    $"SELECT DISTINCT arp.DisplayName0 AS [ProductName], arp.Version0 AS [ProductVersion], {(summarize ? "COUNT(DISTINCT arp.ResourceID) as [InstallCount]" : "s.Netbios_Name0 AS [DeviceName]")}, 'Target64Bit' AS [FromView] FROM dbo.v_GS_ADD_REMOVE_PROGRAMS_64 arp {deviceCollectionClause} {deviceSelectClause} WHERE " + filters + " " +
                    (summarize ? "GROUP BY arp.DisplayName0, arp.Version0" : string.Empty));
            }

            // Default-target apps without installed-software data are searched in both the 64-bit
            // and the 32-bit view, giving two statements that share one predicate and both carry
            // the TargetDefault label.
            if (squashedDefaultList.Any())
            {
                var filters = string.Join(" OR ", squashedDefaultList);
                query.Add(
                    $"SELECT DISTINCT arp.DisplayName0 AS [ProductName], arp.Version0 AS [ProductVersion], {(summarize ? "COUNT(DISTINCT arp.ResourceID) as [InstallCount]" : "s.Netbios_Name0 AS [DeviceName]")}, 'TargetDefault' AS [FromView] FROM dbo.v_GS_ADD_REMOVE_PROGRAMS_64 arp {deviceCollectionClause} {deviceSelectClause} WHERE " + filters + " " +
                    (summarize ? "GROUP BY arp.DisplayName0, arp.Version0" : string.Empty));
                query.Add(
                    $"SELECT DISTINCT arp.DisplayName0 AS [ProductName], arp.Version0 AS [ProductVersion], {(summarize ? "COUNT(DISTINCT arp.ResourceID) as [InstallCount]" : "s.Netbios_Name0 AS [DeviceName]")}, 'TargetDefault' AS [FromView] FROM dbo.v_GS_ADD_REMOVE_PROGRAMS arp {deviceCollectionClause} {deviceSelectClause} WHERE " + filters + " " +
                    (summarize ? "GROUP BY arp.DisplayName0, arp.Version0" : string.Empty));
            }

            // Order is installed software, 32-bit, 64-bit, then the default pair; callers run the
            // statements in this order.
            return query;
        }

        /// <summary>
        /// Null becomes an empty string and each single quote is doubled, so it's becomes it''s
        /// inside a quoted T-SQL literal.
        /// </summary>
        private static string EscapeSqlLiteral(string value)
        {
            return (value ?? string.Empty).Replace("'", "''");
        }

        /// <summary>
        /// Reads an integer from HKEY_LOCAL_MACHINE with the key opened read-only. A missing key
        /// makes OpenSubKey return null so GetValue throws, and a value stored as a string or
        /// another non-integer type fails the cast; both end in the catch and return defaultData. A
        /// missing value name inside an existing key returns defaultData through GetValue itself.
        /// </summary>
        private int GetRegistryIntOrDefault(string keyName, string valueName, int defaultData)
        {
            try
            {
                using (var key = Registry.LocalMachine.OpenSubKey(keyName, false))
                {
                    return (int)key.GetValue(valueName, defaultData);
                }
            }
            catch (Exception)
            {
                //Registry key not found, or not an int
            }
            return defaultData;
        }

        /// <summary>
        /// Perform an IsDBNull check then get an Int from SQL
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="index"></param>
        /// <returns></returns>
        private int GetSqlInteger(SqlDataReader reader, int index)
        {
            // A NULL column yields 0, so the caller sees NULL and a real zero the same way.
            return !reader.IsDBNull(index) ? reader.GetInt32(index) : 0;
        }

        /// <summary>
        /// Perform an IsDBNull check then get a String from SQL
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="index"></param>
        /// <returns></returns>
        private string GetSqlString(SqlDataReader reader, int index)
        {
            // A NULL column yields an empty string.
            return !reader.IsDBNull(index) ? reader.GetString(index) : string.Empty;
        }

        /// <summary>
        /// Check if a given database object exists, and has data available in it.
        /// </summary>
        /// <param name="objName"></param>
        private async Task<bool> IsDBObjectAvailable(string objName)
        {
            // Calls Connect first, so the application searches, which start with this probe,
            // reopen a closed connection before their own queries.
            Connect();

            Logger.Write("Checking whether " + objName + " has data", Logger.Severity.Debug);
            bool viewAvail = false;

            try
            {
                if (ConnectionState == ConnectionState.Open)
                {
                    // OBJECT_ID with type 'V' matches only a view; when no such view exists the
                    // batch returns a single 0, so a missing view and an empty view both leave the
                    // result false. A count above zero sets it to true.
                    using (var command = new SqlCommand
                    {
                        CommandText = $"IF OBJECT_ID('{objName}', 'V') IS NOT NULL SELECT Count(*) AS [Count] FROM {objName} ELSE SELECT 0 AS [Count]",
                        Connection = _sqlConnection
                    })
                    {
                        Logger.Write("SQL query: " + command.CommandText, Logger.Severity.Debug);
                        command.CommandTimeout = SqlQueryTimeout;
                        using (var datareader = await command.ExecuteReaderAsync())
                        {
                            if (datareader.HasRows)
                            {
                                while (await datareader.ReadAsync())
                                {
                                    try
                                    {
                                        if (datareader.GetInt32(0) > 0)
                                        {
                                            Logger.Write("Data has been found in the " + objName + " - will default to using it", Logger.Severity.Debug);
                                            viewAvail = true;
                                        }
                                        else
                                        {
                                            Logger.Write("No rows found in " + objName + " - will default to v_Add_Remove_Programs", Logger.Severity.Debug);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Logger.WriteException("while querying the ConfigMgr database", ex);
                                    }
                                }
                            }
                            else
                            {
                                Logger.Write("No rows found in " + objName, Logger.Severity.Debug);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Write(ex.Message, Logger.Severity.Errors);
                // Errors are logged and rethrown, so a failed probe also aborts the application
                // search that called it.
                throw;
            }

            // Stays false when the connection is not open or no positive count was read.
            return viewAvail;
        }

        /// <summary>
        /// Connect to the ConfigMgr database.
        /// </summary>
        public void Connect()
        {
            try
            {
                // Does nothing when the connection is already open, so it can be called before any
                // query.
                if (ConnectionState != ConnectionState.Open)
                {
                    // Credentials are put into the connection string only when both username and
                    // password are set and the method is SqlUser; every other case uses
                    // integrated security.
                    if (!string.IsNullOrEmpty(_dbSettings.ScanSccmUsername) && !string.IsNullOrEmpty(_dbSettings.ScanSccmPassword) && _dbSettings.ScanSccmConnectionMethod == Enums.ScanSccmAuthMethod.SqlUser)
                    {
                        _sqlConnection.ConnectionString = "Server=" + _dbSettings.ScanSccmServerName + ";Database=" + _dbSettings.ScanSccmDatabaseName + ";User id=" + _dbSettings.ScanSccmUsername + ";Password=" + _dbSettings.ScanSccmPassword + ";";
                    }
                    else
                    {
                        _sqlConnection.ConnectionString = "Server=" + _dbSettings.ScanSccmServerName + ";Database=" + _dbSettings.ScanSccmDatabaseName + ";Integrated Security=sspi;";
                    }

                    _sqlConnection.Open();
                }
            }
            catch (Exception ex)
            {
                // Open failures are only logged and not rethrown; callers must check
                // ConnectionState to know whether this succeeded.
                Logger.WriteException("while connecting to the ConfigMgr database", ex);
            }
        }

        /// <summary>
        /// Disconnect from the configMgr database.
        /// </summary>
        public void Disconnect()
        {
            try
            {
                // Closes only an open connection; a closed SqlConnection can be opened again by a
                // later Connect call.
                if (ConnectionState == ConnectionState.Open)
                    _sqlConnection.Close();
            }
            catch (Exception ex)
            {
                Logger.WriteException("while disconnecting to the ConfigMgr database", ex);
            }
        }

        /// <summary>
        /// Dispose of the _sqlConnection instance correctly by disconnecting
        /// </summary>
        public void Dispose()
        {
            // Delegates to Disconnect, so a second call does nothing because the connection is no
            // longer open.
            Disconnect();
        }

        /// <summary>
        /// Get a list of all ConfigMgr device collections, and store their 
        /// ID, name and member count in their holder fields
        /// so they can be displayed in the Tool.
        /// </summary>
        public async Task<List<ConfigMgrCollection>> GetCollectionsAsync()
        {
            // Does not call Connect; when the connection is not open it returns an empty list
            // without logging an error.
            var collections = new List<ConfigMgrCollection>();
            Logger.Write("Querying for list of Device Collections from the ConfigMgr database", Logger.Severity.Debug);

            try
            {
                if (ConnectionState == ConnectionState.Open)
                {
                    // The database name is bracket-quoted with any ] doubled, and only rows with
                    // CollectionType 2 are read; the columns are then taken by position as ID,
                    // name and member count.
                    var command = new SqlCommand
                    {
                        CommandText = "SELECT CollectionID, Name, MemberCount FROM [" + (_dbSettings.ScanSccmDatabaseName ?? string.Empty).Replace("]", "]]") +
                                      "].DBO.v_Collection WHERE CollectionType = 2;",
                        Connection = _sqlConnection
                    };
                    using (command)
                    {
                        Logger.Write("SQL query: " + command.CommandText, Logger.Severity.Debug);
                        command.CommandTimeout = SqlQueryTimeout;
                        using (var datareader = await command.ExecuteReaderAsync())
                        {
                            if (datareader.HasRows)
                            {
                                while (await datareader.ReadAsync())
                                {
                                    try
                                    {
                                        // A row that fails to read is logged and skipped, so the
                                        // list can hold fewer entries than the query returned.
                                        collections.Add(new ConfigMgrCollection
                                        {
                                            CollectionID = GetSqlString(datareader, 0),
                                            CollectionName = GetSqlString(datareader, 1),
                                            MemberCount = GetSqlInteger(datareader, 2)
                                        });
                                    }
                                    catch (Exception ex)
                                    {
                                        Logger.WriteException("while querying the ConfigMgr database", ex);
                                    }
                                }
                            }
                            else
                            {
                                Logger.Write("No Device Collections found", Logger.Severity.Debug);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Query-level errors, SQL errors included, are logged and swallowed; the caller
                // receives whatever collections were read before the failure.
                Logger.Write(ex.Message, Logger.Severity.Errors);
            }

            return collections;
        }

        /// <summary>
        /// Gets a list of applications that match the search criteria specified in
        /// appsToSearch that are deployed across the estate, defined in the users
        /// collection setting.
        /// </summary>
        /// <returns></returns>
        public async Task<IEnumerable<DiscoveredApplication>> GetDiscoveredApplicationsAsync(IEnumerable<ManagedApp> appsToSearch)
        {
            var discoveredApplications = new List<DiscoveredApplication>();

            // The probe reconnects if needed and rethrows its errors, so a failure here propagates
            // before the try block below is reached.
            bool installedSoftwareHasData = await IsDBObjectAvailable("v_GS_INSTALLED_SOFTWARE");
            // Enforcement needs both the registry switch and data in the view; with the switch on
            // but the view empty, apps keep their per-target views.
            bool enforceUseInstalledSoftware = UseGsInstalledSoftware && installedSoftwareHasData;
            if (enforceUseInstalledSoftware) Logger.Write($"Targeting dbo.v_GS_INSTALLED_SOFTWARE for application detection. This is being enforced via the UseGsInstalledSoftware registry property", Logger.Severity.Debug);

            try
            {
                if (ConnectionState == ConnectionState.Open)
                {
                    // One command is reused for every statement; each reader is disposed before
                    // CommandText changes and the next statement runs on the single shared
                    // connection.
                    var command = new SqlCommand
                    {
                        Connection = _sqlConnection,
                        CommandTimeout = SqlQueryTimeout
                    };

                    using (command)
                    {
                        // Per-device mode: column 2 holds the device name rather than a count.
                        var queries = GetManagedAppQuery(appsToSearch, installedSoftwareHasData, enforceUseInstalledSoftware, false);

                        foreach (var query in queries)
                        {
                            command.CommandText = query;
                            Logger.Write("Performing SQL Query: " + command.CommandText, Logger.Severity.Debug);

                            using (var datareader = await command.ExecuteReaderAsync())
                            {
                                if (datareader.HasRows)
                                {
                                    while (await datareader.ReadAsync())
                                    {
                                        try
                                        {
                                            var discoveryCrumb = string.Empty;
                                            // DiscoveryCrumb names the view the row's statement
                                            // read. Under enforcement it is always
                                            // v_GS_INSTALLED_SOFTWARE; otherwise the FromView
                                            // label in column 3 is parsed back into the enum, and
                                            // a label that does not parse throws and the row is
                                            // dropped by the catch below.
                                            if (enforceUseInstalledSoftware)
                                            {
                                                discoveryCrumb = "v_GS_INSTALLED_SOFTWARE";
                                            }
                                            else
                                            {
                                                switch ((evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets)Enum.Parse(typeof(evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets), datareader.GetString(3)))
                                                {
                                                    case evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets.Target32Bit:
                                                        discoveryCrumb = "v_GS_ADD_REMOVE_PROGRAMS";
                                                        break;
                                                    case evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets.Target64Bit:
                                                        discoveryCrumb = "v_GS_ADD_REMOVE_PROGRAMS_64";
                                                        break;
                                                    case evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets.TargetDefault:
                                                        // TargetDefault rows come from
                                                        // v_GS_INSTALLED_SOFTWARE when it has data;
                                                        // otherwise they come from either
                                                        // add/remove-programs view and are all reported as
                                                        // v_Add_Remove_Programs.
                                                        discoveryCrumb = installedSoftwareHasData ? "v_GS_INSTALLED_SOFTWARE" : "v_Add_Remove_Programs";
                                                        break;
                                                }
                                            }

                                            // GetString throws on a NULL column, for example a
                                            // device with no name, and the row is then logged and
                                            // dropped.
                                            var discoveredApplication = new DiscoveredApplication
                                            {
                                                ApplicationName = datareader.GetString(0),
                                                ApplicationVersion = datareader.GetString(1),
                                                DeviceName = datareader.GetString(2),
                                                DiscoveryCrumb = discoveryCrumb
                                            };

                                            discoveredApplications.Add(discoveredApplication);
                                        }
                                        catch (Exception ex)
                                        {
                                            Logger.WriteException("while querying the ConfigMgr database", ex);
                                        }
                                    }
                                }
                                else
                                {
                                    // Logged once per statement that returns no rows, so a search
                                    // spanning several views can log it more than once.
                                    Logger.Write("ConfigMgr database scan completed with no matches found...", Logger.Severity.Warning);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while querying the ConfigMgr database", ex);
                // Only SqlException is rethrown. Because there is no per-statement catch here, a
                // SQL error in one statement also skips all later statements; other errors are
                // logged and the partial list is returned.
                if (ex is SqlException) throw;
            }

            return discoveredApplications;
        }

        /// <summary>
        /// Gets a list of applications that match the search criteria specified in
        /// appsToSearch that are deployed across the estate, defined in the users
        /// collection setting.
        /// </summary>
        /// <returns></returns>
        public async Task<List<ManagedApp>> SearchManagedApplicationsInConfigMgr(IEnumerable<ManagedApp> appsToSearch)
        {
            // Returns one entry per matched app name, with Count summed over all matching rows,
            // followed by the unmatched input apps appended unchanged; when the connection is not
            // open the list stays empty and nothing is appended.
            var allFoundApplications = new List<ManagedApp>();

            bool installedSoftwareHasData = await IsDBObjectAvailable("v_GS_INSTALLED_SOFTWARE");
            bool enforceUseInstalledSoftware = UseGsInstalledSoftware && installedSoftwareHasData;
            if (enforceUseInstalledSoftware) Logger.Write($"Targeting dbo.v_GS_INSTALLED_SOFTWARE for application detection. This is being enforced via the UseGsInstalledSoftware registry property", Logger.Severity.Debug);

            try
            {
                if (ConnectionState == ConnectionState.Open)
                {
                    var command = new SqlCommand
                    {
                        Connection = _sqlConnection,
                        CommandTimeout = SqlQueryTimeout
                    };

                    using (command)
                    {
                        // Groups the input by SqlSearchTarget so that each result row is tested
                        // only against the apps whose target produced its FromView label.
                        var appsBySqlSearchTarget = appsToSearch.GroupBy(a => a.SqlSearchTarget).ToDictionary(ma => ma.Key, ma => ma.ToList());
                        // Summary mode: column 2 holds COUNT(DISTINCT ResourceID) for each product
                        // name and version.
                        var queries = GetManagedAppQuery(appsToSearch, installedSoftwareHasData, enforceUseInstalledSoftware, true);
                        foreach(var query in queries)
                        {
                            // Each statement has its own catch, so an error in one, SQL errors
                            // included, is logged and the remaining statements still run.
                            try
                            {
                                command.CommandText = query;
                                Logger.Write("Performing SQL Query: " + command.CommandText, Logger.Severity.Debug);
                                using (var datareader = await command.ExecuteReaderAsync())
                                {
                                    if (datareader.HasRows)
                                    {
                                        while (await datareader.ReadAsync())
                                        {
                                            IEnumerable <ManagedApp> appsToSearchForRow = null;
                                            if (enforceUseInstalledSoftware)
                                            {
                                                appsToSearchForRow = appsToSearch;
                                            } else
                                            {
                                                // Parses the FromView label and looks up its apps; a
                                                // label with no apps in the dictionary throws
                                                // KeyNotFoundException, which ends this statement
                                                // through the per-statement catch.
                                                var sqlsearchTarget = (evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets)Enum.Parse(typeof(evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets), datareader.GetString(3));
                                                appsToSearchForRow = appsBySqlSearchTarget[sqlsearchTarget];
                                            }

                                            // TestIsManagedApp receives the candidate apps plus
                                            // the row's product name and version, with NULLs
                                            // turned into empty strings, and every app it returns
                                            // is credited with the row's count.
                                            var found = ManagedApp.TestIsManagedApp(appsToSearchForRow, GetSqlString(datareader, 0), GetSqlString(datareader, 1));
                                            if (found.Any())
                                            {
                                                foreach (var foundApplication in found)
                                                {
                                                    // Entries are merged by ApplicationName, so rows for
                                                    // different versions of one app add up. Example: Foo
                                                    // 1.0 counted on 3 devices and Foo 1.1 counted on 5,
                                                    // both matched to Foo, leave one entry whose Count
                                                    // grew by 8.
                                                    var searchedApplication = allFoundApplications.Find(a => a.ApplicationName == foundApplication.ApplicationName);
                                                    if (searchedApplication != null)
                                                    {
                                                        searchedApplication.Count += datareader.GetInt32(2);
                                                    }
                                                    else
                                                    {
                                                        // The first match adds the Clone() result rather
                                                        // than the found object, and the row count is added
                                                        // on top of whatever Count the clone carries.
                                                        searchedApplication = foundApplication.Clone();
                                                        searchedApplication.Count += datareader.GetInt32(2);
                                                        allFoundApplications.Add(searchedApplication);
                                                    }
                                                    // Logs the running total, adding an s to device when
                                                    // Count exceeds 1.
                                                    Logger.Write($"Application: [{datareader.GetString(0)}] identified in scan as Supported Product: [{foundApplication.ApplicationName}] has been detected by SCCM on {searchedApplication.Count} device{(searchedApplication.Count > 1 ? "s" : string.Empty)}.", Logger.Severity.Debug);
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        Logger.Write("ConfigMgr database scan completed with no matches found...", Logger.Severity.Warning);
                                    }
                                }
                            } catch(Exception ex)
                            {
                                Logger.WriteException("while querying the ConfigMgr database", ex);
                            }
                        }
                    }

                    // Get non matched SccmAppNames, missing from List
                    var notDiscoveredApps = appsToSearch.Where(a => !allFoundApplications.Select(f => f.ApplicationName).ToList().Contains(a.ApplicationName)).ToList();

                    // Append non matches as discovered app (but count 0)
                    allFoundApplications.AddRange(notDiscoveredApps);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while querying the ConfigMgr database", ex);
                if (ex is SqlException) throw;
            }
            return allFoundApplications;
        }
    }
}
