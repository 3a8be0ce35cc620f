/*
 * Declares the operations for managing Win32 line-of-business apps and related tenant objects.
 * Callers can connect with a secret, a certificate or a TenantAuth object. They can then read and
 * change apps, assignments, categories, dependencies, enrollment status pages, role scope tags,
 * groups, filters and devices. An IIntuneProxy is exposed read-only, and categories, ESP profiles
 * and role scope tags are held as properties next to matching Refresh methods. Many members have
 * both a blocking and a task-returning form.
 */
using System.Collections.Generic;
using System.Security.Claims;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using LanviNor;
using TordeNia.Intune;

namespace CyraTia
{
    public interface IIntuneServer
    {
        /// <summary>
        /// AppCategories, EspProfiles and RoleScopeTags have getters only, so callers cannot
        /// replace them through this interface; BaseUrl is the only settable property.
        /// </summary>
        MobileAppCategoryCollection AppCategories { get; }
        string BaseUrl { get; set; }
        List<DeviceEnrollmentConfiguration> EspProfiles { get; }
        IIntuneProxy IntuneProxy { get; }
        List<RoleScopeTag> RoleScopeTags { get; }

        void AddAppToEsp(string appId, string espId);
        Task AddAppToEspAsync(string appId, string espId);
        /// <summary>
        /// The single-assignment overload returns one assignment, while the collection overload
        /// returns a List instead.
        /// </summary>
        MobileAppAssignment AddAssignment(string appId, MobileAppAssignment assignment);
        List<MobileAppAssignment> AddAssignment(string appId, MobileAppAssignmentCollection assignments);
        void AssignAppCategory(string appId, MobileAppCategory category, bool checkIfAlreadyAssigned);
        void AssignAppCategory(string appId, string categoryId);
        /// <summary>
        /// Three ways to connect: a client secret, a certificate object, or a TenantAuth settings
        /// object; only the TenantAuth form has an async version.
        /// </summary>
        void Connect(string appId, string appSecret);
        void Connect(string appId, X509Certificate2 appCertificate);
        void Connect(TenantAuth tenantAuthSettings);
        /// <summary>
        /// These work like Connect but return the granted claims; the certificate variant here
        /// takes a thumbprint and a store name as strings rather than an X509Certificate2.
        /// </summary>
        IEnumerable<Claim> ConnectAndGetRoles(string appId, string appSecret);
        IEnumerable<Claim> ConnectAndGetRoles(string appId, string appCertificateThumbprint, string appCertificateStoreName);
        IEnumerable<Claim> ConnectAndGetRoles(TenantAuth tenantAuthSettings);
        Task ConnectAsync(TenantAuth tenantAuthSettings);
        List<MobileAppCategory> CopyAppCategories(MobileAppCategoryCollection sourceCategories, string destinationAppId, bool checkIfAlreadyAssigned);
        List<MobileAppAssignment> CopyAssignments(string sourceAppId, string targetAppId);
        MobileAppCategory CreateAppCategory(MobileAppCategory category);
        MobileAppCategory CreateAppCategory(string categoryName);
        Task<MobileAppCategory> CreateAppCategoryAsync(MobileAppCategory category);
        Task<MobileAppCategory> CreateAppCategoryAsync(string categoryName);
        Win32LoBApp CreateApplication(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp);
        /// <summary>
        /// Turns a list of dependency relationships into a single string for use as a POST body.
        /// </summary>
        string CreateDependencyPostBody(List<MobileAppDependency> relationships);
        Task<DeviceEnrollmentConfiguration> CreateEnrollmentStatusPageConfiguration(DeviceEnrollmentConfiguration enrollmentStatusPage);
        Task<RoleScopeTag> CreateRoleScopeTagAsync(RoleScopeTag roleScopeTag);
        AzureGroup CreateSecurityGroup(AzureGroup group);
        void DeleteAppCategory(string categoryId);
        void DeleteApplication(string appId);
        /// <summary>
        /// Takes a list of app IDs and returns a BatchResultCollection, unlike DeleteApplication,
        /// which takes one ID and returns nothing.
        /// </summary>
        Task<BatchResultCollection> DeleteApplicationAsBatchAsync(List<string> appIDCollection);
        /// <summary>
        /// One overload takes only the app ID; the other also names a single assignment ID.
        /// </summary>
        void DeleteAssignment(string appId);
        void DeleteAssignment(string appId, string assignmentId);
        void DeleteDependencyRelationship(string targetAppId);
        /// <summary>
        /// The key and initialization vector are passed as strings, together with the output folder
        /// path.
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
        /// maxItems defaults to 20 when omitted, and the filter is accepted through the
        /// IRequestFilter interface.
        /// </summary>
        Task<List<Win32LoBApp>> GetApplicationListAsync(IRequestFilter requestFilter, int maxItems = 20);
        string GetApplicationURLById(string appId);
        MobileAppAssignmentCollection GetAssignmentCollection(string appId);
        Task<MobileAppAssignmentCollection> GetAssignmentCollectionAsync(string appId);
        Task<Dictionary<string, int>> GetComputerCountAsync();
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
        /// GetFilterCollection and GetSecurityGroupCollection each have an overload that takes a
        /// nextLink string, besides the parameterless one.
        /// </summary>
        AzureFilterObjectCollection GetFilterCollection(string nextLink);
        List<AzureDirectoryObject> GetGroupMembers(string groupId);
        string GetGroupName(string groupId);
        /// <summary>
        /// The defaultName overloads take a fallback name as a second string, and each group-name
        /// lookup also has an async form.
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
        /// This overload takes an int maxReturned, while the other takes no limit argument.
        /// </summary>
        Task<List<string>> GetManagedDeviceIdsAsync(int maxReturned);
        MobileAppContentFile GetMobileAppContentFile(string appId);
        string GetNotes(string appId);
        Task<RegisteredApplication> GetRegisteredApplicationAsync();
        Task<List<RoleScopeTag>> GetRoleScopeTagsAsync();
        /// <summary>
        /// This overload is keyed by app ID and returns a RoleScopeTagCollection;
        /// refreshRoleScopeTags defaults to false.
        /// </summary>
        Task<RoleScopeTagCollection> GetRoleScopeTagsAsync(string appId, bool refreshRoleScopeTags = false);
        AzureGroupCollection GetSecurityGroupCollection();
        AzureGroupCollection GetSecurityGroupCollection(string nextLink);
        /// <summary>
        /// Category checks accept either the category object or its ID string, with the app ID as
        /// the second argument.
        /// </summary>
        bool IsAppCategoryAssigned(MobileAppCategory category, string appId);
        bool IsAppCategoryAssigned(string categoryId, string appId);
        void PatchDependencyRelationship(string targetAppId, List<MobileAppDependency> relationships);
        void PatchReturnCodes(Win32LoBApp targetApp, Win32LobAppReturnCode[] returnCodes);
        void PostDependencyRelationship(string targetAppId, List<MobileAppDependency> relationships);
        /// <summary>
        /// RecreateAssignment and UpdateAssignmentInPlace take the same arguments: the app ID, the
        /// current assignment and the desired settings.
        /// </summary>
        void RecreateAssignment(string applicationId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings);
        void RefreshAppCategories();
        Task RefreshAppCategoriesAsync();
        Task RefreshEspProfilesAsync();
        Task RefreshRoleScopeTagsAsync();
        Task RemoveAppFromEsp(string appId, string espId);
        /// <summary>
        /// Both search methods take a name fragment and an operator from
        /// RequestFilter.FilterDisplayName.
        /// </summary>
        AzureFilterObjectCollection SearchFilterGroup(string partOfTheName, RequestFilter.FilterDisplayName.Operator stringOperator);
        AzureGroupCollection SearchSecurityGroup(string partOfTheName, RequestFilter.FilterDisplayName.Operator stringOperator);
        void SetApplicationContent(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp);
        void UnassignAppCategory(string appId, MobileAppCategory category);
        void UpdateApplicationIcon(Win32LoBApp app, MimeContent iconBytes);
        /// <summary>
        /// In one overload each property name maps to a single string value; in the other it maps
        /// to a collection of strings.
        /// </summary>
        void UpdateApplicationProperties(Win32LoBApp app, Dictionary<string, System.Collections.Generic.ICollection<string>> propertyNameAndValues);
        void UpdateApplicationProperties(Win32LoBApp app, Dictionary<string, string> propertyNameAndValues);
        void UpdateAppRoleScopeTagIds(Win32LoBApp app, System.Collections.Generic.ICollection<string> selectedRoleScopeTagIds);
        void UpdateAssignmentInPlace(string appId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings);
        /// <summary>
        /// Takes the current and the desired assignment lists for one app together.
        /// </summary>
        void UpdateAssignments(string appId, List<MobileAppAssignment> currentAssignments, List<MobileAppAssignment> desiredAssignments);
        /// <summary>
        /// Dependency updates take an old and a new app ID, and the child and parent variants also
        /// take a relationship list.
        /// </summary>
        void UpdateChildDependencies(string oldAppId, string newAppId, List<MobileAppDependency> childRelationships);
        void UpdateDependencies(string oldAppId, string newAppId);
        void UpdateDetection(Win32LoBApp targetApp, DetectionRule[] detectionRules);
        void UpdateEspSelectedMobileAppIds(string deviceEnrollmentConfigurationsId, List<string> selectedMobileAppIds);
        void UpdateParentDependencies(string oldAppId, string newAppId, List<MobileAppDependency> parentRelationships);
        void UpdateRequirements(Win32LoBApp targetApp, RequirementRule[] requirementRules);
    }
}
