/*
 * Declares the contract for working with a Configuration Manager site through its SMS provider. It
 * covers connections, site and distribution point data, applications, deployment types, content,
 * categories, security scopes, console folders, software update products and WSUS settings.
 * Synchronous and Task-returning members are mixed, with sync/async pairs for reads such as
 * GetAllCMApps and the category lookups. Depending on the member, an application is addressed by
 * model name, package ID, CI ID, or a scope ID and name ID pair.
 */
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using AlroRex.ConfigMgr;
using AlroRex.Reporting;
using PelbeFen;
using TordeNia;
using TordeNia.ConfigMgr;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using AppSettings = evlaDex.Shared.Models.AppSettings;

namespace AlroRex.Repositories.Interfaces
{
    public interface ISmsProviderRepository
    {
        /// <summary>
        /// Exposed as a property alongside GetSecurityScopes, GetSecurityScopesAsync and
        /// RefreshSecurityScopes.
        /// </summary>
        List<SmsSecuredCategory> SecurityScopes { get; }

        void EnsureConnection();
        /// <summary>
        /// The parameterless overload takes no server or credentials. This one passes the SMS
        /// provider name, username and password explicitly.
        /// </summary>
        void EnsureConnection(string smsProvider, string username, string password);
        ConfigMgrSite GetConfigMgrSiteInfo();
        string GetSiteScopeId();
        Task<List<SmsDistributionPointGroup>> GetSmsDistributionPointGroupsAsync();
        Task<List<SmsSecuredCategory>> GetSecurityScopesAsync();
        Task<List<SmsCategory>> GetAdminCategoriesAsync();
        SmsCategory CreateAdminCategory(string categoryName);
        Task<List<SmsCategory>> GetUserCategoriesAsync();
        SmsCategory CreateUserCategory(string categoryName);
        List<SmsApplicationDTO> GetApplicationDTOs();
        bool GetApplicationExistsByModelName(string modelName);
        Task<List<SmsContent>> GetApplicationContentsFromModelNameAsync(string modelName);
        string GetAppDeploymentTypeID(AppSettings packageFile);
        void DeleteApplication(string modelName, bool deleteContent = true);
        /// <summary>
        /// The first overload names the application by model name, this one by scope ID and name
        /// ID. deleteContent defaults to true in both, so omitting it passes true.
        /// </summary>
        void DeleteApplication(string scopeId, string nameId, bool deleteContent = true);
        int DeleteDeployments(string modelName);
        /// <summary>
        /// rootFolderId defaults to 0 when omitted.
        /// </summary>
        Task<List<SmsConsoleFolder>> GetConsoleFolderStructureAsync(int rootFolderId = 0);
        Task<int> CreateNewFolder(string folderPath);
        Task<List<SmsUpdateCategoryInstance>> GetUpdateCategoriesAsync(string productName);
        void SetProductState(string uniqueId, bool enabled);
        Task<List<SmsSoftwareUpdatesPackage>> GetConflictingDeploymentPackagesAsync(string sourcePath);
        bool IsConfigured();
        bool IsConnected();
        void RefreshSecurityScopes();
        /// <summary>
        /// Shares its parameter shape with AddObjectToSecurityScope below: scope ID, object key and
        /// object type.
        /// </summary>
        void RemoveObjectScope(string scopeId, string objectKey, Enums.ConfigMgrObjectType objectType);
        void UpdateSecurityScopes(string packageID, List<string> sccmAppRoleScopeTagIds, bool enforceScopes);

        void AddObjectToSecurityScope(string scopeId, string objectKey, Enums.ConfigMgrObjectType objectType);

        SmsSecuredCategory CreateSecurityScope(string scopeName, string scopeDescription);
        void DeleteSecurityScope(string scopeId);
        SmsSecuredCategory GetSecurityScope(string categoryId);
        SmsSecuredCategory GetSecurityScopeByName(string categoryName);
        List<SmsSecuredCategory> GetSecurityScopeMemberships(string objectKey, Enums.ConfigMgrObjectType objectType);
        /// <summary>
        /// One overload identifies the object by key and Enums.ConfigMgrObjectType, the other by an
        /// AppManWrapper.
        /// </summary>
        List<SmsSecuredCategory> GetSecurityScopeMemberships(AppManWrapper application);
        List<SmsSecuredCategory> GetSecurityScopes();
        void UpdateDetectionMethod(SmsApplication smsApplication);
        ScriptRunnerEnums.InstallationBehavior? GetPublishedInstallationBehavior(string packageId);
        void UpdateInstallContext(SmsApplication smsApplication);

        RetainedAppInfo? GetRetainedAppInfo(ConfigMgrAppContent appContent);

        void PutbackVersionNumber(ConfigMgrProductContentResolver contentResolver);

        /// <summary>
        /// Returns a nullable bool, so callers must handle a third, null outcome.
        /// </summary>
        bool? GetLogonRequirement(Enums.LogonRequirement logonRequirement);

        void AddSupersedenceRelationship(AppManWrapper oldApp, AppManWrapper newApp);
        List<WqlResultObject> GetAllCMApps();
        /// <summary>
        /// The synchronous version returns a non-nullable list, while this async version may return
        /// null.
        /// </summary>
        Task<List<WqlResultObject>?> GetAllCMAppsAsync();

