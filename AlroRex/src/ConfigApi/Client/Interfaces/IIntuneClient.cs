/*
 * Declares the asynchronous Intune operations for one tenant: apps and their assignments,
 * categories, enrollment status pages, filters, security groups, role scope tags, detected apps,
 * install status and the registered Graph application. Every member except one overload of
 * GetRolesAsync takes the tenant Guid as its first argument. So the caller must resolve the tenant
 * before any call. Several reads come as pairs, with a Cached, useCache or refresh variant beside
 * a direct call. Several operations have one overload with a CancellationToken and one without.
 */
using TordeNia.ApplicationDiscovery;
using AlroRex.Settings;
using PelbeFen;
using TordeNia;
using TordeNia.Intune;
using CyraTia;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

public interface IIntuneClient
{
    /// <summary>
    /// Links an app to an enrollment status page by their string ids. RemoveAppFromEsp takes the
    /// same pair of ids.
    /// </summary>
    Task AddAppToEsp(System.Guid tenantId, string appId, string espId);
    Task AssignAppCategory(System.Guid tenantId, string appId, string categoryId);
    /// <summary>
    /// Defaults to ProductType.Unknown, so callers that omit the argument get every product type rather
    /// than none.
    /// </summary>
    Task<List<ManagedApp>> GetAllSupportedAppsWithDetectionStatus(System.Guid tenantId, Enums.ProductType productType = Enums.ProductType.Unknown, CancellationToken cancellationToken = default);
    /// <summary>
    /// This overload identifies the tenant by a TenantAuth value instead of the tenant Guid used by
    /// the next overload.
    /// </summary>
    Task<IEnumerable<string>> GetRolesAsync(TenantAuth tenantAuth);
    Task<IEnumerable<string>> GetRolesAsync(System.Guid tenantId);
    Task<MobileAppCategory> CreateAppCategoryAsync(System.Guid tenantId, MobileAppCategory category);
    Task DeleteApplication(System.Guid tenantId, string appId);
    /// <summary>
    /// This overload adds a CancellationToken, which the overload above lacks, so only this form
    /// lets the caller abandon the delete.
    /// </summary>
    Task DeleteApplication(System.Guid tenantId, string appId, CancellationToken cancellationToken);
    Task DeleteAssignment(System.Guid tenantId, string appId);
    Task DeleteAssignment(System.Guid tenantId, string appId, CancellationToken cancellationToken);
    Task ExtractAppContent(System.Guid tenantId, AppContentExtractionRequest extractionRequest);
    Task<List<PackageEncryptionInfo>> GetPackageEncryptionInfos(System.Guid tenantId);
    Task<MobileAppCategoryCollection> GetAppCategories(System.Guid tenantId, string appId);
    /// <summary>
    /// refresh defaults to false, so a caller must pass true to ask for a reload.
    /// </summary>
    Task<MobileAppCategoryCollection> GetAppCategoriesAsync(System.Guid tenantId, bool refresh = false);
    /// <summary>
    /// useCache has no default, so every caller must choose explicitly. This method returns an
    /// IEnumerable, while the Cached variant below returns a List.
    /// </summary>
    Task<IEnumerable<AppInstallationStatusItem>> GetAppInstallStatus(System.Guid tenantId, bool useCache, string tenantName = "", CancellationToken cancellationToken = default);
    Task<List<AppInstallationStatusItem>> GetCachedAppInstallStatus(System.Guid tenantId, bool useCache, CancellationToken cancellationToken = default);
    Task<Win32LoBApp> GetApplicationById(System.Guid tenantId, string appId);
    /// <summary>
    /// requestFilter is a caller-built filter string passed along with the request. Use
    /// GetCachedApplicationListAsync when a cached list is acceptable.
    /// </summary>
    Task<List<Win32LoBApp>> GetApplicationListAsync(System.Guid tenantId, string requestFilter, CancellationToken cancellationToken = default);
    Task<List<Win32LoBApp>> GetCachedApplicationListAsync(System.Guid tenantId, bool useCache, CancellationToken cancellationToken = default);
    Task<MobileAppAssignmentCollection> GetAssignmentCollection(System.Guid tenantId, string appId);
    Task<MobileAppAssignmentCollection> GetAssignmentCollection(System.Guid tenantId, string appId, CancellationToken cancellationToken);

