using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using PelbeFen;
using VellaRix;
using TordeNia.ConfigMgr;
using Polly;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using static PelbeFen.Enums;

namespace AlroRex.ConfigMgr
{
    public partial class ConfigMgrSmsProviderHelper
    {
        /// <summary>
        /// Tests if a sync is in progress on the SUP
        /// </summary>
        /// <returns></returns>
        public bool TestSupSyncInProgress()
        {
            List<WqlResultObject> supSyncStatus = GetAllInstances("SMS_SUPSyncStatus");
            // GetAllInstances never returns null, so this check only guards an empty loop.
            if (supSyncStatus != null)
            {
                foreach (WqlResultObject resultObject in supSyncStatus)
                {
                    string name = resultObject["WSUSServerName"].StringValue;
                    string lastSyncState = resultObject["LastSyncState"].StringValue;

                    // Enum.Parse throws on a value that is not defined in SUPLastSyncState. No
                    // exception is caught here, so it reaches the caller.
                    SUPLastSyncState syncState = (SUPLastSyncState)Enum.Parse(typeof(SUPLastSyncState), lastSyncState);

                    Logger.Write($"Identified SUP [Name: {name}] [LastSyncStatus: {syncState}]", Logger.Severity.Debug);

                    // Any one SUP in one of these active states makes the whole site count as
                    // busy. The first such SUP ends the loop.
                    if (syncState == SUPLastSyncState.WSUSSynchronizationStarted
                        || syncState == SUPLastSyncState.WSUSSynchronizationInProgressPhaseSynchronizingWSUSServer
                        || syncState == SUPLastSyncState.WSUSSynchronizationInProgressPhaseSynchronizingSMSDatabase
                        || syncState == SUPLastSyncState.WSUSSynchronizationInProgressPhaseSynchronizingInternetFacingWSUSServer)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Triggers a sync for the SUP
        /// </summary>
        /// <returns>Returns -1 if the method fails</returns>
        public int TriggerSupSyncNow(bool isFullSync)
        {
            Logger.Write("Triggering a Software Update Point synchronization...");
            // -1 is returned when the call throws or when the provider gives no ReturnValue;
            // otherwise it is the provider's own code.
            var result = -1;
            try
            {
                var wmiMethodArguments = new Dictionary<string, object> { { "fullSync", isFullSync } };
                var returnValue = ExecuteMethod("SMS_SoftwareUpdate", "SyncNow", wmiMethodArguments);
                var resultCode = returnValue.PropertyList["ReturnValue"];
                if (resultCode != null)
                {
                    // int.Parse throws on a non-numeric value, which the catch turns into -1.
                    result = int.Parse(resultCode);
                }

                Logger.Write($"Synchronization request sent with result: {result}");
            }
            catch (Exception ex)
            {
                Logger.WriteException("while triggering SUP sync. Please ensure the SUP is configured correctly and the service is running.", ex, Logger.Severity.Errors, "https://docs.vendor.example/installation-guides/configmgr/updates");
            }

            return result;
        }

        /// <summary>
        /// Gets a conflicting ConfigMgr source path (if any)
        /// </summary>
        /// <param name="sourcePath"></param>
        public List<SmsSoftwareUpdatesPackage> GetConflictingConfigMgrSourcePaths(string sourcePath)
        {
            // If the package query fails, the error is passed on, so it is never read as no conflicts.
            var deploymentPackages = GetDeploymentPackages();

            // Normalize the path being checked by ensuring it ends with a single backslash
            string pathToCheck = sourcePath.TrimEnd('\\') + "\\";

            // Find all packages where the new path starts with an existing package's source path.
            // This indicates that the new path is a child folder of an existing package's source path.
            return deploymentPackages.Where(p => pathToCheck.StartsWith(p.PkgSourcePath.TrimEnd('\\') + "\\", StringComparison.OrdinalIgnoreCase)).ToList();
        }

        /// <summary>
        /// Returns a list od deployment package objects
        /// </summary>
        /// <returns></returns>
        private List<SmsSoftwareUpdatesPackage> GetDeploymentPackages()
        {
            var deploymentPackages = new List<SmsSoftwareUpdatesPackage>();
            try
            {
                var deploymentPackageResultObjects = GetAllInstances("SMS_SoftwareUpdatesPackage", "Name, PackageID, PkgSourcePath");
                foreach (var item in deploymentPackageResultObjects)
                {
                    // This is the source path defined on the package itself. It doesn't account for the DP Content Library or the fact paths are case-insensitive.
                    if (!string.IsNullOrWhiteSpace(item["PkgSourcePath"].StringValue))
                    {
                        var package = new SmsSoftwareUpdatesPackage(item["PackageID"].StringValue, item["Name"].StringValue, item["PkgSourcePath"].StringValue);
                        deploymentPackages.Add(package);
                    }
                    else
                    {
                        Logger.Write("Identified ConfigMgr Deployment Package with an empty PkgSourcePath. This is an invalid package and will be ignored: [Name: " + item["Name"].StringValue + "] [PackageID: " + item["PackageID"].StringValue + "]", Logger.Severity.Warning);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting ConfigMgr deployment packages", ex);
                throw;
            }

            return deploymentPackages;
        }

        /// <summary>
        /// Tests if the specified admin role name already exists
        /// </summary>
        /// <param name="roleName"></param>
        /// <returns></returns>
        public bool TestAdminRoleExists(string roleName)
        {
            Logger.Write("Testing if role exists: " + roleName);

            try
            {
                // Backslash is escaped before the quote so the backslashes added for quotes are
                // not doubled again. A null name becomes an empty literal.
                string escapedRoleName = roleName?.Replace("\\", "\\\\").Replace("'", "\\'");
                string query = "SELECT RoleID FROM SMS_Role WHERE RoleName='" + escapedRoleName + "'";
                var roleObject = ExecuteQuery(query);
                foreach (object o in roleObject)
                {
                    Logger.Write("Role exists: " + roleName);
                    // A single returned row is enough to prove the name is taken.
                    return true; //Only need to return one object since it in-fact does contain another role with the same id.
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while testing if role exists [" + roleName + "]", ex);
            }

            Logger.Write("Role does not exist: " + roleName, Logger.Severity.Debug);
            return false;
        }

        /// <summary>
        /// Extracts the role name from the role definition
        /// </summary>
        /// <param name="roleXML"></param>
        /// <returns></returns>
        public static string GetAdminRoleNameFromXML(string roleXML)
        {
            try
            {
                // Load the XML string into an XmlDocument object
                XmlDocument doc = new XmlDocument();
                // A null resolver stops the document from loading external entities or DTDs.
                doc.XmlResolver = null;
                doc.LoadXml(roleXML);

                // Select the RoleName attribute from the SMS_Role element
                XmlNode roleNameNode = doc.SelectSingleNode("/SMS_Roles/SMS_Role/@RoleName");

                // Return the RoleName value
                return roleNameNode?.Value ?? string.Empty;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while extracting role name", ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Imports a new admin role. Returns -1 if the action fails
        /// </summary>
        /// <param name="rolesXml"></param>
        /// <param name="overwrite"></param>
        /// <returns></returns>
        public int ImportAdminRole(string rolesXml, bool overwrite)
        {
            Logger.Write(string.Format("Importing role {0}", overwrite));
            int result = -1;

            try
            {
                // "OverwrittenExisted" is the provider's parameter name and must be spelled
                // exactly as the provider expects.
                var wmiMethodArguments = new Dictionary<string, object> { { "RolesXml", rolesXml }, { "OverwrittenExisted", overwrite } };
                var returnValue = ExecuteMethod("SMS_Role", "ImportRole", wmiMethodArguments);
                string resultCode = returnValue.PropertyList["ReturnValue"];
                if (resultCode != null)
                {
                    result = int.Parse(resultCode);
                }

                Logger.Write(string.Format("Imported role {0}", result));
            }
            catch (Exception ex)
            {
                Logger.WriteException(string.Format("while importing role {0} {1} [{2}]", ex.Message, ex.GetType().FullName, result), ex);
            }
            return result;
        }

        /// <summary>
        /// Gets the value of an embedded property
        /// </summary>
        /// <param name="component"></param>
        /// <param name="propertyName"></param>
        /// <param name="valueName"></param>
        /// <returns></returns>
        internal string GetEmbeddedPropertyValue(WqlResultObject component, string propertyName, string valueName)
        {
            try
            {
                // A missing embedded property or value throws and is logged. The result is then
                // empty text, the same as a value that really is empty.
                return component.EmbeddedProperties[propertyName].PropertyList[valueName];
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting the value of " + valueName + " from the embedded property " + propertyName, ex);
            }

            return string.Empty;
        }

        /// <summary>
        /// Returns the path in a format that can be used in a WMIQuery wildcard
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string GetQueryFormattedPath(string path)
        {
            // First, we want to generalize the hostname portion of the path in case the SCCM server differs from the management host
            DirectoryInfo currentActionDir = new DirectoryInfo(path);
            // Climbs three levels above the given folder; a path with fewer than three parent
            // levels makes Parent null and throws here, outside the try.
            string packagePath = currentActionDir.Parent.Parent.Parent.FullName;
            string currentActionDirName = currentActionDir.Name;
            try
            {
                string extractedHostname = GetFullHostname(path);
                string nonFqdnhostName = GetNonFqdnHostname(extractedHostname) + "%";
                // For example, "\\srv.corp.local\src\..." becomes "\\srv%\src\..." so LIKE matches
                // the short name or any FQDN of the same host. Every occurrence of the hostname
                // text is replaced, not only the leading one.
                packagePath = packagePath.Replace(extractedHostname, nonFqdnhostName);
            }
            catch { }

            // Then set up a wildcard to return the objects for all SCCM servers
            // We need to deal with square brackets since they cause issues with WMIQuery for some reason: https://learn.microsoft.com/en-us/windows/win32/wmisdk/like-operator#matching-a-range
            return Path.Combine(packagePath, "%", currentActionDirName).Replace(@"\", @"\\").Replace("[", "[[]");
        }

        /// <summary>
        /// Returns the FQDN of the host in the path
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string GetFullHostname(string path)
        {
            // Assumes a UNC path starting with two backslashes. For example, for \\srv.corp\share
            // this returns "srv.corp". Without a later backslash, IndexOf is -1 and Substring
            // throws.
            int startIndex = path.Substring(2).IndexOf(@"\");
            return path.Substring(2, startIndex);
        }

        /// <summary>
        /// Returns the short hostname of the host
        /// </summary>
        /// <param name="hostname"></param>
        /// <returns></returns>
        public static string GetNonFqdnHostname(string hostname)
        {
            int index = hostname.IndexOf(".");
            // Uses index > 0 rather than >= 0, so a name beginning with "." is returned whole.
            if (index > 0)
            {
                return hostname.Substring(0, index);
            }
            return hostname;
        }

        /// <summary>
        /// Returns the portion of the path without the hostname
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string RemoveHostname(string path)
        {
            string pathWithoutDoubleSlash = path.Substring(2);
            int startIndex = pathWithoutDoubleSlash.IndexOf(@"\");
            // If the path has no backslash after the host, startIndex + 1 is 0 and the whole
            // string after the leading two characters is returned.
            return pathWithoutDoubleSlash.Substring(startIndex + 1);
        }

        /// <summary>
        /// Remove version from the title
        /// </summary>
        /// <param name="title"></param>
        /// <param name="version"></param>
        /// <returns></returns>
        public static string RemoveVersionFromTitle(string title, string version)
        {
            if (string.IsNullOrEmpty(version))
            {
                return title;
            }
            // Removing the version can leave a double space in the middle or a trailing space, so
            // those are collapsed and trimmed. For example, "App 1.2 x64" with "1.2" gives "App
            // x64".
            return title.Replace(version, string.Empty).Replace("  ", " ").TrimEnd(' ');
        }

        /// <summary>
        /// Splits a string by the specified char into a List<string> 
        /// </summary>
        /// <param name="stringToSplit"></param>
        /// <param name="splitChar"></param>
        /// <returns></returns>
        internal List<string> SplitStringByChar(string stringToSplit, char splitChar)
        {
            List<string> result = new List<string>();
            try
            {
                if (!string.IsNullOrEmpty(stringToSplit))
                {
                    // Empty pieces are dropped. For example, "a,,b" split on ',' gives ["a","b"].
                    // Null or empty input gives an empty list.
                    result = stringToSplit.Split(new char[] { splitChar }, StringSplitOptions.RemoveEmptyEntries).ToList();
                }
            }
            catch { }
            return result;
        }

        /// <summary>
        /// Executes an action and reconnects and retries it if it fails 
        /// </summary>
        private T ExecuteWithRetry<T>(Func<T> action, string errorMessage)
        {
            // Check and re-connect if needed
            EnsureConnection();

            // Every exception except UnauthorizedAccessException is retried, up to 3 times with
            // waits of 5, 10 and 15 seconds (30 s in all). Access denied fails at once, since
            // reconnecting would not change it. After the last retry the exception reaches the
            // caller.
            var retryPolicy = Policy.Handle<Exception>(ex => ex.GetType() != typeof(UnauthorizedAccessException))
             .WaitAndRetry(3, count => TimeSpan.FromSeconds(5 * count), (Exception ex, TimeSpan delay) =>
             {
                 Logger.WriteException(errorMessage, ex);
                 // Reconnects before each retry, so the next attempt runs against a fresh provider
                 // connection rather than the one that just failed.
                 EnsureConnection();
             });

            // The lock is held across all retries and their waits, so other queries on this helper
            // can block for 30 seconds or more while one call keeps failing.
            lock (_queryLock)
            {
                return retryPolicy.Execute(action);
            }
        }

        #region WMI Methods

        /// <summary>
        /// Executes a WMI method
        /// </summary>
        /// <param name="className">The name of the WMI class</param>
        /// <param name="methodName">The name of the method to execute</param>
        /// <param name="parameters">The indexed parameters of the method</param>
        /// <returns></returns>
        internal WqlArrayItems ExecuteMethod(string className, string methodName, Dictionary<string, object> parameters)
        {
            return ExecuteWithRetry(() => _connectionManager.ExecuteMethod(className, methodName, parameters) as WqlArrayItems, "while executing a WMI method. Will attempt again after reconnecting to the SMS Provider [Class: " + className + "] [Method: " + methodName + "]");
        }

        /// <summary>
        /// Creates a new instance of a WMI object
        /// </summary>
        /// <param name="className">The name of the WMI class</param>
        /// <returns></returns>
        internal WqlResultObject CreateInstance(string className)
        {
            return ExecuteWithRetry(() => _connectionManager.CreateInstance(className) as WqlResultObject, "while creating a new instance of " + className + ". Will attempt again after reconnecting to the SMS Provider");
        }

        /// <summary>
        /// Gets an instance of a WMI object by an specified identifier
        /// </summary>
        /// <example>SMS_Package.PackageID="FRA00030"</example>
        /// <param name="classAndIdentifier"></param>
        /// <returns></returns>
        internal WqlResultObject GetInstanceByIdentifier(string classAndIdentifier)
        {
            return ExecuteWithRetry(() => _connectionManager.GetInstance(classAndIdentifier) as WqlResultObject, "while getting an instance of " + classAndIdentifier + ". Will attempt again after reconnecting to the SMS Provider");

        }

        /// <summary>
        /// Gets all instances for on a WMI object
        /// </summary>
        /// <param name="className">The name of the WMI class</param>
        /// <returns></returns>
        internal List<WqlResultObject> GetAllInstances(string className, string properties = "*")
        {
            List<WqlResultObject> resultObjects = new List<WqlResultObject>();
            // properties is inserted into the query as is and must be valid WQL column text.
            WqlQueryResultsObject objectReader = ExecuteQuery("SELECT " + properties + " FROM " + className);

            if (objectReader != null)
            {
                // Enumerating the results runs outside ExecuteWithRetry and outside the lock, so a
                // failure here is not retried.
                foreach (WqlResultObject o in objectReader)
                {
                    resultObjects.Add(o);
                }
            }

            return resultObjects;
        }

        /// <summary>
        /// Gets the first WMI instance which matches with the specified filter
        /// </summary>
        /// <param name="filter">The where clause to filter the instances</param>
        /// <param name="properties">The columns to return</param>
        /// <returns></returns>
        internal WqlResultObject GetFilteredInstance(string classname, string filter, string properties = "*")
        {
            return GetFilteredInstances(classname, filter, properties).FirstOrDefault();
        }

        /// <summary>
        /// Gets all WMI instances which matches with the specified filter
        /// </summary>
        /// <param name="classname">The classname</param>
        /// <param name="filter">The where clause to filter the instances</param>
        /// <param name="properties">The columns to return</param>
        /// <returns></returns>
        internal List<WqlResultObject> GetFilteredInstances(string classname, string filter, string properties = "*")
        {
            // filter is inserted into the query unescaped. Callers must escape any literals in it
            // themselves.
            string query = "SELECT " + properties + " FROM " + classname + " WHERE " + filter;
            List<WqlResultObject> resultObjects = new List<WqlResultObject>();
            WqlQueryResultsObject objectReader = ExecuteQuery(query);

            if (objectReader != null)
            {
                foreach (WqlResultObject o in objectReader)
                {
                    resultObjects.Add(o);
                }
            }
            else
            {
                Logger.Write("No instances found for query: " + query, Logger.Severity.Debug);
            }

            return resultObjects;
        }

        /// <summary>
        /// Executes a WMI query and returns the records
        /// </summary>
        /// <param name="query"></param>
        /// <returns></returns>
        internal WqlQueryResultsObject ExecuteQuery(string query)
        {
            return ExecuteWithRetry(() => _connectionManager.QueryProcessor.ExecuteQuery(query) as WqlQueryResultsObject, "while executing a WMI query. Will attempt again after reconnecting to the SMS Provider [Query: " + query + "]");
        }
        #endregion WMI Methods
    }
}
