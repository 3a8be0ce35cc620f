/*
 * Asynchronous client for a ConfigMgr site covering connection checks, categories, collections,
 * applications with their folders and content, update categories, components, distribution points,
 * sync triggering and admin roles. Many lookups return nullable lists, so callers must handle null
 * as well as empty results. Several actions, such as the component calls, TriggerSupSyncNow and
 * ImportAdminRole, return an int.
 */
using AlroRex.ConfigApi.DTOs;
using static PelbeFen.Enums;
using TordeNia.ApplicationDiscovery;
using TordeNia.ConfigMgr;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces
{
    public interface IConfigMgrClient
    {
        Task EnsureConnection();
        Task<SmsProviderTestResultDto> TestConnection(SmsProviderTestRequestDto request);
        Task<ConfigMgrSite?> GetConfigMgrSiteInfo();
        Task<string?> GetSiteScopeId();
        Task<bool> IsConnected();
        Task<bool> IsConfigured();
        Task<SmsCategory?> CreateAdminCategoryAsync(string categoryName);
        Task<SmsCategory?> CreateUserCategoryAsync(string categoryName);

        Task<List<SmsCategory>> GetAdminCategoriesAsync();
        /// <summary>
        /// collectionId defaults to an empty string when omitted, and the result may be null.
        /// </summary>
        Task<List<ConfigMgrCollection>?> GetDeviceCollectionsAsync(string collectionId = "");
        /// <summary>
        /// The managed app list passed in may be null here, but not in
        /// GetManagedConfigMgrApplicationsAsync.
        /// </summary>
        Task<List<DeviceAppInstance>?> GetDiscoveredConfigMgrApplicationsAsync(List<TordeNia.ManagedApp>? currentManagedApps);
        Task<List<SmsDistributionPointGroup>?> GetDistributionPointGroupsAsync();
        Task<List<TordeNia.ManagedApp>> GetManagedConfigMgrApplicationsAsync(List<TordeNia.ManagedApp> currentManagedApps);
        Task<List<SmsSecuredCategory>?> GetSecurityScopesAsync();
        Task<List<SmsCategory>?> GetUserCategoriesAsync();

        Task<List<SmsContent>> GetApplicationContentAsync(string modelName);
        Task<List<SmsConsoleFolder>?> GetApplicationFoldersAsync();
        Task<int> CreateApplicationFolderAsync(string folderPath);
        Task<List<SmsApplicationDTO>> GetApplicationsAsync();
        /// <summary>
        /// deleteContent defaults to true when omitted.
        /// </summary>
        Task DeleteApplicationAsync(string modelName, bool deleteContent = true);
        Task<int> DeleteApplicationDeploymentsAsync(string modelName);

        Task<List<SmsUpdateCategoryInstance>?> GetUpdateCategoriesAsync(string productName);
        /// <summary>
        /// Takes a category id and a flag to enable or disable it.
        /// </summary>
        Task SetUpdateCategoryStateAsync(string categoryId, bool enabled);

        Task<List<SmsSoftwareUpdatesPackage>> GetConflictingDeploymentPackagesAsync(string sourcePath);

        Task<List<SmsComponent>> GetComponentsAsync();
        /// <summary>
        /// The component calls take an SmsComponent such as those GetComponentsAsync returns; this
        /// one yields its state, while start, stop and restart yield an int.
        /// </summary>
        Task<SmsComponentState> QueryComponent(SmsComponent smsComponent);
        Task<int> RestartComponent(SmsComponent smsComponent);
        Task<int> StartComponent(SmsComponent smsComponent);
        Task<int> StopComponent(SmsComponent smsComponent);
        Task<bool> TestCertManagement();
        Task UpdateContentPath(string packageId, string contentPath);
        /// <summary>
        /// This and the next call are the only members here that accept a cancellation token, which
        /// defaults to none.
        /// </summary>
        Task<List<DirectoryContentInfo>?> GetConfigMgrDirectoryContentInfo(CancellationToken cancellationToken = default);
        Task<List<ConfigMgrAppInfo>?> GetConfigMgrAppContentInfo(CancellationToken cancellationToken = default);

        Task<List<string>?> GetDistributionPointsForPackageId(string packageId);
        Task<List<DistributionPointInfo>?> GetDistributionPoints(string dpNameFilter);
        Task<int> TriggerSupSyncNow(bool isFullSync);

        Task<CmWsusSyncManagerConfig?> GetWsusSyncManagerConfig();

        Task<bool> TestAdminRoleExists(string roleName);

        /// <summary>
        /// The roles arrive as an XML string; TestAdminRoleExists can check a role name beforehand.
        /// </summary>
        Task<int> ImportAdminRole(string rolesXml, bool overwrite);
    }
}
