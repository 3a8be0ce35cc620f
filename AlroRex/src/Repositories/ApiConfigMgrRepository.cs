/*
 * Adapts an API client to the SMS provider repository contract, so callers written against the
 * repository reach the configuration service through the injected IConfigMgrClient. Each member
 * that reaches the client forwards to exactly one client call. Task-returning members await it
 * with ConfigureAwait(false), and synchronous members block on it with GetAwaiter().GetResult().
 * The only state is the client, set once in the constructor, and the SecurityScopes list, which
 * RefreshSecurityScopes refills in place. The three-argument EnsureConnection is the one member
 * with logic of its own: it turns a connection test result into either a normal return or a typed
 * exception.
 */
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.UpdateServices.Administration;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigMgr;
using AlroRex.Repositories.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ConfigMgr;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using AppSettings = evlaDex.Shared.Models.AppSettings;

namespace AlroRex.Repositories
{
    public class ApiConfigMgrRepository : ISmsProviderRepository
    {
        /// <summary>
        /// The only dependency. Every forwarding call goes through it, and being readonly it is
        /// never replaced after construction.
        /// </summary>
        private readonly IConfigMgrClient _apiClient;

        /// <summary>
        /// Get-only with an initializer, so one list instance lives as long as the object. Callers
        /// holding a reference see its contents change when RefreshSecurityScopes runs, and nothing
        /// else in this class writes to it.
        /// </summary>
        public List<SmsSecuredCategory> SecurityScopes { get; } = new List<SmsSecuredCategory>();

        /// <summary>
        /// The client is stored as given and no connection is opened here, so the first call that
        /// forwards to the client decides when the service is first reached.
        /// </summary>
        public ApiConfigMgrRepository(IConfigMgrClient configMgrClient)
        {
            _apiClient = configMgrClient;
        }

        /// <summary>
        /// Blocking wrapper over the client's asynchronous connection check.
        /// GetAwaiter().GetResult() rethrows the task's own exception rather than wrapping it in an
        /// AggregateException, so callers catch the same exception types the async call raises.
        /// </summary>
        public void EnsureConnection()
        {
            _apiClient.EnsureConnection().GetAwaiter().GetResult();
        }

        /// <summary>
        /// Blocks the calling thread until the client returns the site description; every
        /// synchronous member below follows this same pattern.
        /// </summary>
        public ConfigMgrSite GetConfigMgrSiteInfo()
        {
            return _apiClient.GetConfigMgrSiteInfo().GetAwaiter().GetResult();
        }

        /// <summary>
        /// Blocks until the client returns the scope ID string and passes it on unchanged.
        /// </summary>
        public string GetSiteScopeId()
        {
            return _apiClient.GetSiteScopeId().GetAwaiter().GetResult();
        }

        // ---- Distribution point groups ----

        public async Task<List<SmsDistributionPointGroup>> GetSmsDistributionPointGroupsAsync()
        {
            // ConfigureAwait(false) stops the await from capturing the caller's synchronization
            // context, so a caller that blocks on this task from such a context does not wait on a
            // continuation queued back to itself.
            return await _apiClient.GetDistributionPointGroupsAsync().ConfigureAwait(false);
        }

        // ---- Security scopes ----

        public async Task<List<SmsSecuredCategory>> GetSecurityScopesAsync()
        {
            return await _apiClient.GetSecurityScopesAsync().ConfigureAwait(false);
        }

        // ---- Categories ----

