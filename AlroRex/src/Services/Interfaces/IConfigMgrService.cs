using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.ConfigMgr;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigMgr;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Facade over the Configuration Manager SMS provider. It covers applications, deployment
    /// types, categories, console folders, security scopes, distribution and update products. Many
    /// operations come in both a synchronous and an async form, and each form returns the same
    /// shape.
    /// </summary>
    public interface IConfigMgrService
    {
        /// <summary>
        /// Property to expose security scopes without the caller holding a reference to SMS console
        /// </summary>
        List<SmsSecuredCategory> SecurityScopes { get; }

        /// <summary>
        /// The parameterless overload takes no provider or credentials. Use the overload below to
        /// supply them explicitly.
        /// </summary>
        void EnsureConnection();
        /// <summary>
        /// The provider name, user name and password are passed as plain strings.
        /// </summary>
        void EnsureConnection(string smsProvider, string username, string password);
        /// <summary>
        /// Returns site information as a ConfigMgrSite object.
        /// </summary>
        ConfigMgrSite GetConfigMgrSiteInfo();
        /// <summary>
        /// The site scope id is returned as a string, the same form the scopeId parameters take
        /// elsewhere in this interface.
        /// </summary>
        string GetSiteScopeId();

        /// <summary>
        /// Async read of distribution point groups. The result is the same type that
        /// DistributePackageToDPGroup takes by ref.
        /// </summary>
        Task<List<SmsDistributionPointGroup>> GetSmsDistributionPointGroupsAsync();

        /// <summary>
        /// Loads security scopes locally.
        /// Microsoft : https://learn.microsoft.com/en-us/mem/configmgr/core/understand/scopes-and-security-roles
        /// Security Scopes allow you to define which objects users in a particular role can view and access in the Configuration Manager console.
        /// Security scopes provide a flexible and secure method of delegating administrative authority in Configuration Manager to other users.
        /// </summary>
        Task<List<SmsSecuredCategory>> GetSecurityScopesAsync();

        /// <summary>
        /// Gets a collection of admin categories. VELVEREN's source of truth.
        /// </summary>
        Task<List<SmsCategory>> GetAdminCategoriesAsync();

        /// <summary>
        /// Creates a new admin category. VELVEREN's source of truth.
        /// </summary>
        SmsCategory CreateAdminCategory(string categoryName);

        /// <summary>
        /// Gets a collection of user categories. VELVEREN's source of truth.
        /// </summary>
        Task<List<SmsCategory>> GetUserCategoriesAsync();

        /// <summary>
        /// Creates a new user category. VELVEREN's source of truth.
        /// </summary>
        SmsCategory CreateUserCategory(string categoryName);

        /// <summary>
        /// collectionId defaults to an empty string, not null.
        /// </summary>
        Task<List<ConfigMgrCollection>> GetConfigMgrDeviceCollectionsAsync(string collectionId = "");

        /// <summary>
        /// Gets an applications list from the SMS provider
        /// </summary>
        List<SmsApplicationDTO> GetApplicationDTOs();

        /// <summary>
        /// Gets a boolean indicator to verify if the provided model name exists as an Application
        /// in the SMS provider
        /// </summary>
        bool GetApplicationExistsByModelName(string modelName);

        /// <summary>
        /// Retrieves the sms application based on model name
        /// </summary>
        Task<List<SmsContent>> GetApplicationContentsFromModelNameAsync(string modelName);

        /// <summary>
        /// Deletes an application in the sms provider based on sms model name
        /// </summary>
        void DeleteApplication(string modelName, bool deleteContent = true);

        /// <summary>
        /// Deletes an application in the sms provider based on scope id and name id
        /// </summary>
        void DeleteApplication(string scopeId, string nameId, bool deleteContent = true);

        /// <summary>
        /// Deletes all deployments of an application in an sms provider
        /// </summary>
        /// <returns>Number of deployments removed</returns>
        int DeleteDeployments(string modelName);

        /// <summary>
        /// Loads a list of folders and their child folders from the console tree
        /// </summary>
        Task<List<SmsConsoleFolder>> GetConsoleFolderStructureAsync(int rootFolderId = 0);

        /// <summary>
        /// Creates a new folder under the root application object
        /// </summary>
        /// <param name="folderPath">Relative path under root application node (e.g., @"\RallaTix\ThirdParty\Web Browsers")</param>
        Task<int> CreateNewFolder(string folderPath);

        /// <summary>
        /// Gets a list of products from the update repository
        /// </summary>
        Task<List<SmsUpdateCategoryInstance>> GetUpdateCategoriesAsync(string productName);

        /// <summary>
        /// Disables/Enables a product from the SMS software update repository
        /// </summary>
        void SetProductState(string uniqueId, bool enabled);

        /// <summary>
        /// Gets a list of packages
        /// </summary>
        /// <param name="sourcePath">The content source to check against</param>
        Task<List<SmsSoftwareUpdatesPackage>> GetConflictingDeploymentPackagesAsync(string sourcePath);

        /// <summary>
        /// Configured and connected are separate checks. Settings can exist while no live
        /// connection does.
        /// </summary>
        bool IsConfigured();

        /// <summary>
        /// Use this together with IsConfigured before provider calls, since the two states can
        /// differ.
        /// </summary>
        bool IsConnected();

        /// <summary>
        /// Reloads security scopes from the SMS provider.
        /// Called after a user-specified resource-creating operation (CreateSecurityScope) so
        /// the next GetSecurityScopeByName() in this scope returns the newly created scope
        /// without requiring callers to reconstruct the service.
        /// </summary>
        void RefreshSecurityScopes();

        /// <summary>
        /// Removes an sms object from an sms security scope
        /// </summary>
        void RemoveObjectScope(string scopeId, string objectKey, ConfigMgrObjectType objectType);

        /// <summary>
        /// Updates the sms security scopes for an sms application
        /// </summary>
        void UpdateSecurityScopes(string packageID, List<string> sccmAppRoleScopeTagIds, bool enforceScopes);

        /// <summary>
        /// Adds an sms object to an sms security scope
        /// </summary>
        void AddObjectToSecurityScope(string scopeId, string objectKey, ConfigMgrObjectType objectType);

        /// <summary>
        /// Creating a scope does not refresh SecurityScopes by itself. Call RefreshSecurityScopes
        /// before looking the new scope up with GetSecurityScopeByName.
        /// </summary>
        SmsSecuredCategory CreateSecurityScope(string scopeName, string scopeDescription);

        /// <summary>
        /// Scopes are deleted by their id string, not by their name.
        /// </summary>
        void DeleteSecurityScope(string scopeId);

        /// <summary>
        /// Looks a scope up by its category id. GetSecurityScopeByName below looks it up by name.
        /// </summary>
        SmsSecuredCategory GetSecurityScope(string categoryId);

        /// <summary>
        /// A name lookup only sees scopes that were loaded before the last refresh.
        /// </summary>
        SmsSecuredCategory GetSecurityScopeByName(string categoryName);

        /// <summary>
        /// Finds the scopes an object belongs to, given its key and ConfigMgrObjectType. The
        /// overload below takes an application wrapper instead.
        /// </summary>
        List<SmsSecuredCategory> GetSecurityScopeMemberships(string objectKey, ConfigMgrObjectType objectType);

        /// <summary>
        /// Overload for callers that already hold an AppManWrapper.
        /// </summary>
        List<SmsSecuredCategory> GetSecurityScopeMemberships(AppManWrapper application);

        /// <summary>
        /// Method form, alongside the SecurityScopes property, returning the same element type.
        /// </summary>
        List<SmsSecuredCategory> GetSecurityScopes();

        /// <summary>
        /// This sets the method that a detection type is written in.  Detection in the UI isn't intuitive
        /// but both an MSI code as well as a Script based detection method are ignored by VELVEREN, which manages it's
        /// own detection script.  In order to configure a Script instead of Registry based detection an additional property
        /// is set which names the "VELVERENDetection" file.  (VitalDetection, OngoingDetection)
        /// </summary>
        void UpdateDetectionMethod(SmsApplication smsApplication);

        /// <summary>
        /// Reads the VELVEREN-Configuration XML from the named DC1_AppSettings deployment type
        /// and returns the app's published InstallationBehavior. Returns <c>null</c> if no
        /// deployment type or no VELVEREN-Configuration XML can be located for the package.
        /// </summary>
        evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior? GetPublishedInstallationBehavior(string packageId);

        /// <summary>
        /// Sets install context of an sms application
        /// </summary>
        void UpdateInstallContext(SmsApplication smsApplication);

        /// <summary>
        /// Builds retained-app information from the content of one application.
        /// </summary>
        RetainedAppInfo GetRetainedAppInfo(ConfigMgrAppContent appContent);

        /// <summary>
        /// This resets the version number in the XML to 0.0.0.  Used by clone to prevent a package which has never 
        /// been deployed from spawning a stale dependency.  (Where we look for the highest version less than this version)
        /// useful if there are multiple actual deployed versions we can see where matches would be sourced from.
        /// </summary>
        void PutbackVersionNumber(ConfigMgrProductContentResolver contentResolver);

        /// <summary>
        /// Sets the logon requirement of an app using a PMP-Logon Requirement enum
        /// </summary>
        bool? GetLogonRequirement(LogonRequirement logonRequirement);

        /// <summary>
        /// Adds a supersedence relationship to an sms content
        /// </summary>
        void AddSupersedenceRelationship(AppManWrapper oldApp, AppManWrapper newApp);

        /// <summary>
        /// Retrieves a list of all applications in an sms provider
        /// </summary>
        List<WqlResultObject> GetAllCMApps();
        /// <summary>
        /// Async twin of GetAllCMApps with the same result shape.
        /// </summary>
        Task<List<WqlResultObject>> GetAllCMAppsAsync();

        /// <summary>
        /// Retrieves deployment type's information
        /// </summary>
        List<WqlResultObject> GetDeploymentTypeDependencies(int deploymentTypeCIID, int applicationCIID);

        /// <summary>
        /// Not intended to be called outside core
        /// Combines CM content ID with version to find the current deployment type.
        /// </summary>
        List<WqlResultObject> GetLatestDeploymentTypeInfo(string appModelName, string contentId);

        /// <summary>
        /// Gets a list of deployment infos for a given CMApp or empty list if not found
        /// </summary>
        /// <param name="AppModelID">ModelID of the CMapp</param>
        /// <returns>List of WqlResultObjects</returns>
        List<WqlResultObject> GetCMAppDeploymentInfo(int AppModelID);

        /// <summary>
        /// Retrieves a list of AppManWrappers
        /// </summary>
        List<AppManWrapper> GetApplicationList();

        /// <summary>
        /// Retrieves an application reference
        /// </summary>
        string GetApplicationTitleFromCIID(string appCIID);

        /// <summary>
        /// Gets a dictionary keyed by model name with integer revision as a part of the tuple.
        /// Useful in determining if a version already exists in an sms provider
        /// </summary>
        Dictionary<string, (int, bool)> GetAllModelNamesAndRevisions();

        /// <summary>
        /// Gets an SMS Application wrapper based on CIID
        /// </summary>
        AppManWrapper GetApplicationFromCIID(string appCIID);

        /// <summary>
        /// Gets a reference for sms application based on CIID
        /// </summary>
        WqlResultObject GetApplicationReferenceFromCIID(string appCIID);

        /// <summary>
        /// Returns a list even for a single model name, so callers must handle both an empty list
        /// and more than one row.
        /// </summary>
        List<WqlResultObject> GetCMAppByModelName(string modelName);

        /// <summary>
        /// Batch form of GetCMAppByModelName for several model names in one call.
        /// </summary>
        List<WqlResultObject> GetCMAppsByModelName(List<string> modelNames);

        /// <summary>
        /// Determines the display name of an application
        /// </summary>
        string GetPackageName(string packageID);

        /// <summary>
        /// Determines the model name of an application by its package identifier
        /// </summary>
        string GetApplicationModelNameFromPackageId(string packageId);
        /// <summary>
        /// Uses the same scopeId and nameId pair that the matching DeleteApplication overload
        /// takes.
        /// </summary>
        string GetApplicationTitleFromModelName(string scopeId, string nameId);

        /// <summary>
        /// Pulls the DT GUID from the XML file in the _AppSettings folder
        /// </summary>
        string GetAppDeploymentTypeID(evlaDex.Shared.Models.AppSettings packageFile);

        /// <summary>
        /// Sets the content path to a different path
        /// </summary>
        void UpdateContentPath(string packageId, string contentPath);

        /// <summary>
        /// Determines if package exists in SMS.  Not sure this is reliable.
        /// </summary>
        bool TestPackageExistsByPackageId(string packageId);

        /// <summary>
        /// Determines if a package exists based on the source folder. (ContentPath shows there as Content Folder
        /// as the WQL class SMS_Content.)
        /// SMS_Content.ContentPath is not reliable.  It is always empty.  
        /// </summary>
        bool TestPackageExistsBySourceFolder(string sourceFolder);

        /// <summary>
        /// Gets a list of the latest contents based on the source folder provided.
        /// </summary>
        /// <param name="sourceFolder">Content Source i.e. Content_{GUID}</param>
        List<SmsContent> GetLatestContentForApplications(string sourceFolder);

        /// <summary>
        /// Gets the package source folder (ContentSource)
        /// </summary>
        string GetPackageSourceFolder(string packageID);

        /// <summary>
        /// Returns a string for the copied application. The source is identified by its package id.
        /// </summary>
        string CopyApplication(string packageId);

        /// <summary>
        /// Due to the RallaTix Integration Manager, RallaTix can update existing SMS_Applications in place.  In these instances
        /// the source folder is copied to _Staging and changes are made to that folder.  This allows that new updated content
        /// to be distributed and updataed without actually publishing a new product version.  Permissions are granted and revoked
        /// on an as-needed basis for the _Staging folder so changes can be saved.
        /// </summary>
        bool RefreshPackage(string packageId);

        /// <summary>
        /// Publishes an application to an SMS provider
        /// </summary>
        string PublishSMSApplication(SmsApplication smsApp);

        /// <summary>
        /// Clones an existing sms application (and permissions changes application paths).
        /// </summary>
        void RepublishSmsApplication(SmsApplication smsApp);

        /// <summary>
        /// Updates an existing sms application based on the property data set
        /// </summary>
        void UpdateSmsApplication(SmsApplication smsApp);

        /// <summary>
        /// Updates the return codes on an sms application
        /// </summary>
        void UpdateReturnCodes(string packageId, List<ReturnCodeEntry> returnCodes);

        /// <summary>
        /// Updates admin and user categories in an sms application
        /// </summary>
        void UpdateCategories(string packageId, List<string> adminCategoryIDs, List<string> userCategoryIDs);

        /// <summary>
        /// Removes VELVEREN categories from a deployment type within the product
        /// </summary>
        void RemoveAdminCategories(ConfigMgrProductContentResolver contentResolver);

        /// <summary>
        /// Gets an SMS user category
        /// </summary>
        SmsCategory? GetUserCategory(string categoryName);
        /// <summary>
        /// Async twin of GetUserCategory. The nullable result carries the not-found case.
        /// </summary>
        Task<SmsCategory?> GetUserCategoryAsync(string categoryName);

        /// <summary>
        /// Gets an admin category from SMS provider
        /// </summary>
        SmsCategory? GetAdminCategory(string categoryName);
        /// <summary>
        /// Async twin of GetAdminCategory. The nullable result carries the not-found case.
        /// </summary>
        Task<SmsCategory?> GetAdminCategoryAsync(string categoryName);

        /// <summary>
        /// Distributes an sms package content to all distribution points
        /// </summary>
        List<string> DistributePackageToAllDPs(string packageID);

        /// <summary>
        /// Distributes content to an existing DP group
        /// </summary>
        /// <param name="packageID">ID of the application (PM80E597BA)</param>
        /// <param name="dpGroupList">Distribution Point Group List</param>
        List<string> DistributePackageToDPGroup(string packageID, ref List<SmsDistributionPointGroup> dpGroupList);

        /// <summary>
        /// Gets the count of devices that reported to a collection ID
        /// </summary>
        int GetComputerCount(string collectionId);

        /// <summary>
        /// Updates the SMS_Status_Summarizer_Notification table so the numbers get updated every so often
        /// </summary>
        int GetTotalComputerCount();

        /// <summary>
        /// Retrieves all update category instances that are visible by VELVEREN
        /// based on the provided product name (title)
        /// </summary>
        List<SmsUpdateCategoryInstance> GetProductList(string productName);

        /// <summary>
        /// Enables a product from any state so it can be synchronized.
        /// </summary>
        void EnableProduct(string productName);

        /// <summary>
        /// Loops until the product exists, or until it times out.
        /// </summary>
        /// <param name="productName">Name of the Product to evaluate (title)</param>
        bool WaitForProductToExist(string productName);

        /// <summary>
        /// Determines if there is a sync in process.
        /// </summary>
        bool TestSupSyncInProgress();

        /// <summary>
        /// Starts a subscription synchronization instance.
        /// </summary>
        int TriggerSupSyncNow(bool isFullSync);

        /// <summary>
        /// Determines if an admin role exists
        /// </summary>
        bool TestAdminRoleExists(string roleName);

        /// <summary>
        /// Imports an admin role
        /// </summary>
        int ImportAdminRole(string rolesXml, bool overwrite);

        /// <summary>
        /// Determines the SMS SUP certificate management configuration
        /// Microsoft:
        /// Since you can use WSUS for both Configuration Manager software updates and Windows Server Update Services updates, 
        /// the Configuration Manager console provides an option to manage the WSUS server certificate of all SUPs. Choose 
        /// this option if your SUPs use the same WSUS server(s). If all your SUPs don't use the same WSUS server or if you
        /// don't want to manage the WSUS certificate at the site, you can disable this option and manage the WSUS server 
        /// certificate individually on each SUP.
        /// </summary>
        int GetSupCertManagementValue();

        /// <summary>
        /// Reads the configuration manager's update-server settings as one object.
        /// </summary>
        CmWsusConfigurationManagerConfig GetWsusConfigurationManagerConfig();

        /// <summary>
        /// Reads the sync manager's update-server settings as one object.
        /// </summary>
        CmWsusSyncManagerConfig GetWsusSyncManagerConfig();

        /// <summary>
        /// Finds the folder ID (console tree) containing an application.
        /// </summary>
        int GetConsoleFolderIDForApplicationByPackageID(string packageID);

        /// <summary>
        /// Finds the folder ID (console tree) containing an application.
        /// </summary>
        int GetConsoleFolderIDForApplicationByModelName(string modelName);

        /// <summary>
        /// Finds a SMS console folder by its path.
        /// </summary>
        int GetConsoleFolderId(string folderPath);

        /// <summary>
        /// Finds a SMS console folder ID by its <c>InstanceKey</c>, which is a
        /// case-sensitive, server-assigned identifier for the folder document.
        /// Use this (not a display name) when re-locating a folder VELVEREN recorded
        /// at provisioning time — a user rename changes the <c>Name</c> but leaves
        /// <c>InstanceKey</c> untouched, so an instanceKey search still finds the
        /// folder and never creates a duplicate. Returns 0 when nothing matches.
        /// The match is exact and case-sensitive. SQL/WQL sanitization is the
        /// caller's responsibility.
        /// </summary>
        int GetConsoleFolderIdByInstanceKey(string instanceKey);

        /// <summary>
        /// Retrieves the folder name based on folder ID.
        /// Returns null if not found or invalid.
        /// </summary>
        string GetFolderName(int folderId);

        /// <summary>
        /// Moves an application to a folder. Creates the folder if it doesn't exist.
        /// </summary>
        void MoveApplicationByPackageID(string packageID, string destinationFolderPath, int sourceFolderId = 0);

        /// <summary>
        /// Moves an application to a folder. Creates the folder if it doesn't exist.
        /// </summary>
        void MoveApplicationByModelName(string modelName, string destinationFolderPath, int sourceFolderID = 0);

        /// <summary>
        /// Deletes a category by instance ID (works for both update categories and software applications)
        /// </summary>
        void DeleteCategory(string instanceID);

        /// <summary>
        /// Clears the Program10 args and write-filter state from an app's AppSettings deployment type.
        /// </summary>
        void ClearBaseInstallPrefix(string packageId);

        /// <summary>
        /// Scans the CM local DB for applications installed on client devices.
        /// Returns one row per unique discovery signal — when an app is partly detected via both
        /// an RBA table (e.g. Add_Remove_Programs_64) and a free-form WMI query (e.g. DefenderPreferences),
        /// the result contains one entry per signature, distinguished by its detection method.
        /// </summary>
        Task<IEnumerable<DeviceAppInstance>> GetDiscoveredApplicationsAsync(IEnumerable<ManagedApp> appsToSearch);

        /// <summary>
        /// Asynchronously evaluates a list of managed applications in the ConfigurationManager and determines their detection status (i.e. identified, missing, or outdated).
        /// </summary>
        /// <param name="appsToSearch">Collection of enabled managed apps to search for.</param>
        Task<List<ManagedApp>> SearchManagedApplicationsInConfigMgr(IEnumerable<ManagedApp> appsToSearch);

        /// <summary>
        /// Gets a list of components installed on the SMS provider
        /// </summary>
        List<SmsComponent> GetComponents();

        /// <summary>
        /// Queries the state of an sms service
        /// </summary>
        SmsComponentState QueryComponent(SmsComponent smsComponent);

        /// <summary>
        /// Restarts an SMS services as identified in the parameters
        /// </summary>
        int RestartComponent(SmsComponent smsComponent);

        /// <summary>
        /// Starts an SMS services as identified in the parameters
        /// </summary>
        int StartComponent(SmsComponent smsComponent);

        /// <summary>
        /// Stops an SMS services as identified in the parameters
        /// </summary>
        int StopComponent(SmsComponent smsComponent);

        /// <summary>
        /// Returns a bool for the certificate-management check. GetSupCertManagementValue returns
        /// the raw int.
        /// </summary>
        bool TestCertManagement();

        /// <summary>
        /// The token defaults to none, so the directory scan can only be stopped if the caller
        /// passes one.
        /// </summary>
        List<DirectoryContentInfo> GetConfigMgrDirectoryContentInfo(CancellationToken cancellationToken = default);

        /// <summary>
        /// Same cancellation default as the directory scan above.
        /// </summary>
        List<ConfigMgrAppInfo> GetConfigMgrAppContentInfo(CancellationToken cancellationToken = default);

        /// <summary>
        /// Returns distribution point names as strings for one package id.
        /// </summary>
        List<string> GetDistributionPointsForPackageId(string packageId);

        /// <summary>
        /// The name filter is optional and defaults to null.
        /// </summary>
        List<DistributionPointInfo> GetDistributionPoints(string dpNameFilter = null);
    }
}