    /// <summary>
    /// Gets the list of managed devices that detected an specific application, including aggregated information
    /// </summary>
    /// <param name="tenantId">The tenant identifier</param>
    /// <param name="id">The application id</param>
    /// <param name="cancellationToken"></param>
    /// <returns>List<ManagedDevice></returns>
    Task<List<ManagedDevice>> GetDetectedAppManagedDevicesAsync(System.Guid tenantId, string id, CancellationToken cancellationToken = default);
    /// <summary>
    /// productType defaults to Unknown, the same default as GetAllSupportedAppsWithDetectionStatus.
    /// </summary>
    Task<List<ManagedApp>> GetDetectedApps(System.Guid tenantId, bool useCache, Enums.ProductType productType = Enums.ProductType.Unknown, CancellationToken cancellationToken = default);
    /// <summary>
    /// Takes a List of ManagedApp, the same type that GetDetectedApps returns, so that result can
    /// be passed straight in.
    /// </summary>
    Task<List<DeviceAppInstance>> GetDeviceAppInstancesAsync(System.Guid tenantId, List<ManagedApp> managedApp, CancellationToken cancellationToken = default);
    /// <summary>
    /// The cached variant selects instances by application name and product type instead of by a
    /// list of ManagedApp.
    /// </summary>
    Task<List<DeviceAppInstance>> GetCachedDeviceInstancesAsync(System.Guid tenantId, string applicationName, Enums.ProductType productType = Enums.ProductType.Unknown, CancellationToken cancellationToken = default);
    /// <summary>
    /// This overload gets the profiles linked to one app. The overload below gets every profile and
    /// takes an optional refresh.
    /// </summary>
    Task<List<DeviceEnrollmentConfiguration>> GetEspProfiles(System.Guid tenantId, string appId);
    Task<List<DeviceEnrollmentConfiguration>> GetEspProfiles(System.Guid tenantId, bool refresh = false);
    Task<AzureFilterObject> GetFilterByIdAsync(System.Guid tenantId, string filterId);
    /// <summary>
    /// nextLink selects which page of filters to fetch. GetSecurityGroupCollection pages groups the
    /// same way.
    /// </summary>
    Task<AzureFilterObjectCollection> GetFilterCollection(System.Guid tenantId, string nextLink, bool refresh = false);
    Task<List<AzureDirectoryObject>> GetGroupMembers(System.Guid tenantId, string groupId);
    /// <summary>
    /// Takes a defaultName as well as the group id.
    /// </summary>
    Task<string> GetGroupName(System.Guid tenantId, string groupId, string defaultName);

    /// <summary>
    /// Retrieve registered client application, the one responsible for Intune authentication
    /// </summary>
    /// <param name="tenantId">The tenant ID</param>
    /// <returns></returns>
    Task<RegisteredApplication> GetRegisteredApplicationAsync(System.Guid tenantId);

    /// <summary>
    /// Retrieves the currently configured client secret credential the backend is using to authenticate against Graph
    /// </summary>
    /// <param name="tenantId"></param>
    /// <returns></returns>
    Task<PasswordCredential> GetConfiguredApplicationSecretCredentialAsync(System.Guid tenantId);

    /// <summary>
    /// Requests the Entra tenant ID value from Microsoft Graph.
    /// </summary>
    /// <param name="tenantId">The MELBEREN tenant to access Graph with.</param>
    /// <returns></returns>
    Task<string> GetEntraTenantIdAsync(System.Guid tenantId);
    Task<List<RoleScopeTag>> GetRoleScopeTags(System.Guid tenantId, bool refresh = false);
    Task<AzureGroupCollection> GetSecurityGroupCollection(System.Guid tenantId, string nextLink);
    Task RemoveAppFromEsp(System.Guid tenantId, string appId, string espId);
    Task<AzureFilterObjectCollection> SearchFilterGroup(System.Guid tenantId, string partOfTheName);
    /// <summary>
    /// stringOperator chooses how partOfTheName is compared with group display names.
    /// </summary>
    Task<AzureGroupCollection> SearchSecurityGroup(System.Guid tenantId, string partOfTheName, Intune.RequestFilter.FilterDisplayName.Operator stringOperator);
    Task UnassignAppCategory(System.Guid tenantId, string appId, MobileAppCategory category);
    /// <summary>
    /// Takes the current assignment and the desired settings, so the caller must read the current
    /// assignment first.
    /// </summary>
    Task UpdateAssignmentInPlace(System.Guid tenantId, string appId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings);
    /// <summary>
    /// The caller supplies both the current and the desired assignment lists, for example from
    /// GetAssignmentCollection.
    /// </summary>
    Task UpdateAssignments(System.Guid tenantId, string appId, List<MobileAppAssignment> currentAssignments, List<MobileAppAssignment> desiredAssignments);
}
