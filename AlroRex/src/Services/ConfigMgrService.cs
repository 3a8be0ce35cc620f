using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.Extensions.DependencyInjection;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.ConfigMgr;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigMgr;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;

namespace AlroRex.Services
{
    /// <summary>
    /// The service's one entry to ConfigMgr: the site, applications, folders, scopes and updates
    /// through the SMS provider, the site components through the component repository, and the
    /// collections and discovered applications through the site database, which is scoped, so each
    /// call opens its own scope.
    /// </summary>
    public class ConfigMgrService : IConfigMgrService
    {
        private readonly ISmsProviderRepository _smsProvider;
        private readonly IConfigMgrComponentRepository _componentRepository;
        private readonly IServiceScopeFactory _scopeFactory;

        public ConfigMgrService(
            ISmsProviderRepository smsProvider,
            IConfigMgrComponentRepository componentRepository,
            IServiceScopeFactory scopeFactory)
        {
            _smsProvider = smsProvider;
            _componentRepository = componentRepository;
            _scopeFactory = scopeFactory;
        }

        public List<SmsSecuredCategory> SecurityScopes => _smsProvider.SecurityScopes;

        public void EnsureConnection() => _smsProvider.EnsureConnection();

        public void EnsureConnection(string smsProvider, string username, string password) => _smsProvider.EnsureConnection(smsProvider, username, password);

        public ConfigMgrSite GetConfigMgrSiteInfo() => _smsProvider.GetConfigMgrSiteInfo();

        public string GetSiteScopeId() => _smsProvider.GetSiteScopeId();

        public Task<List<SmsDistributionPointGroup>> GetSmsDistributionPointGroupsAsync() => _smsProvider.GetSmsDistributionPointGroupsAsync();

        public Task<List<SmsSecuredCategory>> GetSecurityScopesAsync() => _smsProvider.GetSecurityScopesAsync();

        public Task<List<SmsCategory>> GetAdminCategoriesAsync() => _smsProvider.GetAdminCategoriesAsync();

        public SmsCategory CreateAdminCategory(string categoryName) => _smsProvider.CreateAdminCategory(categoryName);

        public Task<List<SmsCategory>> GetUserCategoriesAsync() => _smsProvider.GetUserCategoriesAsync();

        public SmsCategory CreateUserCategory(string categoryName) => _smsProvider.CreateUserCategory(categoryName);

        public async Task<List<ConfigMgrCollection>> GetConfigMgrDeviceCollectionsAsync(string collectionId = "")
        {
            using (IServiceScope scope = _scopeFactory.CreateScope())
            {
                return await scope.ServiceProvider.GetRequiredService<IConfigMgrDbRepository>().GetDeviceCollections(collectionId).ConfigureAwait(false);
            }
        }

        public List<SmsApplicationDTO> GetApplicationDTOs() => _smsProvider.GetApplicationDTOs();

        public bool GetApplicationExistsByModelName(string modelName) => _smsProvider.GetApplicationExistsByModelName(modelName);

        public Task<List<SmsContent>> GetApplicationContentsFromModelNameAsync(string modelName) => _smsProvider.GetApplicationContentsFromModelNameAsync(modelName);

        public void DeleteApplication(string modelName, bool deleteContent = true) => _smsProvider.DeleteApplication(modelName, deleteContent);

        public void DeleteApplication(string scopeId, string nameId, bool deleteContent = true) => _smsProvider.DeleteApplication(scopeId, nameId, deleteContent);

        public int DeleteDeployments(string modelName) => _smsProvider.DeleteDeployments(modelName);

        public Task<List<SmsConsoleFolder>> GetConsoleFolderStructureAsync(int rootFolderId = 0) => _smsProvider.GetConsoleFolderStructureAsync(rootFolderId);

        public Task<int> CreateNewFolder(string folderPath) => _smsProvider.CreateNewFolder(folderPath);

        public Task<List<SmsUpdateCategoryInstance>> GetUpdateCategoriesAsync(string productName) => _smsProvider.GetUpdateCategoriesAsync(productName);

        public void SetProductState(string uniqueId, bool enabled) => _smsProvider.SetProductState(uniqueId, enabled);

