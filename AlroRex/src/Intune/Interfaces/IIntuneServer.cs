/*
 * Declares the operations an Intune server object offers over apps, assignments, categories,
 * dependencies, enrollment status pages, groups, filters, devices and role scope tags. Many
 * operations come as a blocking call plus a Task-returning Async form. Several lookups have
 * overloads for a fallback value, a paging link or a result cap. IntuneServerBuilder calls a
 * ConnectAndGetRoles with the same TenantAuth parameter on the IntuneServer it builds.
 */
using System.Collections.Generic;
using System.Security.Claims;
using System.Threading.Tasks;
using TordeNia.Intune;
using CyraTia;

namespace AlroRex.Intune.Interfaces
{
    public interface IIntuneServer
    {
        /// <summary>
        /// AppCategories, EspProfiles and RoleScopeTags have no setters. The only members named for
        /// refreshing them are RefreshAppCategories/RefreshAppCategoriesAsync,
        /// RefreshEspProfilesAsync and RefreshRoleScopeTagsAsync.
        /// </summary>
        MobileAppCategoryCollection AppCategories { get; }
        /// <summary>
        /// BaseUrl is the one property callers can set.
        /// </summary>
        string BaseUrl { get; set; }

        List<DeviceEnrollmentConfiguration> EspProfiles { get; }
        IIntuneProxy IntuneProxy { get; }
        List<RoleScopeTag> RoleScopeTags { get; }

        void AddAppToEsp(string appId, string espId);
        Task AddAppToEspAsync(string appId, string espId);

        /// <summary>
        /// The single overload returns the one assignment it was given back as a
        /// MobileAppAssignment. The collection overload returns a List of them.
        /// </summary>
        MobileAppAssignment AddAssignment(string appId, MobileAppAssignment assignment);
        List<MobileAppAssignment> AddAssignment(string appId, MobileAppAssignmentCollection assignments);

        /// <summary>
        /// One overload takes a category object plus a flag for checking an existing assignment.
        /// The other takes only the category id.
        /// </summary>
        void AssignAppCategory(string appId, MobileAppCategory category, bool checkIfAlreadyAssigned);
        void AssignAppCategory(string appId, string categoryId);

        /// <summary>
        /// Takes TenantAuth and returns the caller's role claims. The builder calls it only when
        /// connect is true.
        /// </summary>
        IEnumerable<Claim> ConnectAndGetRoles(TenantAuth tenantAuthSettings);

        List<MobileAppCategory> CopyAppCategories(MobileAppCategoryCollection sourceCategories, string destinationAppId, bool checkIfAlreadyAssigned);
        /// <summary>
        /// Copies between two app ids. The category copy instead takes the source collection itself
        /// plus a destination id.
        /// </summary>
        List<MobileAppAssignment> CopyAssignments(string sourceAppId, string targetAppId);

        MobileAppCategory CreateAppCategory(MobileAppCategory category);
        MobileAppCategory CreateAppCategory(string categoryName);
        Task<MobileAppCategory> CreateAppCategoryAsync(MobileAppCategory category);
        Task<MobileAppCategory> CreateAppCategoryAsync(string categoryName);

        /// <summary>
        /// CreateApplication and SetApplicationContent take the same three inputs: the .intunewin
        /// path, its IntuneWinInfo and the app. Only CreateApplication returns a Win32LoBApp.
        /// </summary>
        Win32LoBApp CreateApplication(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp);

        /// <summary>
        /// Returns the request body as a string. PostDependencyRelationship and
        /// PatchDependencyRelationship take the relationship list directly.
        /// </summary>
        string CreateDependencyPostBody(List<MobileAppDependency> relationships);
        Task<DeviceEnrollmentConfiguration> CreateEnrollmentStatusPageConfiguration(DeviceEnrollmentConfiguration enrollmentStatusPage);
        Task<RoleScopeTag> CreateRoleScopeTagAsync(RoleScopeTag roleScopeTag);
        AzureGroup CreateSecurityGroup(AzureGroup group);

        void DeleteAppCategory(string categoryId);
        void DeleteApplication(string appId);
        /// <summary>
        /// Takes many app ids at once and reports per-item outcomes in a BatchResultCollection,
        /// unlike the single-id DeleteApplication.
        /// </summary>
        Task<BatchResultCollection> DeleteApplicationAsBatchAsync(List<string> appIDCollection);
        /// <summary>
        /// Without an assignment id, only the app id is given. With one, a single assignment is
        /// targeted.
        /// </summary>
        void DeleteAssignment(string appId);
        void DeleteAssignment(string appId, string assignmentId);
        void DeleteDependencyRelationship(string targetAppId);

        /// <summary>
        /// The content key and initialization vector are passed as strings, along with the folder
        /// to write into.
        /// </summary>
        void ExtractAppContent(string appId, string encryptionKey, string initializationVector, string outputFolder);

        MobileAppCategoryCollection GetAppCategories(string appId);
        Task<List<MobileAppCategoryCollection>> GetAppCategoriesAsync(List<Win32LoBApp> applicationList);
        Task<int> GetAppCount();
        MobileAppDependencyCollection GetAppDependencies(string targetAppId);
        Task<List<MobileAppExtendedInfo>> GetAppExtendedInfoAsync(List<Win32LoBApp> applicationList);

        Win32LoBApp GetApplicationById(string appId);
        Task<Win32LoBApp> GetApplicationByIdAsync(string appId);
        /// <summary>
        /// maxItems defaults to 20 when omitted.
        /// </summary>
        Task<List<Win32LoBApp>> GetApplicationListAsync(IRequestFilter requestFilter, int maxItems = 20);
        string GetApplicationURLById(string appId);
        MobileAppAssignmentCollection GetAssignmentCollection(string appId);
        Task<MobileAppAssignmentCollection> GetAssignmentCollectionAsync(string appId);