        List<WqlResultObject> GetDeploymentTypeDependencies(int deploymentTypeCIID, int applicationCIID);

        List<WqlResultObject> GetLatestDeploymentTypeInfo(string appModelName, string contentId);

        List<WqlResultObject> GetCMAppDeploymentInfo(int AppModelID);

        List<AppManWrapper>? GetApplicationList();

        string GetApplicationTitleFromCIID(string appCIID);

        /// <summary>
        /// Each model name maps to a tuple of its revision number and a superseded flag.
        /// </summary>
        Dictionary<string, (int Revision, bool IsSuperseded)> GetAllModelNamesAndRevisions();

        AppManWrapper? GetApplicationFromCIID(string appCIID);

        WqlResultObject? GetApplicationReferenceFromCIID(string appCIID);

        List<WqlResultObject> GetCMAppByModelName(string modelName);

        List<WqlResultObject> GetCMAppsByModelName(List<string> modelNames);

        string GetPackageName(string packageID);

        string GetApplicationModelNameFromPackageId(string packageId);

        string GetApplicationTitleFromModelName(string scopeId, string nameId);

        void UpdateContentPath(string packageId, string contentPath);

        bool TestPackageExistsByPackageId(string packageId);

        bool TestPackageExistsBySourceFolder(string sourceFolder);

        List<SmsContent> GetLatestContentForApplications(string sourceFolder);

        string GetPackageSourceFolder(string packageID);

        string CopyApplication(string packageId);

        bool RefreshPackage(string packageId);

        string PublishSMSApplication(SmsApplication smsApp);

        void RepublishSmsApplication(SmsApplication smsApp);

        void UpdateSmsApplication(SmsApplication smsApp);

        void UpdateReturnCodes(string packageId, List<ReturnCodeEntry> returnCodes);

        void UpdateCategories(string packageId, List<string> adminCategoryIDs, List<string> userCategoryIDs);

        void RemoveAdminCategories(ConfigMgrProductContentResolver contentResolver);

        SmsCategory? GetUserCategory(string categoryName);

        /// <summary>
        /// The sync and async lookups by name both return a nullable category, so a missing name
        /// must be handled.
        /// </summary>
        Task<SmsCategory?> GetUserCategoryAsync(string categoryName);

        SmsCategory? GetAdminCategory(string categoryName);

        Task<SmsCategory?> GetAdminCategoryAsync(string categoryName);

        List<string> DistributePackageToAllDPs(string packageID);

        /// <summary>
        /// The list is passed by ref, so the method can replace the caller's variable. Callers must
        /// pass an assignable variable, not an expression.
        /// </summary>
        List<string> DistributePackageToDPGroup(string packageID, ref List<SmsDistributionPointGroup> dpGroupList);

        int GetComputerCount(string collectionId);
        /// <summary>
        /// GetComputerCount counts one collection by ID; this overload takes no collection.
        /// </summary>
        int GetTotalComputerCount();
        List<SmsUpdateCategoryInstance> GetProductList(string productName);

        void EnableProduct(string productName);

        bool WaitForProductToExist(string productName);

        bool TestSupSyncInProgress();

        int TriggerSupSyncNow(bool isFullSync);

        bool TestAdminRoleExists(string roleName);

        /// <summary>
        /// The overwrite flag is passed through with the roles XML, and the result is an int.
        /// </summary>
        int ImportAdminRole(string rolesXml, bool overwrite);

        int GetSupCertManagementValue();

        CmWsusConfigurationManagerConfig GetWsusConfigurationManagerConfig();

        CmWsusSyncManagerConfig GetWsusSyncManagerConfig();

        int GetConsoleFolderIDForApplicationByPackageID(string packageID);

        int GetConsoleFolderIDForApplicationByModelName(string modelName);

        int GetConsoleFolderId(string folderPath);

        int GetConsoleFolderIdByInstanceKey(string instanceKey);
        string GetFolderName(int folderId);

        void MoveApplicationByPackageID(string packageID, string destinationFolderPath, int sourceFolderId = 0);

        /// <summary>
        /// sourceFolderID defaults to 0 here, and sourceFolderId defaults to 0 in the package-ID
        /// variant. Named arguments must match each spelling.
        /// </summary>
        void MoveApplicationByModelName(string modelName, string destinationFolderPath, int sourceFolderID = 0);

        void DeleteCategory(string instanceID);

        void ClearBaseInstallPrefix(string packageId);

        /// <summary>
        /// excludeWindows10 is a separate flag alongside the architecture string and
        /// Enums.OSRequirement value.
        /// </summary>
        List<OSDetails> GetWindowsSupportedPlatforms(string architecture, Enums.OSRequirement osRequirement, bool excludeWindows10);

        bool TestCertManagement();

        List<ConfigMgrAppInfo> GetConfigMgrAppContentInfo(CancellationToken cancellationToken = default);

        /// <summary>
        /// Both content-info reads take an optional CancellationToken that defaults to none.
        /// </summary>
        List<DirectoryContentInfo> GetConfigMgrDirectoryContentInfo(CancellationToken cancellationToken = default);
        List<string> GetDistributionPointsForPackageId(string packageId);

        /// <summary>
        /// dpNameFilter defaults to null, so a bare call passes no filter.
        /// </summary>
        List<DistributionPointInfo> GetDistributionPoints(string? dpNameFilter = null);
    }
}