        public async Task<List<SmsCategory>> GetAdminCategoriesAsync()
        {
            return await _apiClient.GetAdminCategoriesAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Creates the category synchronously and returns the Value member of the client's result,
        /// so the caller receives the category object itself rather than the client's result
        /// object.
        /// </summary>
        public SmsCategory CreateAdminCategory(string categoryName)
        {
            return _apiClient.CreateAdminCategoryAsync(categoryName).GetAwaiter().GetResult().Value;
        }

        public async Task<List<SmsCategory>> GetUserCategoriesAsync()
        {
            return await _apiClient.GetUserCategoriesAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Same shape as CreateAdminCategory, but routed to the client's user category call.
        /// </summary>
        public SmsCategory CreateUserCategory(string categoryName)
        {
            return _apiClient.CreateUserCategoryAsync(categoryName).GetAwaiter().GetResult().Value;
        }

        // ---- Collections ----

        public async Task<List<ConfigMgrCollection>> GetConfigMgrCollectionsAsync()
        {
            // Collections come from the client's device-collection call, so the list holds device
            // collections only.
            return await _apiClient.GetDeviceCollectionsAsync("").ConfigureAwait(false);
        }

        // ---- Applications ----

        public List<SmsApplicationDTO> GetApplicationDTOs()
        {
            // Blocks until the client has produced the full application list and returns it
            // unchanged.
            return _apiClient.GetApplicationsAsync().GetAwaiter().GetResult();
        }

        public bool GetApplicationExistsByModelName(string modelName)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The model name is forwarded as is; this method does no lookup or filtering of its own.
        /// </summary>
        public async Task<List<SmsContent>> GetApplicationContentsFromModelNameAsync(string modelName)
        {
            return await _apiClient.GetApplicationContentAsync(modelName).ConfigureAwait(false);
        }

        /// <summary>
        /// Blocks until the client's deletion of modelName finishes. Because deleteContent defaults
        /// to true, a caller that passes only the name also asks for content removal.
        /// </summary>
        public void DeleteApplication(string modelName, bool deleteContent = true)
        {
            _apiClient.DeleteApplicationAsync(modelName, deleteContent).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Returns the integer the client reports for the deployment deletion, unchanged.
        /// </summary>
        public int DeleteDeployments(string modelName)
        {
            return _apiClient.DeleteApplicationDeploymentsAsync(modelName).GetAwaiter().GetResult();
        }

        // ---- Console folders ----

        public async Task<List<SmsConsoleFolder>> GetConsoleFolderStructureAsync(int rootFolderId = 0)
        {
            return await _apiClient.GetApplicationFoldersAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Returns a Task, so callers must await it. The int comes straight from the client's
        /// folder-creation call.
        /// </summary>
        public async Task<int> CreateNewFolder(string folderPath)
        {
            return await _apiClient.CreateApplicationFolderAsync(folderPath).ConfigureAwait(false);
        }

        // ---- Software update categories ----

        public async Task<List<SmsUpdateCategoryInstance>> GetUpdateCategoriesAsync(string productName)
        {
            // productName is forwarded unchanged; any matching of categories to it is left to the
            // client.
            return await _apiClient.GetUpdateCategoriesAsync(productName).ConfigureAwait(false);
        }

        /// <summary>
        /// Turns the update category identified by uniqueId on or off by blocking on the client,
        /// with enabled forwarded as is.
        /// </summary>
        public void SetProductState(string uniqueId, bool enabled)
        {
            _apiClient.SetUpdateCategoryStateAsync(uniqueId, enabled).GetAwaiter().GetResult();
        }

        /// <summary>
        /// The sourcePath is passed through unchanged, and this method does no path matching
        /// itself.
        /// </summary>
        public async Task<List<SmsSoftwareUpdatesPackage>> GetConflictingDeploymentPackagesAsync(string sourcePath)
        {
            return await _apiClient.GetConflictingDeploymentPackagesAsync(sourcePath).ConfigureAwait(false);
        }

        /// <summary>Deletes an application by scope/name ID.</summary>
        public void DeleteApplication(string scopeId, string nameId, bool deleteContent = true)
        {
            // Joins the two IDs with a slash into one name and reuses the client's single-name
            // deletion. For example, scopeId "A" and nameId "B" produce a deletion request for
            // "A/B".
            _apiClient.DeleteApplicationAsync(scopeId + "/" + nameId, deleteContent).GetAwaiter().GetResult();
        }
        /// <summary>
        /// This and IsConnected block on the client and return its answer directly. No result is
        /// cached, so each call reaches the client again.
        /// </summary>
        public bool IsConfigured()
        {
            return _apiClient.IsConfigured().GetAwaiter().GetResult();
        }
        public bool IsConnected()
        {
            return _apiClient.IsConnected().GetAwaiter().GetResult();
        }
        /// <summary>
        /// Refreshes in place rather than assigning a new list, which the get-only property would
        /// not allow anyway.
        /// </summary>
        public void RefreshSecurityScopes()
        {
            // Clearing first keeps entries from an earlier refresh from being duplicated by the
            // AddRange that follows.
            SecurityScopes.Clear();
            SecurityScopes.AddRange(GetSecurityScopes());
        }
        #region DoNotImplement

        public void RemoveObjectScope(string scopeId, string objectKey, ConfigMgrObjectType objectType)
        {
            throw new NotImplementedException();
        }

        public void UpdateSecurityScopes(string packageID, List<string> sccmAppRoleScopeTagIds, bool enforceScopes)
        {
            throw new NotImplementedException();
        }

        public void AddObjectToSecurityScope(string scopeId, string objectKey, ConfigMgrObjectType objectType)
        {
            throw new NotImplementedException();
        }

        public SmsSecuredCategory CreateSecurityScope(string scopeName, string scopeDescription)
        {
            throw new NotImplementedException();
        }

        public void DeleteSecurityScope(string scopeId)
        {
            throw new NotImplementedException();
        }

        public SmsSecuredCategory GetSecurityScope(string categoryId)
        {
            throw new NotImplementedException();
        }

        public SmsSecuredCategory GetSecurityScopeByName(string categoryName)
        {
            throw new NotImplementedException();
        }

        public List<SmsSecuredCategory> GetSecurityScopeMemberships(string objectKey, ConfigMgrObjectType objectType)
        {
            throw new NotImplementedException();
        }

        public List<SmsSecuredCategory> GetSecurityScopeMemberships(AppManWrapper application)
        {
            throw new NotImplementedException();
        }

        public List<SmsSecuredCategory> GetSecurityScopes()
        {
            throw new NotImplementedException();
        }

        public void UpdateDetectionMethod(SmsApplication smsApplication)
        {
            throw new NotImplementedException();
        }

        public ScriptRunnerEnums.InstallationBehavior? GetPublishedInstallationBehavior(string packageId)
        {
            throw new NotImplementedException();
        }

        public void UpdateInstallContext(SmsApplication smsApplication)
        {
            throw new NotImplementedException();
        }

        public RetainedAppInfo GetRetainedAppInfo(ConfigMgrAppContent appContent)
        {
            throw new NotImplementedException();
        }

        public void PutbackVersionNumber(ConfigMgrProductContentResolver contentResolver)
        {
            throw new NotImplementedException();
        }

        public bool? GetLogonRequirement(LogonRequirement logonRequirement)
        {
            throw new NotImplementedException();
        }

        public void AddSupersedenceRelationship(AppManWrapper oldApp, AppManWrapper newApp)
        {
            throw new NotImplementedException();
        }

        public List<WqlResultObject> GetAllCMApps()
        {
            throw new NotImplementedException();
        }

        public async Task<List<WqlResultObject>> GetAllCMAppsAsync()
        {
            throw new NotImplementedException();
        }

        public List<WqlResultObject> GetDeploymentTypeDependencies(int deploymentTypeCIID, int applicationCIID)
        {
            throw new NotImplementedException();
        }

        public List<WqlResultObject> GetLatestDeploymentTypeInfo(string appModelName, string contentId)
        {
            throw new NotImplementedException();
        }

        public List<WqlResultObject> GetCMAppDeploymentInfo(int AppModelID)
        {
            throw new NotImplementedException();
        }

        public List<AppManWrapper> GetApplicationList()
        {
            throw new NotImplementedException();
        }

        public string GetApplicationTitleFromCIID(string appCIID)
        {
            throw new NotImplementedException();
        }

        public Dictionary<string, (int, bool)> GetAllModelNamesAndRevisions()
        {
            throw new NotImplementedException();
        }

        public AppManWrapper GetApplicationFromCIID(string appCIID)
        {
            throw new NotImplementedException();
        }

        public WqlResultObject GetApplicationReferenceFromCIID(string appCIID)
        {
            throw new NotImplementedException();
        }

        public List<WqlResultObject> GetCMAppByModelName(string modelName)
        {
            throw new NotImplementedException();
        }

        public List<WqlResultObject> GetCMAppsByModelName(List<string> modelNames)
        {
            throw new NotImplementedException();
        }

        public string GetPackageName(string packageID)
        {
            throw new NotImplementedException();
        }

        public string GetApplicationModelNameFromPackageId(string packageId)
        {
            throw new NotImplementedException();
        }

        public string GetApplicationTitleFromModelName(string scopeId, string nameId)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Forwards to the client and blocks until the content path of packageId has been updated;
        /// no value is returned.
        /// </summary>
        public void UpdateContentPath(string packageId, string contentPath)
        {
             _apiClient.UpdateContentPath(packageId, contentPath).GetAwaiter().GetResult();
        }

        public bool TestPackageExistsByPackageId(string packageId)
        {
            throw new NotImplementedException();
        }

        public bool TestPackageExistsBySourceFolder(string sourceFolder)
        {
            throw new NotImplementedException();
        }

        public List<SmsContent> GetLatestContentForApplications(string sourceFolder)
        {
            throw new NotImplementedException();
        }

        public string GetPackageSourceFolder(string packageID)
        {
            throw new NotImplementedException();
        }

        public string CopyApplication(string packageId)
        {
            throw new NotImplementedException();
        }

        public bool RefreshPackage(string packageId)
        {
            throw new NotImplementedException();
        }

        public string PublishSMSApplication(SmsApplication smsApp)
        {
            throw new NotImplementedException();
        }

        public void RepublishSmsApplication(SmsApplication smsApp)
        {
            throw new NotImplementedException();
        }

        public void UpdateSmsApplication(SmsApplication smsApp)
        {
            throw new NotImplementedException();
        }

        public void UpdateReturnCodes(string packageId, List<ReturnCodeEntry> returnCodes)
        {
            throw new NotImplementedException();
        }

        public void UpdateCategories(string packageId, List<string> adminCategoryIDs, List<string> userCategoryIDs)
        {
            throw new NotImplementedException();
        }

        public void RemoveAdminCategories(ConfigMgrProductContentResolver contentResolver)
        {
            throw new NotImplementedException();
        }

        public SmsCategory? GetUserCategory(string categoryName)
        {
            throw new NotImplementedException();
        }

        public async Task<SmsCategory?> GetUserCategoryAsync(string categoryName)
        {
            throw new NotImplementedException();
        }

        public SmsCategory? GetAdminCategory(string categoryName)
        {
            throw new NotImplementedException();
        }

        public async Task<SmsCategory?> GetAdminCategoryAsync(string categoryName)
        {
            throw new NotImplementedException();
        }

        public List<string> DistributePackageToAllDPs(string packageID)
        {
            throw new NotImplementedException();
        }

        public List<string> DistributePackageToDPGroup(string packageID, ref List<SmsDistributionPointGroup> dpGroupList)
        {
            throw new NotImplementedException();
        }

        public int GetComputerCount(string collectionId)
        {
            throw new NotImplementedException();
        }

        public int GetTotalComputerCount()
        {
            throw new NotImplementedException();
        }

        public List<SmsUpdateCategoryInstance> GetProductList(string productName)
        {
            throw new NotImplementedException();
        }

        public void EnableProduct(string productName)
        {
            throw new NotImplementedException();
        }

        public bool WaitForProductToExist(string productName)
        {
            throw new NotImplementedException();
        }

        public bool TestSupSyncInProgress()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Blocks on the client's sync trigger and returns its integer result, with isFullSync
        /// forwarded unchanged.
        /// </summary>
        public int TriggerSupSyncNow(bool isFullSync)
        {
            return _apiClient.TriggerSupSyncNow(isFullSync).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Returns the client's answer for roleName directly; nothing is remembered between calls.
        /// </summary>
        public bool TestAdminRoleExists(string roleName)
        {
            return _apiClient.TestAdminRoleExists(roleName).GetAwaiter().GetResult();
        }

        /// <summary>
        /// rolesXml is passed through unparsed and overwrite is forwarded, so whether an existing
        /// role is replaced is decided by the client. The returned int comes straight from it.
        /// </summary>
        public int ImportAdminRole(string rolesXml, bool overwrite)
        {
            return _apiClient.ImportAdminRole(rolesXml, overwrite).GetAwaiter().GetResult();
        }

        public int GetSupCertManagementValue()
        {
            throw new NotImplementedException();
        }

        public CmWsusConfigurationManagerConfig GetWsusConfigurationManagerConfig()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Returns whatever configuration object the client produces, unaltered by this method.
        /// </summary>
        public CmWsusSyncManagerConfig GetWsusSyncManagerConfig()
        {
            return _apiClient.GetWsusSyncManagerConfig().GetAwaiter().GetResult();
        }

        public int GetConsoleFolderIDForApplicationByPackageID(string packageID)
        {
            throw new NotImplementedException();
        }

        public int GetConsoleFolderIDForApplicationByModelName(string modelName)
        {
            throw new NotImplementedException();
        }

        public int GetConsoleFolderId(string folderPath)
        {
            throw new NotImplementedException();
        }

        public int GetConsoleFolderIdByInstanceKey(string instanceKey)
        {
            throw new NotImplementedException();
        }

        public string GetFolderName(int folderId)
        {
            throw new NotImplementedException();
        }

        public void MoveApplicationByPackageID(string packageID, string destinationFolderPath, int sourceFolderId = 0)
        {
            throw new NotImplementedException();
        }

        public void MoveApplicationByModelName(string modelName, string destinationFolderPath, int sourceFolderID = 0)
        {
            throw new NotImplementedException();
        }

        public void DeleteCategory(string instanceID)
        {
            throw new NotImplementedException();
        }

        public void ClearBaseInstallPrefix(string packageId)
        {
            throw new NotImplementedException();
        }

        public string GetAppDeploymentTypeID(AppSettings packageFile)
        {
            throw new NotImplementedException();
        }

        public List<OSDetails> GetWindowsSupportedPlatforms(string architecture, OSRequirement osRequirement, bool excludeWindows10)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Blocks on the client's certificate check and returns its boolean directly.
        /// </summary>
        public bool TestCertManagement()
        {
            return _apiClient.TestCertManagement().GetAwaiter().GetResult();
        }

        /// <summary>
        /// The optional token is handed to the client call. Since the method then blocks,
        /// cancelling it ends the wait only if the client's task observes the token.
        /// </summary>
        public List<ConfigMgrAppInfo> GetConfigMgrAppContentInfo(System.Threading.CancellationToken cancellationToken = default)
        {
            return _apiClient.GetConfigMgrAppContentInfo(cancellationToken).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Same blocking pattern as GetConfigMgrAppContentInfo, applied to directory content, with
        /// the token passed through the same way.
        /// </summary>
        public List<DirectoryContentInfo> GetConfigMgrDirectoryContentInfo(System.Threading.CancellationToken cancellationToken = default)
        {
            return _apiClient.GetConfigMgrDirectoryContentInfo(cancellationToken).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Returns the client's list for packageId without filtering or sorting it here.
        /// </summary>
        public List<string> GetDistributionPointsForPackageId(string packageId)
        {
            return _apiClient.GetDistributionPointsForPackageId(packageId).GetAwaiter().GetResult();
        }

        /// <summary>
        /// dpNameFilter defaults to null and is forwarded as is, so what an absent filter means is
        /// left to the client.
        /// </summary>
        public List<DistributionPointInfo> GetDistributionPoints(string dpNameFilter = null)
        {
            return _apiClient.GetDistributionPoints(dpNameFilter).GetAwaiter().GetResult();
        }

        #endregion DoNotImplement

        /// <summary>
        /// Tests a specific provider with supplied credentials, unlike the parameterless overload,
        /// which checks the client's own connection. It returns normally only on a successful test
        /// and reports every other outcome as an exception.
        /// </summary>
        public void EnsureConnection(string smsProvider, string username, string password)
        {
            // The credentials travel in the request DTO exactly as given; this method neither
            // validates nor trims them.
            var testResult = _apiClient
                .TestConnection(new AlroRex.ConfigApi.DTOs.SmsProviderTestRequestDto
                {
                    SmsProviderName = smsProvider,
                    SmsLogin = username,
                    SmsPassword = password
                })
                .GetAwaiter().GetResult();

            // A null result means the service gave no answer. It is reported apart from a failed
            // test so the message does not blame the provider.
            if (testResult == null)
            {
                throw new InvalidOperationException("No response from the RallaTix Publishing Service while testing the SMS Provider connection.");
            }

            // Success is checked before Unauthorized, so a result with both flags set counts as a
            // success.
            if (testResult.Success)
            {
                return;
            }

            // The service's own error text wins when it has any non-whitespace content. For
            // example, an ErrorMessage of "   " with smsProvider "X" yields "Failed to connect to
            // the SMS Provider [X]."
            var message = string.IsNullOrWhiteSpace(testResult.ErrorMessage)
                ? $"Failed to connect to the SMS Provider [{smsProvider}]."
                : testResult.ErrorMessage;

            // Credential failures get their own exception type. Callers can tell a rejected login
            // apart from other connection failures by catching UnauthorizedAccessException.
            if (testResult.Unauthorized)
            {
                throw new UnauthorizedAccessException(message);
            }

            // Any remaining failure, meaning Success and Unauthorized both false, ends here with
            // the same message chosen above.
            throw new InvalidOperationException(message);
        }
    }
}
