using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using VellaRix;
using TordeNia.ConfigMgr;
using PelbeFen;
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;

namespace VelbeMex.DataAccess
{
    /// <summary>
    /// Wraps a WQL connection to an SMS provider for security scope, distribution point group and
    /// deployment package queries. The constructor connects immediately, so an unreachable provider
    /// fails construction.
    /// </summary>
    public class ConfigMgrSmsProviderHelper
    {
        public readonly Version ConsoleVersion = new Version();
        public Version ConfigMgrVersion = new Version();
        public List<SmsSecuredCategory> SecurityScopes { get; set; } = new List<SmsSecuredCategory>();

        public ConfigMgrSmsProviderHelper(string smsProviderName, string username = "", string password = "")
        {
            SmsProviderName = smsProviderName;
            Username = username;
            Password = password;

            // Connect must run first, because the version and site id are both read from the
            // connection's NamedValueDictionary.
            Connect();
            ConfigMgrVersion = GetConfigMgrServerVersion();
            ConfigMgrSiteId = GetConfigMgrSiteId();
        }

        public string ConfigMgrSiteId { get; }

        public string Password { get; private set; }
        public string SmsProviderName { get; private set; }
        public string Username { get; private set; }

        private WqlConnectionManager ConnectionManager { get; set; }

        /// <summary>
        ///     Adds an Object (such as an Application) to Security Scope in ConfigMgr. Limited testing has been done on this
        ///     method, but it should work for most objet types.
        /// </summary>
        /// <param name="scopeId">The ScopeID (CI_ID) of the security scope</param>
        /// <param name="objectKey">The Object key based upon the ResultObject Key</param>
        /// <param name="objectType">
        ///     The Object Type for the ResultObject (e.g. 31 for Application or 6 for Deployment
        ///     Package/Software Update Package)
        /// </param>
        public void AddObjectToSecurityScope(string scopeId, string objectKey, Enums.ConfigMgrObjectType objectType)
        {
            var scopeMembership = ConnectionManager.CreateInstance("SMS_SecuredCategoryMembership");
            scopeMembership["CategoryID"].StringValue = scopeId;
            scopeMembership["ObjectKey"].StringValue = objectKey;
            scopeMembership["ObjectTypeID"].StringValue = Convert.ToInt32(objectType).ToString();
            scopeMembership.Put();
        }

        /// <summary>
        ///     Performs (Re)Connect by trying to create new WqlConnectionManager to the requested WMI Namespace
        /// </summary>
        public void Connect()
        {
            // Get the initial list of SMS_ProviderLocation
            Logger.Write("Getting the list of SMS_ProviderLocation from [" + SmsProviderName + "]", Logger.Severity.verbose);

            ConnectionManager = new WqlConnectionManager();
            // An empty username selects the current process identity; the password is only used
            // together with a username.
            if (!string.IsNullOrEmpty(Username))
            {
                var passwordPortion = string.IsNullOrEmpty(Password) ? " and no password" : " and provided password";
                // Only whether a password was supplied is logged, never its value.
                Logger.Write("Username=" + Username + passwordPortion, Logger.Severity.verbose);
                ConnectionManager.Connect(SmsProviderName, Username, Password);
            }
            else
            {
                Logger.Write("Using SYSTEM account", Logger.Severity.verbose);
                ConnectionManager.Connect(SmsProviderName);
            }

            Logger.Write($"ConfigMgr WqlConnection requested from {SmsProviderName} and created to {ConnectionManager.NamedValueDictionary["ProviderMachineName"]}");
        }

        /// <summary>
        ///     Creates a security scope in ConfigMgr.
        /// </summary>
        /// <returns>SmsSecuredCategory object representing the security scope that was just created</returns>
        public SmsSecuredCategory CreateSecurityScope(string scopeName, string scopeDescription)
        {
            var s = ConnectionManager.CreateInstance("SMS_SecuredCategory");
            s["CategoryName"].StringValue = scopeName;
            s["CategoryDescription"].StringValue = scopeDescription;
            s.Put();

            // Get reloads the instance after Put, so CategoryID holds the id assigned by the
            // server and not the empty value the new instance had.
            s.Get();
            return new SmsSecuredCategory
            {
                CategoryId = s.Properties["CategoryID"].StringValue,
                CategoryName = scopeName,
                CategoryDescription = scopeDescription
            };
        }