        public Task<List<SmsSoftwareUpdatesPackage>> GetConflictingDeploymentPackagesAsync(string sourcePath) => _smsProvider.GetConflictingDeploymentPackagesAsync(sourcePath);

        public bool IsConfigured() => _smsProvider.IsConfigured();

        public bool IsConnected() => _smsProvider.IsConnected();

        public void RefreshSecurityScopes() => _smsProvider.RefreshSecurityScopes();

        public void RemoveObjectScope(string scopeId, string objectKey, ConfigMgrObjectType objectType) => _smsProvider.RemoveObjectScope(scopeId, objectKey, objectType);

        public void UpdateSecurityScopes(string packageID, List<string> sccmAppRoleScopeTagIds, bool enforceScopes) => _smsProvider.UpdateSecurityScopes(packageID, sccmAppRoleScopeTagIds, enforceScopes);

        public void AddObjectToSecurityScope(string scopeId, string objectKey, ConfigMgrObjectType objectType) => _smsProvider.AddObjectToSecurityScope(scopeId, objectKey, objectType);

        public SmsSecuredCategory CreateSecurityScope(string scopeName, string scopeDescription) => _smsProvider.CreateSecurityScope(scopeName, scopeDescription);

        public void DeleteSecurityScope(string scopeId) => _smsProvider.DeleteSecurityScope(scopeId);

        public SmsSecuredCategory GetSecurityScope(string categoryId) => _smsProvider.GetSecurityScope(categoryId);

        public SmsSecuredCategory GetSecurityScopeByName(string categoryName) => _smsProvider.GetSecurityScopeByName(categoryName);

        public List<SmsSecuredCategory> GetSecurityScopeMemberships(string objectKey, ConfigMgrObjectType objectType) => _smsProvider.GetSecurityScopeMemberships(objectKey, objectType);

        public List<SmsSecuredCategory> GetSecurityScopeMemberships(AppManWrapper application) => _smsProvider.GetSecurityScopeMemberships(application);

        public List<SmsSecuredCategory> GetSecurityScopes() => _smsProvider.GetSecurityScopes();

        public void UpdateDetectionMethod(SmsApplication smsApplication) => _smsProvider.UpdateDetectionMethod(smsApplication);

        public evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior? GetPublishedInstallationBehavior(string packageId) => _smsProvider.GetPublishedInstallationBehavior(packageId);

        public void UpdateInstallContext(SmsApplication smsApplication) => _smsProvider.UpdateInstallContext(smsApplication);

        public RetainedAppInfo GetRetainedAppInfo(ConfigMgrAppContent appContent) => _smsProvider.GetRetainedAppInfo(appContent);

        public void PutbackVersionNumber(ConfigMgrProductContentResolver contentResolver) => _smsProvider.PutbackVersionNumber(contentResolver);

        public bool? GetLogonRequirement(LogonRequirement logonRequirement) => _smsProvider.GetLogonRequirement(logonRequirement);

        public void AddSupersedenceRelationship(AppManWrapper oldApp, AppManWrapper newApp) => _smsProvider.AddSupersedenceRelationship(oldApp, newApp);

        public List<WqlResultObject> GetAllCMApps() => _smsProvider.GetAllCMApps();

        public Task<List<WqlResultObject>> GetAllCMAppsAsync() => _smsProvider.GetAllCMAppsAsync();

        public List<WqlResultObject> GetDeploymentTypeDependencies(int deploymentTypeCIID, int applicationCIID) => _smsProvider.GetDeploymentTypeDependencies(deploymentTypeCIID, applicationCIID);

        public List<WqlResultObject> GetLatestDeploymentTypeInfo(string appModelName, string contentId) => _smsProvider.GetLatestDeploymentTypeInfo(appModelName, contentId);

        public List<WqlResultObject> GetCMAppDeploymentInfo(int AppModelID) => _smsProvider.GetCMAppDeploymentInfo(AppModelID);

        public List<AppManWrapper> GetApplicationList() => _smsProvider.GetApplicationList();

        public string GetApplicationTitleFromCIID(string appCIID) => _smsProvider.GetApplicationTitleFromCIID(appCIID);

        public Dictionary<string, (int, bool)> GetAllModelNamesAndRevisions() => _smsProvider.GetAllModelNamesAndRevisions();

        public AppManWrapper GetApplicationFromCIID(string appCIID) => _smsProvider.GetApplicationFromCIID(appCIID);

