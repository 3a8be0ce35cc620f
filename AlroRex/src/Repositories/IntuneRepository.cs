using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Intune;
using AlroRex.Intune.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using CyraTia;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using UrlFactory = AlroRex.Intune.UrlFactory;

namespace AlroRex.Repositories
{
    /// <summary>
    /// Apps, assignments, categories, dependencies, enrollment status pages, filters, groups and
    /// role scope tags of the connected tenant. Connect (in the base) builds the proxy; every call
    /// after it goes to Graph through an <see cref="IntuneServer"/> on that proxy.
    /// </summary>
    public partial class IntuneRepository : IntuneRepositoryBase, IIntuneRepository
    {
        private IntuneServer _server;
        private AzureFilterObjectCollection _filters;

        public IntuneRepository(
            ICoreSettingsService coreSettingsService,
            IFactory<IWebProxy> webProxyFactory,
            ILoggerFactory loggerFactory,
            ILicenseService licenseService) : base(coreSettingsService, webProxyFactory, loggerFactory, licenseService)
        {
        }

        /// <summary>
        /// The server of the current connection; a new Connect gives a new proxy, and with it a new
        /// server and empty held lists.
        /// </summary>
        private IntuneServer Server
        {
            get
            {
                if (_server is null || !ReferenceEquals(_server.IntuneProxy, _intuneProxy))
                {
                    _server = new IntuneServer(_intuneProxy, _urlFactory.BaseUrl, AzureUploader);
                    _filters = null;
                }
                return _server;
            }
        }

        public Task<IIntuneProxy> GetIntuneProxyAsync() => Task.FromResult(_intuneProxy);

        public string GetEntraTenantId() => _intuneProxy.IntuneTenantId;

        #region Applications

        public Task<Win32LoBApp> CreateApplicationAsync(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp)
            => Task.Run(() => Server.CreateApplication(intuneWinFilePath, intuneWinInfo, win32LoBApp));

        public Task SetApplicationContentAsync(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp)
            => Task.Run(() => Server.SetApplicationContent(intuneWinFilePath, intuneWinInfo, win32LoBApp));

        public Task DeleteApplication(string appId) => Task.Run(() => Server.DeleteApplication(appId));

        public Task<BatchResultCollection> DeleteApplicationAsBatchAsync(List<string> appIDCollection)
            => Server.DeleteApplicationAsBatchAsync(appIDCollection);

        public Task<Win32LoBApp> GetApplicationByIdAsync(string appId) => Server.GetApplicationByIdAsync(appId);

        public Task<int> GetAppCount() => Server.GetAppCount();

        public Task<string?> GetFileManifestAsync(string appId) => Task.Run(() => Server.GetFileManifest(appId));

        public Task<int> GetLatestContentVersion(string appId) => Task.Run(() => Server.GetLatestContentVersion(appId));

        public Task<MobileAppContentFile> GetMobileAppContentFile(string appId) => Task.Run(() => Server.GetMobileAppContentFile(appId));

        /// <summary>
        /// Without an output folder the content goes to a folder named after the app in the
        /// temporary directory.
        /// </summary>
        public Task ExtractAppContentAsync(AppContentExtractionRequest extractionRequest)
            => Task.Run(() => Server.ExtractAppContent(extractionRequest.AppId, extractionRequest.EncryptionKey, extractionRequest.InitializationVector,
                extractionRequest.OutputFolder ?? Path.Combine(Path.GetTempPath(), extractionRequest.AppId)));

        /// <summary>
        /// Reads the key store on disk; a tenant without an entry has no infos.
        /// </summary>
        public List<PackageEncryptionInfo> GetPackageEncryptionInfos(Guid tenantId)
        {
            var tenants = TenantEncryptionInfoCollectionRepositoryFactory.GetInstance(_coreSettingsService.GetCoreSettings().RetainIntuneEncryptionInfo, _intuneRepositoryLogger).Load();
            return tenants.Exists(tenantId) ? tenants.GetItem(tenantId).PackageEncryptionInfos.ToList() : new List<PackageEncryptionInfo>();
        }

        public Task UpdateApplicationIconAsync(Win32LoBApp app, MimeContent iconBytes) => Task.Run(() => Server.UpdateApplicationIcon(app, iconBytes));

        public Task UpdateApplicationPropertiesAsync(Win32LoBApp app, Dictionary<string, string> propertyNameAndValues)
            => Task.Run(() => Server.UpdateApplicationProperties(app, propertyNameAndValues));

        public Task UpdateApplicationPropertiesAsync(Win32LoBApp app, Dictionary<string, ICollection<string>?> propertyNameAndValues)
            => Task.Run(() => Server.UpdateApplicationProperties(app, propertyNameAndValues));

        public Task UpdateAppRoleScopeTagIdsAsync(Win32LoBApp app, ICollection<string> selectedRoleScopeTagIds)
            => Task.Run(() => Server.UpdateAppRoleScopeTagIds(app, selectedRoleScopeTagIds));