        List<string> GetCurrentAppEsp(string id);

        Task<List<ManagedDevice>> GetDetectedAppManagedDevicesAsync(string id);
        Task<List<DetectedApp>> GetDetectedAppsAsync();
        Task<List<DeviceEnrollmentConfiguration>> GetDeviceEnrollmentConfigurationsAsync();
        Task<IEnumerable<AppInventoryRowDataItem>> GetDevicesByAppInventory(bool useCache);
        Task<List<DeviceEnrollmentConfiguration>> GetEnrollmentStatusPageConfigurationsAsync();

        string GetFileManifest(string appId);
        AzureFilterObject GetFilterById(string filterId);
        AzureFilterObjectCollection GetFilterCollection();
        /// <summary>
        /// The nextLink overloads continue a paged listing from the link a previous page returned.
        /// </summary>
        AzureFilterObjectCollection GetFilterCollection(string nextLink);
        List<AzureDirectoryObject> GetGroupMembers(string groupId);
        string GetGroupName(string groupId);
        /// <summary>
        /// The defaultName overloads take a name to use as the fallback.
        /// </summary>
        string GetGroupName(string groupId, string defaultName);
        Task<string> GetGroupNameAsync(string groupId);
        Task<string> GetGroupNameAsync(string groupId, string defaultName);

        Task<List<MobileAppInstallSummary>> GetInstallSummariesAsync(List<Win32LoBApp> applicationList);
        MobileAppInstallSummary GetInstallSummary(string appId);

        int GetLatestContentVersion(string appId);

        Task<List<DetectedApp>> GetManagedDeviceDetectedAppsAsync(List<string> deviceIDCollection);
        Task<List<string>> GetManagedDeviceIdsAsync();
        /// <summary>
        /// The maxReturned overload caps the number of ids, and the parameterless one sets no cap.
        /// </summary>
        Task<List<string>> GetManagedDeviceIdsAsync(int maxReturned);
        MobileAppContentFile GetMobileAppContentFile(string appId);

        string GetNotes(string appId);

        Task<RegisteredApplication> GetRegisteredApplicationAsync();
        Task<List<RoleScopeTag>> GetRoleScopeTagsAsync();
        /// <summary>
        /// refreshRoleScopeTags defaults to false.
        /// </summary>
        Task<RoleScopeTagCollection> GetRoleScopeTagsAsync(string appId, bool refreshRoleScopeTags = false);

        AzureGroupCollection GetSecurityGroupCollection();
        AzureGroupCollection GetSecurityGroupCollection(string nextLink);

        bool IsAppCategoryAssigned(MobileAppCategory category, string appId);
        bool IsAppCategoryAssigned(string categoryId, string appId);

        void PatchDependencyRelationship(string targetAppId, List<MobileAppDependency> relationships);
        void PatchReturnCodes(Win32LoBApp targetApp, Win32LobAppReturnCode[] returnCodes);
        void PostDependencyRelationship(string targetAppId, List<MobileAppDependency> relationships);

        /// <summary>
        /// RecreateAssignment and UpdateAssignmentInPlace take the same three arguments: app id,
        /// current assignment and desired settings. UpdateAssignments works on whole lists.
        /// </summary>
        void RecreateAssignment(string applicationId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings);
        void RefreshAppCategories();
        Task RefreshAppCategoriesAsync();
        Task RefreshEspProfilesAsync();
        Task RefreshRoleScopeTagsAsync();
        Task RemoveAppFromEsp(string appId, string espId);
        /// <summary>
        /// Both searches match partOfTheName against display names using the given operator.
        /// </summary>
        AzureFilterObjectCollection SearchFilterGroup(string partOfTheName, RequestFilter.FilterDisplayName.Operator stringOperator);
        AzureGroupCollection SearchSecurityGroup(string partOfTheName, RequestFilter.FilterDisplayName.Operator stringOperator);
        void SetApplicationContent(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp);

        void UnassignAppCategory(string appId, MobileAppCategory category);

        void UpdateApplicationIcon(Win32LoBApp app, MimeContent iconBytes);
        /// <summary>
        /// The overloads differ only in dictionary value type: a single string, or a collection of
        /// strings per property name.
        /// </summary>
        void UpdateApplicationProperties(Win32LoBApp app, Dictionary<string, System.Collections.Generic.ICollection<string>> propertyNameAndValues);
        void UpdateApplicationProperties(Win32LoBApp app, Dictionary<string, string> propertyNameAndValues);
        void UpdateAppRoleScopeTagIds(Win32LoBApp app, ICollection<string> selectedRoleScopeTagIds);
        void UpdateAssignmentInPlace(string appId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings);
        void UpdateAssignments(string appId, List<MobileAppAssignment> currentAssignments, List<MobileAppAssignment> desiredAssignments);

        /// <summary>
        /// UpdateChildDependencies and UpdateParentDependencies take the relationship list
        /// explicitly. UpdateDependencies takes only the old and new ids.
        /// </summary>
        void UpdateChildDependencies(string oldAppId, string newAppId, List<MobileAppDependency> childRelationships);
        void UpdateDependencies(string oldAppId, string newAppId);
        void UpdateDetection(Win32LoBApp targetApp, DetectionRule[] detectionRules);
        void UpdateEspSelectedMobileAppIds(string deviceEnrollmentConfigurationsId, List<string> selectedMobileAppIds);
        void UpdateParentDependencies(string oldAppId, string newAppId, List<MobileAppDependency> parentRelationships);
        void UpdateRequirements(Win32LoBApp targetApp, RequirementRule[] requirementRules);
    }
}