        public void DeleteSecurityScope(string scopeId)
        {
            if (scopeId == null)
            {
                Logger.Write("Cannot delete security scope with scopeId=null.", Logger.Severity.error);
                throw new ArgumentNullException("scopeId");
            }

            // The id is escaped before it goes into the object path, because quotes or backslashes
            // in it would otherwise break the key.
            var o = ConnectionManager.GetInstance("SMS_SecuredCategory.CategoryID='" + EscapeWql(scopeId) + "'");
            if (o == null)
                throw new ArgumentOutOfRangeException("scopeId");

            // Built-in scopes are refused before Delete is ever attempted.
            if (o.Properties["IsBuiltIn"].BooleanValue)
                throw new ArgumentOutOfRangeException("scopeId", "Deleting a built-in security scope is not allowed.");
            o.Delete();
        }

        /// <summary>
        ///     Gets the ConfigMgr version from the ConfigMgr Server/CIM Provider Connection
        /// </summary>
        public Version GetConfigMgrServerVersion()
        {
            return new Version(ConnectionManager.NamedValueDictionary["ConnectedSiteVersion"].ToString());
        }

        /// <summary>
        ///     Gets the list of packages that exist under a given ConfigMgr source path
        /// </summary>
        /// <param name="sourcePath">The source path to check, typically the path to the containing folder</param>
        /// <returns>A list of deployment packages whose source path contains the given path</returns>
        public List<SmsSoftwareUpdatesPackage> GetConflictingConfigMgrSourcePaths(string sourcePath)
        {
            var softwareUpdatePackages = GetDeploymentPackages();
            // Both paths get one trailing backslash so that a prefix test matches whole folders
            // only. For example, package source "D:\Src\App" becomes "D:\Src\App\", which matches
            // "D:\Src\App\x\" but not "D:\Src\App2\".
            var pathToCheck = sourcePath.TrimEnd('\\') + "\\";
            // A package matches when its source path is the given path or one of its parents.
            // Packages with an empty source path were already dropped by GetDeploymentPackages.
            return softwareUpdatePackages.Where(p => pathToCheck.StartsWith(p.PkgSourcePath.TrimEnd('\\') + "\\", StringComparison.OrdinalIgnoreCase)).ToList();
        }

        public SmsSecuredCategory GetSecurityScope(string categoryId)
        {
            if (categoryId == null)
            {
                Logger.Write("Cannot retrieve SmsSecuredCategory with categoryId=null", Logger.Severity.error);
                throw new ArgumentNullException("categoryId");
            }

            var query = "SELECT CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects FROM SMS_SecuredCategory WHERE CategoryId = '" + EscapeWql(categoryId) + "'";
            // Returns the first row only. When there are no rows, execution falls through to the
            // out-of-range exception below.
            foreach (IResultObject scope in ConnectionManager.QueryProcessor.ExecuteQuery(query))
                return new SmsSecuredCategory
                {
                    CategoryId = scope.PropertyList["CategoryID"],
                    CategoryName = scope.PropertyList["CategoryName"],
                    CategoryDescription = scope.PropertyList["CategoryDescription"],
                    NumberOfAdmins = Convert.ToInt32(scope.PropertyList["NumberOfAdmins"]),
                    NumberOfObjects = Convert.ToInt32(scope.PropertyList["NumberOfObjects"])
                };

            Logger.Write("Cannot retrieve SmsSecuredCategory with categoryId=" + categoryId, Logger.Severity.error);
            throw new ArgumentOutOfRangeException("categoryId");
        }

        /// <summary>
        ///     Gets the Security Scope memberships for a given ConfigMgr object
        /// </summary>
        /// <param name="objectKey">Usually the ConfigMgr Model Name</param>
        /// <param name="objectType">The Source Object Type, such as 31 = Application or 6 = SoftwareUpdatesPackage</param>
        public List<SmsSecuredCategory> GetSecurityScopeMemberships(string objectKey, Enums.ConfigMgrObjectType objectType)
        {
            if (objectKey == null)
            {
                Logger.Write("Cannot retrieve SMS_SecuredCategoryMembership with objectKey=null", Logger.Severity.error);
                throw new ArgumentNullException("objectKey");
            }

            // Membership rows only carry ids, which are mapped to full objects through the cached
            // SecurityScopes, so RefreshSecurityScopes must be called first.
            if (!SecurityScopes.Any())
            {
                Logger.Write("Cannot retrieve SMS_SecuredCategoryMembership with objectKey=" + objectKey +
                           " because the list of known SecurityScopes is empty. RefreshSecurityScopes should be called prior to GetSecurityScopeMemberships",
                    Logger.Severity.error);
                throw new EmptyListException("SecurityScopes");
            }

            var scopes = new List<SmsSecuredCategory>();
            var membershipQuery = string.Format("SELECT CategoryID, ObjectKey, ObjectTypeID FROM SMS_SecuredCategoryMembership WHERE ObjectKey = '{0}' AND ObjectTypeId={1}",
                EscapeWql(objectKey), Convert.ToInt32(objectType));
            foreach (IResultObject scope in ConnectionManager.QueryProcessor.ExecuteQuery(membershipQuery))
                scopes.Add(SecurityScopes.First(s => s.CategoryId == scope.PropertyList["CategoryID"]));

            return scopes;
        }