        public Task UpdateDetectionAsync(Win32LoBApp targetApp, DetectionRule[] detectionRules) => Task.Run(() => Server.UpdateDetection(targetApp, detectionRules));

        public Task UpdateRequirementsAsync(Win32LoBApp targetApp, RequirementRule[] requirementRules) => Task.Run(() => Server.UpdateRequirements(targetApp, requirementRules));

        public Task PatchReturnCodesAsync(Win32LoBApp targetApp, Win32LobAppReturnCode[] returnCodes) => Task.Run(() => Server.PatchReturnCodes(targetApp, returnCodes));

        #endregion Applications

        #region Assignments

        public Task<MobileAppAssignment> AddAssignment(string appId, MobileAppAssignment assignment) => Task.Run(() => Server.AddAssignment(appId, assignment));

        public Task<List<MobileAppAssignment>> AddAssignment(string appId, MobileAppAssignmentCollection assignments) => Task.Run(() => Server.AddAssignment(appId, assignments));

        public Task<MobileAppAssignmentCollection> GetAssignmentCollection(string appId) => Server.GetAssignmentCollectionAsync(appId);

        public Task DeleteAssignment(string appId) => Task.Run(() => Server.DeleteAssignment(appId));

        public Task DeleteAssignment(string appId, string assignmentId) => Task.Run(() => Server.DeleteAssignment(appId, assignmentId));

        public Task RecreateAssignment(string applicationId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings)
            => Task.Run(() => Server.RecreateAssignment(applicationId, currentAssignment, desiredAssignmentSettings));

        public Task UpdateAssignmentInPlace(string appId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings)
            => Task.Run(() => Server.UpdateAssignmentInPlace(appId, currentAssignment, desiredAssignmentSettings));

        public Task UpdateAssignments(string appId, List<MobileAppAssignment> currentAssignments, List<MobileAppAssignment> desiredAssignments)
            => Task.Run(() => Server.UpdateAssignments(appId, currentAssignments, desiredAssignments));

        public Task UpdateAssignmentsInPlace(string appId, List<MobileAppAssignment> desiredAssignments)
            => Task.Run(() => Server.UpdateAssignmentsInPlace(appId, desiredAssignments));

        #endregion Assignments

        #region Categories

        public Task AssignAppCategoryAsync(string appId, string categoryId) => Task.Run(() => Server.AssignAppCategory(appId, categoryId));

        public Task AssignAppCategoryAsync(string appId, MobileAppCategory category, bool checkIfAlreadyAssigned)
            => Task.Run(() => Server.AssignAppCategory(appId, category, checkIfAlreadyAssigned));

        public Task UnassignAppCategoryAsync(string appId, MobileAppCategory category) => Task.Run(() => Server.UnassignAppCategory(appId, category));

        public Task<MobileAppCategory> CreateAppCategoryAsync(MobileAppCategory category) => Server.CreateAppCategoryAsync(category);

        public Task<MobileAppCategoryCollection?> GetAppCategories(string appId) => Task.Run(() => Server.GetAppCategories(appId));

        public async Task<MobileAppCategoryCollection?> GetAppCategoriesAsync(bool refresh = false)
        {
            if (refresh)
                await Server.RefreshAppCategoriesAsync().ConfigureAwait(false);
            return await Task.Run(() => Server.AppCategories).ConfigureAwait(false);
        }

        public Task<bool> IsAppCategoryAssignedAsync(string categoryId, string appId) => Task.Run(() => Server.IsAppCategoryAssigned(categoryId, appId));

        #endregion Categories

        #region Dependencies

        public string CreateDependencyPostBody(List<MobileAppDependency> relationships) => Server.CreateDependencyPostBody(relationships);

        public Task<MobileAppDependencyCollection> GetAppDependencies(string targetAppId) => Task.Run(() => Server.GetAppDependencies(targetAppId));

        public Task PostDependencyRelationshipAsync(string targetAppId, List<MobileAppDependency> relationships)
            => Task.Run(() => Server.PostDependencyRelationship(targetAppId, relationships));

        public Task PatchDependencyRelationshipAsync(string targetAppId, List<MobileAppDependency> relationships)
            => Task.Run(() => Server.PatchDependencyRelationship(targetAppId, relationships));

        public Task DeleteDependencyRelationshipAsync(string targetAppId) => Task.Run(() => Server.DeleteDependencyRelationship(targetAppId));

        public Task UpdateDependenciesAsync(string oldAppId, string newAppId) => Task.Run(() => Server.UpdateDependencies(oldAppId, newAppId));

        public Task UpdateChildDependenciesAsync(string oldAppId, string newAppId, List<MobileAppDependency> childRelationships)
            => Task.Run(() => Server.UpdateChildDependencies(oldAppId, newAppId, childRelationships));