        public WqlResultObject GetApplicationReferenceFromCIID(string appCIID) => _smsProvider.GetApplicationReferenceFromCIID(appCIID);

        public List<WqlResultObject> GetCMAppByModelName(string modelName) => _smsProvider.GetCMAppByModelName(modelName);

        public List<WqlResultObject> GetCMAppsByModelName(List<string> modelNames) => _smsProvider.GetCMAppsByModelName(modelNames);

        public string GetPackageName(string packageID) => _smsProvider.GetPackageName(packageID);

        public string GetApplicationModelNameFromPackageId(string packageId) => _smsProvider.GetApplicationModelNameFromPackageId(packageId);

        public string GetApplicationTitleFromModelName(string scopeId, string nameId) => _smsProvider.GetApplicationTitleFromModelName(scopeId, nameId);

        public string GetAppDeploymentTypeID(evlaDex.Shared.Models.AppSettings packageFile) => _smsProvider.GetAppDeploymentTypeID(packageFile);

        public void UpdateContentPath(string packageId, string contentPath) => _smsProvider.UpdateContentPath(packageId, contentPath);

        public bool TestPackageExistsByPackageId(string packageId) => _smsProvider.TestPackageExistsByPackageId(packageId);

        public bool TestPackageExistsBySourceFolder(string sourceFolder) => _smsProvider.TestPackageExistsBySourceFolder(sourceFolder);

        public List<SmsContent> GetLatestContentForApplications(string sourceFolder) => _smsProvider.GetLatestContentForApplications(sourceFolder);

        public string GetPackageSourceFolder(string packageID) => _smsProvider.GetPackageSourceFolder(packageID);

        public string CopyApplication(string packageId) => _smsProvider.CopyApplication(packageId);

        public bool RefreshPackage(string packageId) => _smsProvider.RefreshPackage(packageId);

        public string PublishSMSApplication(SmsApplication smsApp) => _smsProvider.PublishSMSApplication(smsApp);

        public void RepublishSmsApplication(SmsApplication smsApp) => _smsProvider.RepublishSmsApplication(smsApp);

        public void UpdateSmsApplication(SmsApplication smsApp) => _smsProvider.UpdateSmsApplication(smsApp);

        public void UpdateReturnCodes(string packageId, List<ReturnCodeEntry> returnCodes) => _smsProvider.UpdateReturnCodes(packageId, returnCodes);

        public void UpdateCategories(string packageId, List<string> adminCategoryIDs, List<string> userCategoryIDs) => _smsProvider.UpdateCategories(packageId, adminCategoryIDs, userCategoryIDs);

        public void RemoveAdminCategories(ConfigMgrProductContentResolver contentResolver) => _smsProvider.RemoveAdminCategories(contentResolver);

        public SmsCategory? GetUserCategory(string categoryName) => _smsProvider.GetUserCategory(categoryName);

        public Task<SmsCategory?> GetUserCategoryAsync(string categoryName) => _smsProvider.GetUserCategoryAsync(categoryName);

        public SmsCategory? GetAdminCategory(string categoryName) => _smsProvider.GetAdminCategory(categoryName);

        public Task<SmsCategory?> GetAdminCategoryAsync(string categoryName) => _smsProvider.GetAdminCategoryAsync(categoryName);

        public List<string> DistributePackageToAllDPs(string packageID) => _smsProvider.DistributePackageToAllDPs(packageID);

        public List<string> DistributePackageToDPGroup(string packageID, ref List<SmsDistributionPointGroup> dpGroupList) => _smsProvider.DistributePackageToDPGroup(packageID, ref dpGroupList);

        public int GetComputerCount(string collectionId) => _smsProvider.GetComputerCount(collectionId);

        public int GetTotalComputerCount() => _smsProvider.GetTotalComputerCount();

        public List<SmsUpdateCategoryInstance> GetProductList(string productName) => _smsProvider.GetProductList(productName);

        public void EnableProduct(string productName) => _smsProvider.EnableProduct(productName);

        public bool WaitForProductToExist(string productName) => _smsProvider.WaitForProductToExist(productName);

        public bool TestSupSyncInProgress() => _smsProvider.TestSupSyncInProgress();