        /// <summary>
        ///     Gets the Security Scope memberships for a given ConfigMgr application
        /// </summary>
        /// <param name="application">The IResultObject of the application to check</param>
        public List<SmsSecuredCategory> GetSecurityScopeMemberships(AppManWrapper application)
        {
            var objectKey = application.InnerResultObject.PropertyList["ModelName"];
            return GetSecurityScopeMemberships(objectKey, Enums.ConfigMgrObjectType.Application);
        }

        /// <summary>
        ///     Gets a list of security scopes in ConfigMgr (SCCM_SecuredCategory WMI class objects)
        /// </summary>
        public List<SmsSecuredCategory> GetSecurityScopes()
        {
            var securityScopes = new List<SmsSecuredCategory>();

            try
            {
                var query =
                    "SELECT CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects FROM SMS_SecuredCategory WHERE CategoryID !='SMS00ALL'";
                var resultObjects = ConnectionManager.QueryProcessor.ExecuteQuery(query);
                if (resultObjects != null)
                    foreach (IResultObject resultObject in resultObjects)
                    {
                        var scope = new SmsSecuredCategory
                        {
                            CategoryId = resultObject.PropertyList["CategoryID"],
                            CategoryName = resultObject.PropertyList["CategoryName"],
                            CategoryDescription = resultObject.PropertyList["CategoryDescription"],
                            NumberOfAdmins = Convert.ToInt32(resultObject.PropertyList["NumberOfAdmins"]),
                            NumberOfObjects = Convert.ToInt32(resultObject.PropertyList["NumberOfObjects"])
                        };

                        securityScopes.Add(scope);
                    }
            }
            catch (Exception e)
            {
                // A query failure is logged and an empty or partial list is returned, so callers
                // cannot tell an error apart from having no scopes.
                Logger.WriteException("while getting all security scopes", e);
            }

            return securityScopes;
        }

        /// <summary>
        ///     Queries WMI via WQL to get the list of distribution point groups available in ConfigMgr
        /// </summary>
        public IEnumerable<SmsDistributionPointGroup> GetSmsDistributionPointGroup()
        {
            var groups = new List<SmsDistributionPointGroup>();

            try
            {
                var query = "Select GroupID, Name, Description, MemberCount From SMS_DistributionPointGroup Order By Name";
                var resultObjects = ConnectionManager.QueryProcessor.ExecuteQuery(query);
                if (resultObjects != null)
                    foreach (IResultObject resultObject in resultObjects)
                    {
                        var group = new SmsDistributionPointGroup(
                            resultObject.PropertyList["Name"],
                            resultObject.PropertyList["Description"],
                            Convert.ToInt32(resultObject.PropertyList["MemberCount"]),
                            resultObject.PropertyList["GroupID"]);

                        groups.Add(group);
                    }
            }
            catch (Exception e)
            {
                Logger.WriteException("while getting all distribution point groups", e);
            }

            return groups;
        }

        /// <summary>
        ///     Updates SecurityScopes with the latest information from ConfigMgr
        /// </summary>
        public void RefreshSecurityScopes()
        {
            SecurityScopes.Clear();
            // The cache is cleared before refilling. If the query fails, the cache ends up empty,
            // and later membership calls throw EmptyListException.
            SecurityScopes.AddRange(GetSecurityScopes());
        }

        /// <summary>
        ///     Removes an object (such as an Application) to Security Scope in ConfigMgr. Limited testing has been done on this
        ///     method, but it should work for most objet types.
        /// </summary>
        /// <param name="scopeId">The ScopeID (CI_ID) of the security scope</param>
        /// <param name="objectKey">The Object key based upon the ResultObject Key</param>
        /// <param name="objectType">
        ///     The Object Type for the ResultObject (e.g. 31 for Application or 6 for Deployment
        ///     Package/Software Update Package)
        /// </param>
        public void RemoveObjectScope(string scopeId, string objectKey, Enums.ConfigMgrObjectType objectType)
        {
            // The membership is addressed by its three-part key. A missing match returns null and
            // is reported as out of range.
            var scopeMembership = ConnectionManager.GetInstance(string.Format("SMS_SecuredCategoryMembership.CategoryID='{0}',ObjectKey='{1}',ObjectTypeId={2}", EscapeWql(scopeId),
                EscapeWql(objectKey), Convert.ToInt32(objectType)));
            if (scopeMembership == null)
                throw new ArgumentOutOfRangeException("Unable to find matching scope, object, and object type.");
            scopeMembership.Delete();
        }

