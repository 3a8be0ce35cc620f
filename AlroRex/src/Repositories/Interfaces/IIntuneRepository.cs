/*
 * Declares the asynchronous contract for managing Intune Win32 line-of-business apps and related
 * tenant objects. It covers creating, reading, updating and deleting apps and their content,
 * assignments, categories, dependencies, detection, requirement and return-code rules, role scope
 * tags, enrollment status page profiles, filters and security groups. Every member returns a Task
 * except CreateDependencyPostBody, GetPackageEncryptionInfos and GetEntraTenantId, which are
 * synchronous. Apps are addressed by string IDs. Several reads return nullable results, so callers
 * must handle null as well as empty.
 */
using TordeNia.Intune;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading.Tasks;
using CyraTia;

namespace AlroRex.Repositories.Interfaces
{
	public interface IIntuneRepository
	{
		Task AddAppToEsp(string appId, string espId);
		/// <summary>
		/// One overload adds a single assignment and returns it. The other takes a
		/// MobileAppAssignmentCollection and returns a List, so several assignments for one app go
		/// through one call.
		/// </summary>
		Task<MobileAppAssignment> AddAssignment(string appId, MobileAppAssignment assignment);
		Task<List<MobileAppAssignment>> AddAssignment(string appId, MobileAppAssignmentCollection assignments);
		Task AssignAppCategoryAsync(string appId, string categoryId);
		/// <summary>
		/// This overload takes the category object instead of its ID, plus a checkIfAlreadyAssigned
		/// flag. IsAppCategoryAssignedAsync below takes categoryId first and appId second, the
		/// reverse of the order used here.
		/// </summary>
		Task AssignAppCategoryAsync(string appId, MobileAppCategory category, bool checkIfAlreadyAssigned);
		Task<IEnumerable<string>> Connect(Guid tenantId); // json collection of stings that indicate the roles
		/// <summary>
		/// Unlike Connect, which takes a tenant Guid and returns a non-nullable sequence, this
		/// takes a TenantAuth and may return null. Callers must tell null apart from an empty
		/// sequence.
		/// </summary>
		Task<IEnumerable<string>?> GetRolesAsync(TenantAuth tenantAuth);
		Task<MobileAppCategory> CreateAppCategoryAsync(MobileAppCategory category);
		Task<Win32LoBApp> CreateApplicationAsync(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp);
		/// <summary>
		/// Synchronous, and returns a string rather than sending anything. It takes the same
		/// List&lt;MobileAppDependency&gt; shape as the Post and Patch dependency methods.
		/// </summary>
		string CreateDependencyPostBody(List<MobileAppDependency> relationships);
		Task<DeviceEnrollmentConfiguration?> CreateEnrollmentStatusPageConfiguration(DeviceEnrollmentConfiguration enrollmentStatusPage);
		Task<RoleScopeTag> CreateRoleScopeTagAsync(RoleScopeTag roleScopeTag);
		Task<AzureGroup?> CreateSecurityGroup(AzureGroup group);
		Task DeleteApplication(string appId);
		/// <summary>
		/// The batch delete takes a list of app IDs and returns a BatchResultCollection, while the
		/// single-ID DeleteApplication returns only a Task.
		/// </summary>
		Task<BatchResultCollection> DeleteApplicationAsBatchAsync(List<string> appIDCollection);
		Task DeleteAssignment(string appId);
		/// <summary>
		/// The single-argument overload names no assignment ID; this overload names one assignment
		/// of the app.
		/// </summary>
		Task DeleteAssignment(string appId, string assignmentId);
		Task DeleteDependencyRelationshipAsync(string targetAppId);
		Task ExtractAppContentAsync(AppContentExtractionRequest extractionRequest);
		List<PackageEncryptionInfo> GetPackageEncryptionInfos(Guid tenantId);
		Task<MobileAppCategoryCollection?> GetAppCategories(string appId);
		/// <summary>
		/// GetAppCategories takes an app ID, while this overload takes only a refresh flag
		/// defaulting to false. Both may return null.
		/// </summary>
		Task<MobileAppCategoryCollection?> GetAppCategoriesAsync(bool refresh = false);
		Task<int> GetAppCount();
		Task<MobileAppDependencyCollection> GetAppDependencies(string targetAppId);
		Task<Win32LoBApp> GetApplicationByIdAsync(string appId);
		/// <summary>
		/// Batch counterpart of GetApplicationByIdAsync that takes a list of IDs and returns a list
		/// of apps.
		/// </summary>
		Task<List<Win32LoBApp>> GetApplicationsByIdsAsBatchAsync(List<string> appIds);
		string GetEntraTenantId();
		Task<List<Win32LoBApp>> GetApplicationListAsync(string requestFilter);
		Task<MobileAppAssignmentCollection> GetAssignmentCollection(string appId);
		Task<Dictionary<string, int>> GetComputerCount();
		Task<List<DeviceEnrollmentConfiguration>> GetDeviceEnrollmentConfigurationsAsync();
		Task<List<DeviceEnrollmentConfiguration>?> GetEspProfiles(bool refresh = false);
		/// <summary>
		/// A call with no argument binds to the bool overload, which returns a nullable list.
		/// Passing an app ID binds here and returns a non-nullable list.
		/// </summary>
		Task<List<DeviceEnrollmentConfiguration>> GetEspProfiles(string appId);
		Task<string?> GetFileManifestAsync(string appId);
		Task<AzureFilterObject?> GetFilterByIdAsync(string filterId);
		Task<AzureFilterObjectCollection?> GetFilterCollectionAsync(bool refresh = false);
		/// <summary>
		/// A call with no argument binds to the refresh overload; a string argument binds to this
		/// nextLink overload.
		/// </summary>
		Task<AzureFilterObjectCollection?> GetFilterCollectionAsync(string nextLink);
		Task<List<AzureDirectoryObject>?> GetGroupMembers(string groupId);
		/// <summary>
		/// Takes a fallback defaultName, yet the return type is still nullable.
		/// </summary>
		Task<string?> GetGroupName(string groupId, string defaultName);
		Task<AlroRex.Intune.Interfaces.IIntuneProxy> GetIntuneProxyAsync();
		Task<int> GetLatestContentVersion(string appId);
		Task<MobileAppContentFile> GetMobileAppContentFile(string appId);
		Task<RegisteredApplication?> GetRegisteredApplication();
		Task<PasswordCredential?> GetConfiguredApplicationSecretCredential();
		Task<List<RoleScopeTag>> GetRoleScopeTagsAsync(bool refresh = false);
		/// <summary>
		/// nextLink defaults to null, so a bare call passes no link.
		/// </summary>
		Task<AzureGroupCollection?> GetSecurityGroupCollection(string? nextLink = null);
		Task<bool> IsAppCategoryAssignedAsync(string categoryId, string appId);
		Task PatchDependencyRelationshipAsync(string targetAppId, List<MobileAppDependency> relationships);
		Task PatchReturnCodesAsync(Win32LoBApp targetApp, Win32LobAppReturnCode[] returnCodes);
		Task PostDependencyRelationshipAsync(string targetAppId, List<MobileAppDependency> relationships);
		/// <summary>
		/// Shares its parameter shape with UpdateAssignmentInPlace below; the two differ only in
		/// name.
		/// </summary>
		Task RecreateAssignment(string applicationId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings);
		Task RemoveAppFromEsp(string appId, string espId);
		Task<AzureFilterObjectCollection?> SearchFilterGroup(string partOfTheName);
		Task<AzureGroupCollection?> SearchSecurityGroup(string partOfTheName, AlroRex.Intune.RequestFilter.FilterDisplayName.Operator stringOperator);
		Task SetApplicationContentAsync(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp);
		Task UnassignAppCategoryAsync(string appId, MobileAppCategory category);
		Task UpdateApplicationIconAsync(Win32LoBApp app, MimeContent iconBytes);
		Task UpdateApplicationPropertiesAsync(Win32LoBApp app, Dictionary<string, string> propertyNameAndValues);
		/// <summary>
		/// The first overload maps each property name to one string. This one maps it to a nullable
		/// collection of strings.
		/// </summary>
		Task UpdateApplicationPropertiesAsync(Win32LoBApp app, Dictionary<string, ICollection<string>?> propertyNameAndValues);
		Task UpdateAppRoleScopeTagIdsAsync(Win32LoBApp app, ICollection<string> selectedRoleScopeTagIds);
		Task UpdateAssignmentInPlace(string appId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings);
		Task UpdateAssignments(string appId, List<MobileAppAssignment> currentAssignments, List<MobileAppAssignment> desiredAssignments);
		/// <summary>
		/// UpdateAssignments takes both current and desired lists, whereas this overload takes only
		/// the desired list.
		/// </summary>
		Task UpdateAssignmentsInPlace(string appId, List<MobileAppAssignment> desiredAssignments);
		Task UpdateChildDependenciesAsync(string oldAppId, string newAppId, List<MobileAppDependency> childRelationships);
		/// <summary>
		/// Takes only the old and new app IDs. The child and parent variants also take the
		/// relationship list to apply.
		/// </summary>
		Task UpdateDependenciesAsync(string oldAppId, string newAppId);
		Task UpdateDetectionAsync(Win32LoBApp targetApp, DetectionRule[] detectionRules);
		Task UpdateEspSelectedMobileAppIdsAsync(string deviceEnrollmentConfigurationsId, List<string> selectedMobileAppIds);
		Task UpdateParentDependenciesAsync(string oldAppId, string newAppId, List<MobileAppDependency> parentRelationships);
		Task UpdateRequirementsAsync(Win32LoBApp targetApp, RequirementRule[] requirementRules);
	}
}
