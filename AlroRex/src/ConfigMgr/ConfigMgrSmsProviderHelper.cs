/*
 * Wraps a WMI connection to a Configuration Manager SMS Provider. It uses the connection to read
 * site details and to manage security scopes, scope memberships, detection scripts and
 * retained-application data. EnsureConnection opens the connection lazily under a lock, fills the
 * site properties, and writes a changed SupportId back to core settings. SecurityScopes is a cache
 * that RefreshSecurityScopes must fill before UpdateSecurityScopes or GetSecurityScopeMemberships
 * run, because both throw on an empty cache and map membership rows onto its cached objects.
 * Caller strings are placed in WQL queries and object paths through EscapeWqlLiteral.
 */
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using AlroRex.Services.Interfaces;
using PelbeFen;
using VellaRix;
using TordeNia.ConfigMgr;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace AlroRex.ConfigMgr
{
    public partial class ConfigMgrSmsProviderHelper
    {
        private const string ADMIN_COMMENT = "Created by RallaTix Version";

        private readonly ICoreSettingsService _coreSettingsService;

        /// <summary>
        /// Stays null until EnsureConnection connects. It is replaced whenever CanGetSite reports
        /// failure, so callers should go through EnsureConnection rather than assume it is live.
        /// </summary>
        private WqlConnectionManager _connectionManager;

        private readonly string publishedByVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();

        /// <summary>
        /// Both thresholds must be met for SupportsInstallBehavior. For example, site
        /// 5.00.8498.1000 with console 5.00.8498.1500 qualifies, but the same site with console
        /// 5.00.8498.1400 does not.
        /// </summary>
        private readonly Version _min_console_version_for_install_behavior = new Version("5.00.8498.1500");
        private readonly Version _min_site_version_for_install_behavior = new Version("5.00.8498.1000");

        /// <summary>
        /// Serialises the rebuild of the connection inside EnsureConnection, so two threads that
        /// both see a dead connection do not both reconnect and overwrite the site properties.
        /// </summary>
        private readonly object _queryLock = new object();

        /// <summary>
        /// Cache of site scopes without 'SMS00ALL', filled by RefreshSecurityScopes. Membership
        /// lookups return these same instances, which lets the LINQ set operations in
        /// UpdateSecurityScopes match them.
        /// </summary>
        public List<SmsSecuredCategory> SecurityScopes { get; set; } = new List<SmsSecuredCategory>();

        public ConfigMgrSmsProviderHelper(ICoreSettingsService coreSettingsService)
        {
            // A connection is attempted only when settings are complete. A failure is logged and
            // swallowed so the helper can still be built, and the next EnsureConnection call tries
            // again.
            _coreSettingsService = coreSettingsService;

            if (IsConfigured())
            {
                try
                {
                    EnsureConnection();
                }
                catch (Exception ex)
                {
                    Logger.WriteException("while creating ConfigMgrSmsProviderHelper", ex);
                }
            }  
        }

        public Version ConsoleVersion { get; internal set; }

        /// <summary>
        /// The site code of the configured ConfigMgr instance
        /// </summary>
        public string SiteCode { get; internal set; }

        /// <summary>
        /// SupportId of the Site Server that is being managed.
        /// Generally this looks like: (SMS00001)
        /// </summary>
        public string SupportId { get; internal set; }

        /// <summary>
        /// SCCM ScopeId that is in use by the Site Server.
        /// Generally this looks like: {GUID}
        /// </summary>
        public string ScopeId { get; internal set; }

        public Version SiteVersion { get; internal set; }

        public bool SupportsInstallBehavior { get; internal set; }

        /// <summary>
        /// These three properties reread core settings on every access. Saved changes reach the
        /// next connection attempt, but a connection that is still healthy is kept.
        /// </summary>
        public string Password => _coreSettingsService.GetCoreSettings().SmsPassword;

        public string SmsProviderName => _coreSettingsService.GetCoreSettings().SmsProviderName;

        public string Username => _coreSettingsService.GetCoreSettings().SmsLogin;

        public bool IsConfigured()
        {
            return IsConfigured(SmsProviderName, Username, Password);
        }

        private bool IsConfigured(string smsProvider, string username, string password)
        {
            // The provider name is required and the username is optional. A username also needs a
            // password. Example: provider "srv" with blank username gives true (current account),
            // while provider "srv" with username set and password blank gives false.
            return !string.IsNullOrWhiteSpace(smsProvider)
                && (string.IsNullOrWhiteSpace(username) || (!string.IsNullOrWhiteSpace(username) && !string.IsNullOrWhiteSpace(password)));
        }

        /// <summary>
        /// Connecting is a side effect here. Any exception from EnsureConnection becomes false
        /// instead of reaching the caller.
        /// </summary>
        public bool IsConnected()
        {
            if (!IsConfigured())
            {
                return false;
            }
            try
            {
                EnsureConnection();
                return true;
            }
            catch
            {
                return false;
            }
        }

        public void EnsureConnection()
        {
            EnsureConnection(SmsProviderName, Username, Password);
        }

        /// <summary>
        /// If a connection already exists and CanGetSite succeeds, the given provider and
        /// credentials are ignored and nothing is reconnected. They are only checked for
        /// completeness, which throws InvalidOperationException when they fail.
        /// </summary>
        public void EnsureConnection(string smsProvider, string username, string password)
        {
            if (!IsConfigured(smsProvider, username, password))
            {
                throw new InvalidOperationException("Configuration Manager connection is not configured.");
            }

            if (_connectionManager == null || !CanGetSite())
            {
                lock (_queryLock)
                {
                    // Checked again inside the lock because another thread may have rebuilt the
                    // connection while this one waited. Without this second check the rebuild
                    // would run twice.
                    if (_connectionManager == null || !CanGetSite())
                    {
                        Logger.Write("Getting the list of SMS_ProviderLocation from [" + smsProvider + "]", Logger.Severity.Debug);
                        _connectionManager = new WqlConnectionManager();
                        // A non-empty username selects the credentialed overload. Otherwise the
                        // provider is reached with the process account, which the log calls
                        // SYSTEM.
                        if (!string.IsNullOrEmpty(username))
                        {
                            var pwd = string.IsNullOrEmpty(password) ? " and no password" : " and provided password";
                            Logger.Write("Username=" + username + pwd, Logger.Severity.Debug);
                            _connectionManager.Connect(smsProvider, username, password);
                        }
                        else
                        {
                            Logger.Write("Using SYSTEM account", Logger.Severity.Debug);
                            _connectionManager.Connect(smsProvider);
                        }

                        Logger.Write(String.Format("ConfigMgr WqlConnection requested from {0} and created to {1}", smsProvider, _connectionManager.NamedValueDictionary["ProviderMachineName"]), Logger.Severity.Information);

                        // SupportId and ScopeId are queried through the new connection, so they
                        // must follow Connect.
                        SupportId = GetConfigMgrSupportId();
                        ScopeId = GetConfigMgrScopeId();

                        // Persist detected SupportId to the core settings
                        var coreSettings = _coreSettingsService.GetCoreSettings();
                        // The comparison ignores case and writes only when the stored value is
                        // blank or different. This avoids saving settings on every reconnect to
                        // the same site.
                        if (string.IsNullOrWhiteSpace(coreSettings.SmsSiteId) ||
                            !coreSettings.SmsSiteId.Equals(SupportId, StringComparison.InvariantCultureIgnoreCase)
                        )
                        {
                            coreSettings.SmsSiteId = SupportId;
                            _coreSettingsService.SaveCoreSettings(coreSettings);
                        }

                        SiteCode = GetConfigMgrSiteCode();
                        SiteVersion = GetConfigMgrServerVersion();
                        ConsoleVersion = AssemblyResolver.GetAdminConsoleVersion();

                        // Requires both the site and the local admin console to meet their minimum
                        // versions, since either one alone may lack install-behavior support.
                        SupportsInstallBehavior = SiteVersion >= _min_site_version_for_install_behavior && ConsoleVersion >= _min_console_version_for_install_behavior;
                    }
                }
            }
        }

        /// <summary>
        /// Derives the scope identifier from the text before the first '/' in each application's
        /// CI_UniqueID. For example, "ScopeId_X/Application_Y/3" yields "ScopeId_X". An empty
        /// string is returned when no applications exist, when none parse, or when more than one
        /// distinct prefix is found.
        /// </summary>
        private string GetConfigMgrScopeId()
        {
            List<WqlResultObject> tempObjs = GetAllInstances("SMS_Application", "CI_UniqueID");
            if (tempObjs != null && tempObjs.Count > 0)
            {
                var distinctScopeIds = new HashSet<string>();
                foreach (var wqlObj in tempObjs)
                {
                    try
                    {
                        // An entry that cannot be read or split is logged and skipped, so one bad
                        // application does not stop the scan. The HashSet compares prefixes
                        // case-sensitively.
                        var scopeId = wqlObj["CI_UniqueID"].StringValue.Split('/')[0];
                        if (distinctScopeIds.Add(scopeId))
                        {
                            Logger.Write("ScopeId found: " + scopeId, Logger.Severity.Information);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteException("while trying to get ScopeId from SMS_Application.CI_UniqueID", ex);
                    }
                }
                if (distinctScopeIds.Count > 1)
                {
                    Logger.Write("Multiple ScopeIds found in SMS_Application.CI_UniqueID, this is not supported.", Logger.Severity.Errors);
                    return string.Empty;
                }
                else if (distinctScopeIds.Count == 1)
                {
                    Logger.Write("Single ScopeId found: " + distinctScopeIds.First(), Logger.Severity.Information);
                    return distinctScopeIds.First();
                }
                else
                {
                    Logger.Write("No ScopeId found in SMS_Application.CI_UniqueID", Logger.Severity.Errors);
                    return string.Empty;
                }
            }
            else
            {
                Logger.Write("Unable to retrieve ScopeId from SMS_Application.CI_UniqueID", Logger.Severity.Errors);
                return string.Empty;
            }
        }

        /// <summary>
        /// Refills the same list instance in place, so code holding a reference to SecurityScopes
        /// sees the new contents. Because GetSecurityScopes swallows errors, a failed query can
        /// leave the cache empty.
        /// </summary>
        public void RefreshSecurityScopes()
        {
            SecurityScopes.Clear();
            SecurityScopes.AddRange(GetSecurityScopes());
        }

        /// <summary>
        /// Removes a security scope from an object
        /// </summary>
        /// <param name="scopeId">The CategoryID to remove. Example: ScopeId = 'SMSxxxxx'</param>
        /// <param name="objectKey">The CI_ID of the object to remove the scope from.</param>
        /// <param name="objectType">The object type of the ObjectKey</param>
        public void RemoveObjectScope(string scopeId, string objectKey, Enums.ConfigMgrObjectType objectType)
        {
            // Builds a WMI object path from the three key properties of the membership class. The
            // enum is written as its integer value, and the string keys are escaped for quotes and
            // backslashes.
            var categoryMembership = GetInstanceByIdentifier(String.Format("SMS_SecuredCategoryMembership.CategoryID='{0}',ObjectKey='{1}',ObjectTypeId={2}", EscapeWqlLiteral(scopeId), EscapeWqlLiteral(objectKey), Convert.ToInt32(objectType)));
            if (categoryMembership == null)
            {
                // A missing membership is reported as an exception rather than ignored.
                // UpdateSecurityScopes catches it per scope.
                throw new ArgumentOutOfRangeException("Unable to find matching scope, object, and object type.");
            }
            categoryMembership.Delete();
        }

        /// <summary>
        /// Update specified security scopes for the application specified by packageID.
        /// </summary>
        /// <param name="packageID">The PackageID of the application to update</param>
        /// <param name="sccmAppRoleScopeTagIds">A list of SCCM Apps Role ScopeIds that the calling Role is assigned to use</param>
        public void UpdateSecurityScopes(string packageID, List<string> sccmAppRoleScopeTagIds, bool enforceScopes)
        {
            if (packageID is null)
            {
                Logger.Write("Cannot update security scopes for packageID=null", Logger.Severity.Errors);
                throw new ArgumentNullException(nameof(packageID));
            }
            // The cache must be filled first, because missing and extra scopes are worked out
            // against cached objects.
            if (!SecurityScopes.Any())
            {
                Logger.Write("Cannot update Security Scopes for packageID=" + packageID + " because the list of known SecurityScopes is empty."
                    + "RefreshSecurityScopes should be called prior to UpdateSecurityScopes", Logger.Severity.Errors);
                throw new Microsoft.ConfigurationManagement.ApplicationManagement.EmptyListException($"{nameof(SecurityScopes)}");
            }

            var modelName = GetApplicationModelNameFromPackageId(packageID);
            // The package is resolved to its model name, which serves as the ObjectKey for every
            // membership call below. The application object itself is used only for log text.
            Application app = (Application)GetApplicationFromModelName(modelName).InnerAppManObject;

            // Consider only user assigned roles scopes for analysis
            var rbacScopes = SecurityScopes.Where(s => sccmAppRoleScopeTagIds.Contains(s.CategoryId));

            // Do scopes need to be added
            var missingScopes = GetMissingScopes(modelName, Enums.ConfigMgrObjectType.SMS_Application, rbacScopes);

            // Additions are not wrapped in try/catch, so a failed add stops the method before any
            // removals. Example: assigned {A,B} and desired {B,C} adds C, and then removes A only
            // when enforceScopes is true.
            foreach (var missingScope in missingScopes)
            {
                Logger.Write("Adding a missing security scope to " + app.Title + ": " + missingScope.CategoryName, Logger.Severity.Information);
                AddObjectToSecurityScope(missingScope.CategoryId, modelName, Enums.ConfigMgrObjectType.SMS_Application);
            }

            // When enforceScopes is false, scopes outside the caller's role are left in place, so
            // assignments only ever grow.
            if (enforceScopes) 
            {
                Logger.Write("Product is configured to enforce selected scopes. Checked for unexpected scopes", Logger.Severity.Debug);

                // Check for unexpected scopes
                var extraScopes = GetExtraScopes(modelName, Enums.ConfigMgrObjectType.SMS_Application, rbacScopes);
                if (extraScopes.Any())
                {
                    Logger.Write($"Identified {extraScopes.Count()} unneeded scopes and Enforce Scopes is true.", Logger.Severity.Information);

                    foreach (var extraScope in extraScopes)
                    {
                        Logger.Write("Removing " + extraScope.CategoryName + " from " + app.Name, Logger.Severity.Information);
                        // Each removal is tried on its own, so one failure is logged and the
                        // remaining extra scopes are still processed.
                        try
                        {
                            RemoveObjectScope(extraScope.CategoryId, modelName, Enums.ConfigMgrObjectType.SMS_Application);
                        }
                        catch(Exception ex)
                        {
                            Logger.WriteException("while trying to remove scope " + extraScope.CategoryName + " from " + app.Name, ex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds an individual object to a Security scope
        /// </summary>
        /// <param name="scopeId">The CategoryID to add. Example: ScopeId = 'SMSxxxxx'</param>
        /// <param name="objectKey">The CI_ID of the application to add the ScopeId to.</param>
        public void AddObjectToSecurityScope(string scopeId, string objectKey, Enums.ConfigMgrObjectType objectType)
        {
            // Create empty instance
            var secscoMembership = CreateInstance("SMS_SecuredCategoryMembership");
            // ObjectTypeID is written as the enum's integer value in string form. Put then saves
            // the new membership through the provider.
            secscoMembership["CategoryID"].StringValue = scopeId;
            secscoMembership["ObjectKey"].StringValue = objectKey;
            secscoMembership["ObjectTypeID"].StringValue = Convert.ToInt32(objectType).ToString();
            secscoMembership.Put();            
        }
        
        /// <summary>
        /// Creates a new Security Scope instance. The created scope will be unique.
        /// </summary>
        /// <param name="scopeName">Sets CategoryName to the given string</param>
        /// <param name="scopeDescription">Sets CategoryDescription to the given string</param>
        /// <returns>The created Scope</returns>
        public SmsSecuredCategory CreateSecurityScope(string scopeName, string scopeDescription)
        {
            //create empty instance
            var secscoObj = CreateInstance("SMS_SecuredCategory");

            //Assign the values for the new scope.   
            secscoObj["CategoryName"].StringValue = scopeName;
            // CategoryID is not set here because the provider generates it when the instance is
            // saved.
            secscoObj["CategoryDescription"].StringValue = scopeDescription;
            //save it.
            secscoObj.Put();

            //update the instance.  After saving the object the scopeObj instance is not updated with the autogenerated CategoryID, etc.
            secscoObj.Get();

            // The counts of admins and objects are left at their defaults because a new scope has
            // none yet.
            SmsSecuredCategory resp = new SmsSecuredCategory()
            {
                CategoryId = secscoObj.Properties["CategoryID"].StringValue,
                CategoryName = scopeName,
                CategoryDescription = scopeDescription,
            };

            return resp;
        }

        /// <summary>
        /// Indicates that an individual scope should be deleted from SCCM.
        /// </summary>
        /// <param name="scopeId">The CategoryID to delete. Example: ScopeId = 'SMSxxxxx'</param>
        public void DeleteSecurityScope(string scopeId)
        {
            if (scopeId is null)
            {
                Logger.Write("Cannot delete security scope with scopeId=null.", Logger.Severity.Errors);
                throw new ArgumentNullException(nameof(scopeId));
            }
            var resultObj = GetInstanceByIdentifier("SMS_SecuredCategory.CategoryID='" + EscapeWqlLiteral(scopeId) + "'");
            if (resultObj is null)
            {
                throw new ArgumentOutOfRangeException(nameof(scopeId));
            }
            // Built-in scopes are refused before Delete is called. An unknown id throws earlier,
            // when the lookup returns null.
            if (resultObj.Properties["IsBuiltIn"].BooleanValue)
            {
                throw new ArgumentOutOfRangeException(nameof(scopeId), "Deleting a built-in security scope is not allowed.");
            }
            resultObj.Delete();
        }

        /// <summary>
        /// Obtains the requested security scope
        /// </summary>
        /// <param name="categoryId">Identifies which scope to retrieve.</param>
        /// <returns>An SmsSecuredCategory</returns>
        public SmsSecuredCategory GetSecurityScope(string categoryId)
        {
            if (categoryId is null)
            {
                Logger.Write("Cannot retrieve SmsSecuredCategory with categoryId=null", Logger.Severity.Errors);
                throw new ArgumentNullException(nameof(categoryId));
            }

            // CategoryID identifies one scope, so the loop returns the first row it meets.
            // Reaching the code after the loop means there was no match, and that throws; the
            // name-based lookup below returns null instead.
            var wqlScopes = GetFilteredInstances("SMS_SecuredCategory", "CategoryId = '" + EscapeWqlLiteral(categoryId) + "'", "CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects");
            foreach (WqlResultObject wqlScope in wqlScopes)
            {
                return new SmsSecuredCategory()
                {
                    CategoryId = wqlScope["CategoryID"].StringValue,
                    CategoryName = wqlScope["CategoryName"].StringValue,
                    CategoryDescription = wqlScope["CategoryDescription"].StringValue,
                    NumberOfAdmins = wqlScope["NumberOfAdmins"].IntegerValue,
                    NumberOfObjects = wqlScope["NumberOfObjects"].IntegerValue,
                };
            }

            Logger.Write("Cannot retrieve SmsSecuredCategory with categoryId=" + categoryId, Logger.Severity.Errors);
            throw new ArgumentOutOfRangeException(nameof(categoryId));
        }

        public SmsSecuredCategory GetSecurityScopeByName(string categoryName)
        {
            if (string.IsNullOrWhiteSpace(categoryName))
            {
                Logger.Write("Cannot retrieve SmsSecuredCategory with categoryName=null", Logger.Severity.Errors);
                throw new ArgumentNullException(nameof(categoryName));
            }

            // Names are matched through the WQL filter. The first matching row is returned, and no
            // match gives null rather than an exception.
            var wqlScopes = GetFilteredInstances("SMS_SecuredCategory", "CategoryName = '" + EscapeWqlLiteral(categoryName) + "'", "CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects");
            foreach (WqlResultObject wqlScope in wqlScopes)
            {
                return new SmsSecuredCategory()
                {
                    CategoryId = wqlScope["CategoryID"].StringValue,
                    CategoryName = wqlScope["CategoryName"].StringValue,
                    CategoryDescription = wqlScope["CategoryDescription"].StringValue,
                    NumberOfAdmins = wqlScope["NumberOfAdmins"].IntegerValue,
                    NumberOfObjects = wqlScope["NumberOfObjects"].IntegerValue,
                };
            }

            Logger.Write("Cannot retrieve SmsSecuredCategory with categoryName=" + categoryName, Logger.Severity.Errors);
            return null;
        }

        /// <summary>
        /// Gets the list of Security Scopes an object key is assigned to
        /// </summary>
        /// <param name="objectKey">The resource (an application) whose Security Scope List will be returned</param>
        /// <returns>List of SmsSecuredCategory objects</returns>
        public List<SmsSecuredCategory> GetSecurityScopeMemberships(string objectKey, Enums.ConfigMgrObjectType objectType)
        {
            if (objectKey is null)
            {
                Logger.Write("Cannot retrieve SMS_SecuredCategoryMembership with objectKey=null", Logger.Severity.Errors);
                throw new ArgumentNullException(nameof(objectKey));
            }
            if (!SecurityScopes.Any())
            {
                Logger.Write("Cannot retrieve SMS_SecuredCategoryMembership with objectKey=" + objectKey + " because the list of known SecurityScopes is empty."
                    + " RefreshSecurityScopes should be called prior to GetSecurityScopeMemberships", Logger.Severity.Errors);
                throw new Microsoft.ConfigurationManagement.ApplicationManagement.EmptyListException($"{nameof(SecurityScopes)}");
            }

            List<SmsSecuredCategory> scopeMemberships = new List<SmsSecuredCategory>();
            foreach (WqlResultObject scope in GetFilteredInstances("SMS_SecuredCategoryMembership", String.Format("ObjectKey = '{0}' AND ObjectTypeId={1}", EscapeWqlLiteral(objectKey), Convert.ToInt32(objectType)), "CategoryID, ObjectKey, ObjectTypeID"))
            {
                // Each row is mapped to the cached instance with the same CategoryID, using
                // ordinal comparison. First throws when a membership refers to a scope missing
                // from the cache, such as 'SMS00ALL' or a scope created after the last refresh.
                scopeMemberships.Add(SecurityScopes.First(s => s.CategoryId == scope["CategoryID"].StringValue));
            }
            return scopeMemberships;
        }

        public List<SmsSecuredCategory> GetSecurityScopeMemberships(AppManWrapper application)
        {
            // The application's ModelName is used as the ObjectKey, and the object type is fixed
            // to SMS_Application.
            var modelName = application.InnerResultObject.PropertyList["ModelName"];
            return GetSecurityScopeMemberships(modelName, Enums.ConfigMgrObjectType.SMS_Application);
        }

        public List<SmsSecuredCategory> GetSecurityScopes()
        {
            List<SmsSecuredCategory> scopeMemberships = new List<SmsSecuredCategory>();
            try
            {
                // 'SMS00ALL' is excluded from the list. Any query or property error is logged, and
                // the rows read so far are returned, possibly none.
                foreach (WqlResultObject scope in GetFilteredInstances("SMS_SecuredCategory", "CategoryID !='SMS00ALL'", "CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects"))
                {
                    SmsSecuredCategory ssc = new SmsSecuredCategory()
                    {
                        CategoryId = scope.Properties["CategoryID"].StringValue,
                        CategoryName = scope.Properties["CategoryName"].StringValue,
                        CategoryDescription = scope.Properties["CategoryDescription"].StringValue,
                        NumberOfAdmins = scope.Properties["NumberOfAdmins"].IntegerValue,
                        NumberOfObjects = scope.Properties["NumberOfObjects"].IntegerValue
                    };
                    scopeMemberships.Add(ssc);
                }
            }
            catch(Exception ex)
            {
                Logger.WriteException("while getting all security scopes", ex);
            }
            return scopeMemberships;
        }

        /// <summary>
        /// Gets a list of assigned scopes that are not on the list of required scopes, and therefore no longer needed
        /// </summary>
        private List<SmsSecuredCategory> GetExtraScopes(string modelName, Enums.ConfigMgrObjectType objectType, IEnumerable<SmsSecuredCategory> scopesToProcess)
        {
            // Keeps current memberships that are not in the desired set. Except also removes
            // duplicates, and matching relies on both sides coming from the SecurityScopes cache.
            return GetSecurityScopeMemberships(modelName, objectType).Except(scopesToProcess).ToList();
        }

        /// <summary>
        /// Gets a list of scopes planned to be assigned that have not yet been assigned
        /// </summary>
        /// <returns>List of Security Scopes that are missing</returns>
        private List<SmsSecuredCategory> GetMissingScopes(string objectKey, Enums.ConfigMgrObjectType objectType, IEnumerable<SmsSecuredCategory> scopesToProcess)
        {
            var memberships = GetSecurityScopeMemberships(objectKey, objectType);
            // The reverse difference: desired scopes with no current membership, which the caller
            // then adds one by one.
            return scopesToProcess.Except(memberships).ToList();
        }

        public void UpdateDetectionMethod(SmsApplication smsApplication)
        {
            // Sets the static default authoring scope from the current connection before the
            // application is loaded and edited. This assumes EnsureConnection has already set
            // _connectionManager.
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);
            AppManWrapper app = GetApplicationFromPackageId(smsApplication.PackageID);            

            // Every deployment type gets the same PowerShell detection script. Each installer must
            // be a ScriptInstaller; otherwise the as-cast gives null and the assignment throws.
            foreach (DeploymentType deploymentType in ((Application)app.InnerAppManObject).DeploymentTypes)
            {
                (deploymentType.Installer as ScriptInstaller).DetectionScript = new Script()
                {
                    Text = smsApplication.PowerShellDetectionScript,
                    Language = ScriptLanguage.PowerShell.ToString()
                };
            }
            // All deployment types are changed in memory first and then saved in a single write.
            app.PutWithRetry();
        }

        /// <summary>
        /// Getting information from the last registered application
        /// and return the information for a retained application
        /// </summary>
        /// <returns></returns>
        public RetainedAppInfo GetRetainedAppInfo(ConfigMgrAppContent appContent)
        {
            var modelName = GetApplicationModelNameFromPackageId(appContent.PackageId);
            var app = GetApplicationFromModelName(modelName);
            // ReleaseDate is parsed with the current culture, so an empty or differently formatted
            // date throws here.
            var creationTime = DateTime.Parse(((Application)app.InnerAppManObject).ReleaseDate);
            return new RetainedAppInfo
            {
                CreationDate = creationTime,
                ModelName = modelName,
                PackageID = appContent.PackageId,
                Path = appContent.PackageDirectory.FullName,
                NumberOfDependentTaskSequences = int.Parse(app.InnerResultObject.PropertyList["NumberOfDependentTS"]),
                NumberOfDeployments = int.Parse(app.InnerResultObject.PropertyList["NumberOfDeployments"])
            };
        }

        /// <summary>
        /// Escapes a value for a single-quoted WQL literal. Backslashes are doubled first, then
        /// each quote gets a backslash, so "it's" becomes "it\'s" and "a\b" becomes "a\\b".
        /// Reversing the order would double the backslashes just added before quotes. Null or empty
        /// input is returned unchanged.
        /// </summary>
        private static string EscapeWqlLiteral(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            return value.Replace("\\", "\\\\").Replace("'", "\\'");
        }
    }
}