        /// <summary>
        ///     Goes to each security scope provided and determines if it's missing relative to what's currently configured in
        ///     ConfigMgr
        ///     and then adds the missing scopes rather than overwriting what currently exists in ConfigMgr
        /// </summary>
        /// <param name="modelName">The ModelName of the application to update the scopes for</param>
        /// <param name="sccmAppRoleScopeTagIds">The list of one or more security scope IDs to apply</param>
        public void UpdateSecurityScopes(string modelName, List<string> sccmAppRoleScopeTagIds)
        {
            if (modelName == null)
            {
                Logger.Write($"Cannot update security scopes for modelName=null", Logger.Severity.error);
                throw new ArgumentNullException("modelName");
            }

            if (modelName.Length == 0)
            {
                Logger.Write("Cannot update security scopes when modelName is empty.", Logger.Severity.error);
                throw new ArgumentOutOfRangeException(nameof(modelName));
            }

            if (sccmAppRoleScopeTagIds == null)
            {
                Logger.Write($"Cannot update security scopes for sccmAppRoleScopeTagIds=null", Logger.Severity.error);
                throw new ArgumentNullException(nameof(sccmAppRoleScopeTagIds));
            }
            
            // Scope ids that are not in the cached SecurityScopes are dropped without warning, so
            // they are never added.
            if (SecurityScopes.Any())
            {
                var scopesToProcess =
                    SecurityScopes
                        .Where(s => sccmAppRoleScopeTagIds.Contains(s.CategoryId));
                // Only additions are made here; existing memberships that are not in the requested
                // list are kept.
                var missingScopes = GetMissingScopes(modelName, Enums.ConfigMgrObjectType.Application, scopesToProcess);
                foreach (var s in missingScopes)
                {
                    Logger.Write("Adding a missing security scope: " + s.CategoryName);
                    AddObjectToSecurityScope(s.CategoryId, modelName, Enums.ConfigMgrObjectType.Application);
                }
            }
            else
            {
                Logger.Write("Cannot update Security Scopes for ModelName=" + modelName + " because the list of known SecurityScopes is empty. RefreshSecurityScopes should be called prior to UpdateSecurityScopes", Logger.Severity.error);
                throw new EmptyListException("SecurityScopes");
            }
        }

        private string GetConfigMgrSiteId()
        {
            return ConnectionManager.NamedValueDictionary["SupportID"].ToString();
        }

        private List<SmsSoftwareUpdatesPackage> GetDeploymentPackages()
        {
            var packages = new List<SmsSoftwareUpdatesPackage>();

            try
            {
                var query = "SELECT Name, PackageID, PkgSourcePath FROM SMS_SoftwareUpdatesPackage";
                var resultObjects = ConnectionManager.QueryProcessor.ExecuteQuery(query);
                if (resultObjects != null)
                    foreach (IResultObject resultObject in resultObjects)
                        if (!(string.IsNullOrWhiteSpace(resultObject.PropertyList["PkgSourcePath"])))
                        {
                            var package = new SmsSoftwareUpdatesPackage(
                                resultObject.PropertyList["PackageID"],
                                resultObject.PropertyList["Name"],
                                resultObject.PropertyList["PkgSourcePath"]);

                            packages.Add(package);
                        }
                        else
                        {
                            Logger.Write("Identified ConfigMgr Deployment Package with an empty PkgSourcePath. This is an invalid package and will be ignored: [Name: " + resultObject.PropertyList["Name"] + "] [PackageID: " +
                                       resultObject.PropertyList["PackageID"] + "]", Logger.Severity.warning);
                        }
            }
            catch (Exception e)
            {
                Logger.WriteException("while getting ConfigMgr\u202Fdeployment packages", e);
            }

            return packages;
        }

        /// <summary>
        ///     Given a list of SmsSecuredCategory objects and an object (e.g. ConfigMgr App ModelName), returns the list of
        ///     those scopes the object is not yet a member of
        /// </summary>
        private List<SmsSecuredCategory> GetMissingScopes(string objectKey, Enums.ConfigMgrObjectType objectType, IEnumerable<SmsSecuredCategory> scopesToProcess)
        {
            var existingScopes = GetSecurityScopeMemberships(objectKey, objectType);
            // Except uses the equality of SmsSecuredCategory. Both sequences come from the same
            // cached instances, so reference equality is enough for them to match.
            return scopesToProcess.Except(existingScopes).ToList();
        }

        private static string EscapeWql(string value)
        {
            // Backslashes are escaped before quotes; reversing the order would double the
            // backslash added for each quote. For example, O'Neil becomes O\'Neil. Null is
            // returned as null.
            return value?.Replace("\\", "\\\\").Replace("'", "\\'");
        }
    }
}