        public Task UpdateParentDependenciesAsync(string oldAppId, string newAppId, List<MobileAppDependency> parentRelationships)
            => Task.Run(() => Server.UpdateParentDependencies(oldAppId, newAppId, parentRelationships));

        #endregion Dependencies

        #region Enrollment status pages

        public Task<DeviceEnrollmentConfiguration?> CreateEnrollmentStatusPageConfiguration(DeviceEnrollmentConfiguration enrollmentStatusPage)
            => Server.CreateEnrollmentStatusPageConfiguration(enrollmentStatusPage);

        public Task<List<DeviceEnrollmentConfiguration>> GetDeviceEnrollmentConfigurationsAsync() => Server.GetDeviceEnrollmentConfigurationsAsync();

        /// <summary>
        /// The profiles are read once per connection, and again on refresh.
        /// </summary>
        public async Task<List<DeviceEnrollmentConfiguration>?> GetEspProfiles(bool refresh = false)
        {
            if (refresh || Server.EspProfiles.Count == 0)
                await Server.RefreshEspProfilesAsync().ConfigureAwait(false);
            return Server.EspProfiles;
        }

        public async Task<List<DeviceEnrollmentConfiguration>> GetEspProfiles(string appId)
        {
            await GetEspProfiles(false).ConfigureAwait(false);
            var espIds = Server.GetCurrentAppEsp(appId);
            return Server.EspProfiles.Where(esp => espIds.Contains(esp.id)).ToList();
        }

        public async Task AddAppToEsp(string appId, string espId)
        {
            await GetEspProfiles(false).ConfigureAwait(false);
            await Server.AddAppToEspAsync(appId, espId).ConfigureAwait(false);
        }

        public async Task RemoveAppFromEsp(string appId, string espId)
        {
            await GetEspProfiles(false).ConfigureAwait(false);
            await Server.RemoveAppFromEsp(appId, espId).ConfigureAwait(false);
        }

        public Task UpdateEspSelectedMobileAppIdsAsync(string deviceEnrollmentConfigurationsId, List<string> selectedMobileAppIds)
            => Server.UpdateEspSelectedMobileAppIdsAsync(deviceEnrollmentConfigurationsId, selectedMobileAppIds);

        #endregion Enrollment status pages

        #region Groups, filters and role scope tags

        public Task<AzureGroup?> CreateSecurityGroup(AzureGroup group) => Task.Run(() => Server.CreateSecurityGroup(group));

        public Task<AzureGroupCollection?> GetSecurityGroupCollection(string? nextLink = null)
            => Task.Run(() => string.IsNullOrEmpty(nextLink) ? Server.GetSecurityGroupCollection() : Server.GetSecurityGroupCollection(nextLink));

        public Task<AzureGroupCollection?> SearchSecurityGroup(string partOfTheName, RequestFilter.FilterDisplayName.Operator stringOperator)
            => Task.Run(() => Server.SearchSecurityGroup(partOfTheName, stringOperator));

        public Task<List<AzureDirectoryObject>?> GetGroupMembers(string groupId) => Task.Run(() => Server.GetGroupMembers(groupId));

        public Task<string?> GetGroupName(string groupId, string defaultName) => Server.GetGroupNameAsync(groupId, defaultName);

        /// <summary>
        /// The first page of filters is read once per connection, and again on refresh.
        /// </summary>
        public async Task<AzureFilterObjectCollection?> GetFilterCollectionAsync(bool refresh = false)
        {
            var server = Server;
            if (refresh || _filters is null)
                _filters = await Task.Run(() => server.GetFilterCollection()).ConfigureAwait(false);
            return _filters;
        }

        public Task<AzureFilterObjectCollection?> GetFilterCollectionAsync(string nextLink) => Task.Run(() => Server.GetFilterCollection(nextLink));

        public Task<AzureFilterObject?> GetFilterByIdAsync(string filterId) => Task.Run(() => Server.GetFilterById(filterId));

        public Task<AzureFilterObjectCollection?> SearchFilterGroup(string partOfTheName)
            => Task.Run(() => Server.SearchFilterGroup(partOfTheName, RequestFilter.FilterDisplayName.Operator.Contains));

        public Task<RoleScopeTag> CreateRoleScopeTagAsync(RoleScopeTag roleScopeTag) => Server.CreateRoleScopeTagAsync(roleScopeTag);

        /// <summary>
        /// The tags are read once per connection, and again on refresh.
        /// </summary>
        public async Task<List<RoleScopeTag>> GetRoleScopeTagsAsync(bool refresh = false)
        {
            if (refresh || Server.RoleScopeTags.Count == 0)
                await Server.RefreshRoleScopeTagsAsync().ConfigureAwait(false);
            return Server.RoleScopeTags;
        }

        #endregion Groups, filters and role scope tags
    }
}
