/*
 * Wraps one SqlConnection to a WSUS database. The constructor fixes the server, the database and a
 * query timeout read from the registry. Connect opens the connection with either SQL or integrated
 * authentication, and the query and update methods act only while it is open. ShowUpdatesInConsole
 * and HideUpdatesInConsole set the IsLocallyPublished flag of the given updates, and
 * GetThirdPartyCategoryCount counts categories of locally published updates. Call Connect first
 * and Disconnect when done, since the same connection object is reused across calls. Log output
 * goes through the static SqlLog delegates, and each of them may be left null.
 */
using Microsoft.Win32;
using TorvaDex.Exceptions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace TorvaDex
{
    public class SqlHelper
    {
        #region Constructors

        public SqlHelper(string serverName, string dbName)
        {
            ServerName = serverName;
            DatabaseName = dbName;

            // Default value is 90 seconds. Value is changeable throught the registery.
            SqlQueryTimeout = Math.Max(Math.Min(GetRegistryDataOrDefault("SOFTWARE\\RallaTix Publishing Service", "SQLTimeoutinSeconds", 90), 600), 1);

            // Only a timeout that differs from the default is logged.
            if (SqlQueryTimeout != 90)
            {
                SqlLog.Debug?.Invoke($"SQL query timeout set to: {SqlQueryTimeout} for application detection.");
            }
        }

        #endregion Constructors

        #region Private fields

        /// <summary>
        /// Created once and reused by every Connect and Disconnect. Its connection string is
        /// replaced on each Connect that finds it not open.
        /// </summary>
        private SqlConnection _sqlConnection = new SqlConnection();
        private string debugConnect = "Connecting to the database";
        private string debugConnected = "Connected to the database successfully";
        private string debugConnectUsingLogin = "Using SQL authentication";
        private string debugConnectWithCurrentCredentials = "Using integrated security";
        private string debugDisconnecting = "Disconnecting from the database";
        private string debugNotConnected = "Not connected to the database";
        private string errErrorQuerySql = "Error while querying the WSUS database:";
        private string errErrorWhileDisconnecting = "Error while disconnecting from the WSUS databse";
        private string errFailedToConnect = "Failed to connect to the database:";

        #endregion Private fields
        /// <summary>
        /// Getter-only, so only the constructor can change it. The initializer value is always
        /// overwritten there.
        /// </summary>
        public int SqlQueryTimeout { get; } = 90;
        #region Properties

        public string ServerName { get; set; }

        public string DatabaseName { get; set; }

        /// <summary>The connection that Connect opens; the queries of other parts run on it.</summary>
        public SqlConnection Connection => _sqlConnection;

        public ConnectionState ConnectionState
        {
            get
            {
                return _sqlConnection.State;
            }
        }

        #endregion Properties

        #region Public methods

        /// <summary>
        /// Connnect to an SQL database using the specified SQL login and password.
        /// </summary>
        /// <returns>true if the connection is successful.</returns>
        public bool Connect(string login, string password)
        {
            try
            {
                SqlLog.Debug?.Invoke(debugConnect);
                // If the connection is already open, the new login and password are ignored and
                // true is returned without reconnecting.
                if (ConnectionState != System.Data.ConnectionState.Open)
                {
                    _sqlConnection.ConnectionString = BuildConnectionString(login, password);
                    _sqlConnection.Open();
                }
                SqlLog.Debug?.Invoke(debugConnected);
                return true;
            }
            catch (Exception)
            {
                SqlLog.Error?.Invoke(errFailedToConnect);
            }
            SqlLog.Debug?.Invoke(debugNotConnected);
            return false;
        }

        /// <summary>
        /// Build an SQL connection string using either the supplied login or the currently
        /// identified account.
        /// </summary>
        internal string BuildConnectionString(string login, string password)
        {
            SqlConnectionStringBuilder connectionString = new SqlConnectionStringBuilder
            {
                DataSource = this.ServerName,
                InitialCatalog = this.DatabaseName
            };

            // SQL authentication is used only when both login and password are non-empty. For
            // example, a login with an empty password falls back to integrated security.
            if (!String.IsNullOrEmpty(login) && !String.IsNullOrEmpty(password))
            {
                SqlLog.Debug?.Invoke(debugConnectUsingLogin);
                connectionString.IntegratedSecurity = false;
                connectionString.UserID = login;
                connectionString.Password = password;
            }
            else
            {
                SqlLog.Debug?.Invoke(debugConnectWithCurrentCredentials + " " + ServerName + "\\" + DatabaseName);
                connectionString.IntegratedSecurity = true;
            }

            return connectionString.ConnectionString;
        }

        public void Disconnect()
        {
            SqlLog.Debug?.Invoke(debugDisconnecting);
            try
            {
                // Closing only an open connection makes repeated Disconnect calls harmless. Close
                // errors are logged at debug level and not rethrown.
                if (ConnectionState == ConnectionState.Open)
                {
                    _sqlConnection.Close();
                }
            }
            catch (Exception ex)
            {
                SqlLog.Debug?.Invoke(errErrorWhileDisconnecting + " " + ex.Message);
            }
        }

        public void ShowUpdatesInConsole(List<Guid> updateIDs)
        {
            // A value of 0 is written to IsLocallyPublished here and 1 in HideUpdatesInConsole.
            // GetThirdPartyCategoryCount counts only updates whose flag is 1.
            ChangeVisibilityStatus(updateIDs, 0);
        }

        public void HideUpdatesInConsole(List<Guid> updateIDs)
        {
            ChangeVisibilityStatus(updateIDs, 1);
        }

        public int GetThirdPartyCategoryCount()
        {
            try
            {
                // The SQL always targets SUSDB by name, whatever DatabaseName holds. The first
                // statement builds a temp table of category, parent and update count. The second
                // sums, for each parent of Product categories, its product count plus one for the
                // parent itself. For example, parent A with 2 products and parent B with 1 product
                // give (2+1)+(1+1)=5. SQL errors inside TRY are swallowed, and DROP TABLE runs
                // afterwards.
                if (ConnectionState == System.Data.ConnectionState.Open)
                {
                    using (SqlCommand command = new SqlCommand
                    {
                        Connection = _sqlConnection,
                        CommandTimeout = SqlQueryTimeout,
                        CommandText = @"USE SUSDB;
BEGIN TRY
SELECT
    cs.DefaultTitle AS Category,
    parent_cs.DefaultTitle AS ParentCategory,
    cs.CategoryType,
    COUNT(ct.UpdateID) AS UpdateCount
INTO #CategoryData
FROM
    [SUSDB].[dbo].[tbUpdate] AS cr
JOIN
    [SUSDB].[dbo].[vwUpdateInCategory] AS ct ON cr.UpdateID = ct.UpdateID
JOIN
    [SUSDB].[PUBLIC_VIEWS].[vCategory] AS cs ON ct.CategoryUpdateID = cs.CategoryID
LEFT JOIN
    [SUSDB].[PUBLIC_VIEWS].[vCategory] AS parent_cs ON cs.ParentCategoryID = parent_cs.CategoryID
WHERE
    cr.IsLocallyPublished = 1
    AND ct.CategoryUpdateID IS NOT NULL
GROUP BY
    cs.DefaultTitle,
    parent_cs.DefaultTitle,
    cs.CategoryType;

SELECT
    'TotalCategories' AS Name,
    SUM(TotalCategories) AS Total
FROM
    (
        SELECT
            ParentCategory AS Category,
            NULL AS ParentCategory,
            'Company' AS CategoryType,
            SUM(UpdateCount) AS UpdateCount,
            (SELECT COUNT(*) FROM #CategoryData AS sub WHERE sub.ParentCategory = main.ParentCategory AND sub.CategoryType = 'Product') + 1 AS TotalCategories
        FROM
            #CategoryData AS main
        WHERE
            CategoryType = 'Product'
        GROUP BY
            ParentCategory
    ) AS CompanyCategories;
END TRY
BEGIN CATCH
-- Nothing to do here
END CATCH
DROP TABLE #CategoryData;"
                    })
                    {
                        SqlLog.Information?.Invoke("Querying the SQL to get third-party category count.");

                        using (SqlDataReader reader = command.ExecuteReader())
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    // SUM over no matching rows yields NULL, which is reported as
                                    // 0. Only the first row is read, because both branches return.
                                    if (reader["Total"] != DBNull.Value)
                                    {
                                        int total = Convert.ToInt32(reader["Total"]);
                                        SqlLog.Information?.Invoke($"Total third party category count: {total}");
                                        return total;
                                    }
                                    else
                                    {
                                        return 0;
                                    }
                                }

                                // This is reached only when HasRows is true but Read returns no
                                // row.
                                throw new SqlHelperException("Unable to find 'Total' in the result.");
                            }
                            else
                            {
                                throw new SqlHelperException("The SQL query has returned no rows.");
                            }
                        }
                    }
                }

                throw new SqlHelperException("You must connect to the SQL server before sending any requests.");
            }
            catch(SqlHelperException)
            {
                throw;
            }
            catch (Exception e)
            {
                throw new SqlHelperException("An unexpected error has occurred while getting third-party category count. " + e.Message, e);
            }
        }

        #endregion Public methods

        #region Private methods

        private void ChangeVisibilityStatus(List<Guid> updateIDs, int visibilityStatus)
        {
            // When the connection is not open, nothing is updated and nothing is logged or thrown.
            if (ConnectionState == System.Data.ConnectionState.Open)
            {
                using (SqlCommand command = new SqlCommand())
                {
                    try
                    {
                        command.Connection = _sqlConnection;

                        // Doubling ']' keeps the name inside the bracket quoting, and a null name
                        // becomes an empty one.
                        string databaseName = (DatabaseName ?? string.Empty).Replace("]", "]]");
                        // One UPDATE runs per GUID, reusing the same command, and an empty list
                        // runs none. The first failure stops the loop and is logged. Updates that
                        // ran before it are left as they are.
                        foreach (Guid guid in updateIDs)
                        {
                            command.CommandText = $"UPDATE [{databaseName}].[dbo].[tbUpdate] SET [IsLocallyPublished] = {visibilityStatus} WHERE [UpdateID] = '{guid}';";
                            command.ExecuteNonQuery();
                        }
                    }
                    catch (Exception ex)
                    {
                        SqlLog.Error?.Invoke(errErrorQuerySql + " " + ex.Message);
                    }
                }
            }
        }

        private int GetRegistryDataOrDefault(string keyName, string valueName, int defaultData)
        {
            try
            {
                using (RegistryKey hklm = Registry.LocalMachine)
                {
                    // If the key is absent, OpenSubKey returns null and the call below throws.
                    // That exception, like a value that Convert cannot turn into an int, is
                    // caught, and the default is returned.
                    using (RegistryKey key = hklm.OpenSubKey(keyName, false))
                    {
                        return Convert.ToInt32(key.GetValue(valueName, defaultData));
                    }
                }
            }
            catch
            {
                // do nothing
            }

            return defaultData;
        }
        #endregion Private methods
    }

    /// <summary>
    /// Each delegate may be null, and callers use ?.Invoke, so an unset level is silently dropped.
    /// They are static, so every SqlHelper instance shares them.
    /// </summary>
    public static class SqlLog
    {
        public static Action<string, Exception> Exception { get; set; }

        public static Action<string> Debug { get; set; }

        public static Action<string> Information { get; set; }

        public static Action<string> Warning { get; set; }

        public static Action<string> Error { get; set; }
    }
}