        public int TriggerSupSyncNow(bool isFullSync) => _smsProvider.TriggerSupSyncNow(isFullSync);

        public bool TestAdminRoleExists(string roleName) => _smsProvider.TestAdminRoleExists(roleName);

        public int ImportAdminRole(string rolesXml, bool overwrite) => _smsProvider.ImportAdminRole(rolesXml, overwrite);

        public int GetSupCertManagementValue() => _smsProvider.GetSupCertManagementValue();

        public CmWsusConfigurationManagerConfig GetWsusConfigurationManagerConfig() => _smsProvider.GetWsusConfigurationManagerConfig();

        public CmWsusSyncManagerConfig GetWsusSyncManagerConfig() => _smsProvider.GetWsusSyncManagerConfig();

        public int GetConsoleFolderIDForApplicationByPackageID(string packageID) => _smsProvider.GetConsoleFolderIDForApplicationByPackageID(packageID);

        public int GetConsoleFolderIDForApplicationByModelName(string modelName) => _smsProvider.GetConsoleFolderIDForApplicationByModelName(modelName);

        public int GetConsoleFolderId(string folderPath) => _smsProvider.GetConsoleFolderId(folderPath);

        public int GetConsoleFolderIdByInstanceKey(string instanceKey) => _smsProvider.GetConsoleFolderIdByInstanceKey(instanceKey);

        public string GetFolderName(int folderId) => _smsProvider.GetFolderName(folderId);

        public void MoveApplicationByPackageID(string packageID, string destinationFolderPath, int sourceFolderId = 0) => _smsProvider.MoveApplicationByPackageID(packageID, destinationFolderPath, sourceFolderId);

        public void MoveApplicationByModelName(string modelName, string destinationFolderPath, int sourceFolderID = 0) => _smsProvider.MoveApplicationByModelName(modelName, destinationFolderPath, sourceFolderID);

        public void DeleteCategory(string instanceID) => _smsProvider.DeleteCategory(instanceID);

        public void ClearBaseInstallPrefix(string packageId) => _smsProvider.ClearBaseInstallPrefix(packageId);

        public async Task<IEnumerable<DeviceAppInstance>> GetDiscoveredApplicationsAsync(IEnumerable<ManagedApp> appsToSearch)
        {
            using (IServiceScope scope = _scopeFactory.CreateScope())
            {
                return await scope.ServiceProvider.GetRequiredService<IConfigMgrDbRepository>().GetDiscoveredApplicationsAsync(appsToSearch).ConfigureAwait(false);
            }
        }

        public async Task<List<ManagedApp>> SearchManagedApplicationsInConfigMgr(IEnumerable<ManagedApp> appsToSearch)
        {
            using (IServiceScope scope = _scopeFactory.CreateScope())
            {
                return await scope.ServiceProvider.GetRequiredService<IConfigMgrDbRepository>().SearchManagedApplicationsInConfigMgr(appsToSearch).ConfigureAwait(false);
            }
        }

        public List<SmsComponent> GetComponents() => _componentRepository.GetComponents();

        public SmsComponentState QueryComponent(SmsComponent smsComponent) => _componentRepository.QueryComponent(smsComponent);

        public int RestartComponent(SmsComponent smsComponent) => _componentRepository.RestartComponent(smsComponent);

        public int StartComponent(SmsComponent smsComponent) => _componentRepository.StartComponent(smsComponent);

        public int StopComponent(SmsComponent smsComponent) => _componentRepository.StopComponent(smsComponent);

        public bool TestCertManagement() => _smsProvider.TestCertManagement();

        public List<DirectoryContentInfo> GetConfigMgrDirectoryContentInfo(CancellationToken cancellationToken = default) => _smsProvider.GetConfigMgrDirectoryContentInfo(cancellationToken);

        public List<ConfigMgrAppInfo> GetConfigMgrAppContentInfo(CancellationToken cancellationToken = default) => _smsProvider.GetConfigMgrAppContentInfo(cancellationToken);

        public List<string> GetDistributionPointsForPackageId(string packageId) => _smsProvider.GetDistributionPointsForPackageId(packageId);

        public List<DistributionPointInfo> GetDistributionPoints(string dpNameFilter = null) => _smsProvider.GetDistributionPoints(dpNameFilter);
    }
}
