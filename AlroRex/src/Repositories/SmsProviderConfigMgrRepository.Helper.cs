using AlroRex.ConfigMgr;
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using TordeNia.ConfigMgr;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Repositories
{
    /// <summary>
    /// The application, content, distribution, product and SUP members stand in the older copy of
    /// this class, ConfigMgrSmsProviderHelper, which keeps its own connection to the same SMS
    /// Provider; they are handed on to it.
    /// </summary>
    public partial class SmsProviderConfigMgrRepository
    {
        private ConfigMgrSmsProviderHelper _helper;

        private ConfigMgrSmsProviderHelper Helper => _helper ??= new ConfigMgrSmsProviderHelper(_coreSettingsService);

        public void AddSupersedenceRelationship(AppManWrapper oldApp, AppManWrapper newApp) => Helper.AddSupersedenceRelationship(oldApp, newApp);

        public List<WqlResultObject> GetAllCMApps() => Helper.GetAllCMApps();

        public Task<List<WqlResultObject>?> GetAllCMAppsAsync() => Task.Run<List<WqlResultObject>?>(() => Helper.GetAllCMApps());

        public List<WqlResultObject> GetDeploymentTypeDependencies(int deploymentTypeCIID, int applicationCIID) => Helper.GetDeploymentTypeDependencies(deploymentTypeCIID, applicationCIID);

        public List<WqlResultObject> GetLatestDeploymentTypeInfo(string appModelName, string contentId) => Helper.GetLatestDeploymentTypeInfo(appModelName, contentId);

        public List<WqlResultObject> GetCMAppDeploymentInfo(int AppModelID) => Helper.GetCMAppDeploymentInfo(AppModelID);

        public List<AppManWrapper>? GetApplicationList() => Helper.GetApplicationList();

        public string GetApplicationTitleFromCIID(string appCIID) => Helper.GetApplicationTitleFromCIID(appCIID);

        public AppManWrapper? GetApplicationFromCIID(string appCIID) => Helper.GetApplicationFromCIID(appCIID);

        public WqlResultObject? GetApplicationReferenceFromCIID(string appCIID) => Helper.GetApplicationReferenceFromCIID(appCIID);

        public List<WqlResultObject> GetCMAppByModelName(string modelName) => Helper.GetCMAppByModelName(modelName);

        public List<WqlResultObject> GetCMAppsByModelName(List<string> modelNames) => Helper.GetCMAppsByModelName(modelNames);

        public bool GetApplicationExistsByModelName(string modelName) => Helper.GetCMAppByModelName(modelName).Count > 0;

        public string GetPackageName(string packageID) => Helper.GetPackageName(packageID);

        public string GetApplicationTitleFromModelName(string scopeId, string nameId) => Helper.GetApplicationTitleFromModelName(scopeId, nameId);

        public void UpdateContentPath(string packageId, string contentPath) => Helper.UpdateContentPath(packageId, contentPath);

        public bool TestPackageExistsByPackageId(string packageId) => Helper.TestPackageExistsByPackageId(packageId);

        public bool TestPackageExistsBySourceFolder(string sourceFolder) => Helper.TestPackageExistsBySourceFolder(sourceFolder);

        public List<SmsContent> GetLatestContentForApplications(string sourceFolder) => Helper.GetLatestContentForApplications(sourceFolder);

        public string GetPackageSourceFolder(string packageID) => Helper.GetPackageSourceFolder(packageID);

        public string CopyApplication(string packageId) => Helper.CopyApplication(packageId);

        public bool RefreshPackage(string packageId) => Helper.RefreshPackage(packageId);

        public Task<List<SmsDistributionPointGroup>> GetSmsDistributionPointGroupsAsync() => Task.Run(() => Helper.GetSmsDistributionPointGroup().ToList());

        public List<string> DistributePackageToAllDPs(string packageID) => Helper.DistributePackageToAllDPs(packageID);

        public List<string> DistributePackageToDPGroup(string packageID, ref List<SmsDistributionPointGroup> dpGroupList) => Helper.DistributePackageToDPGroup(packageID, ref dpGroupList);

        public int GetComputerCount(string collectionId) => Helper.GetComputerCount(collectionId);

        public int GetTotalComputerCount() => Helper.GetTotalComputerCount();

        public List<SmsUpdateCategoryInstance> GetProductList(string productName) => Helper.GetProductList(productName);

        public Task<List<SmsUpdateCategoryInstance>> GetUpdateCategoriesAsync(string productName) => Task.Run(() => Helper.GetProductList(productName));

        public void EnableProduct(string productName) => Helper.EnableProduct(productName);

        public bool WaitForProductToExist(string productName) => Helper.WaitForProductToExist(productName);

        public void SetProductState(string uniqueId, bool enabled) => Helper.SetProductState(uniqueId, enabled);

        public bool TestCertManagement() => Helper.TestCertManagement();

        public bool TestSupSyncInProgress() => Helper.TestSupSyncInProgress();

        public int TriggerSupSyncNow(bool isFullSync) => Helper.TriggerSupSyncNow(isFullSync);

        public bool TestAdminRoleExists(string roleName) => Helper.TestAdminRoleExists(roleName);

        public int ImportAdminRole(string rolesXml, bool overwrite) => Helper.ImportAdminRole(rolesXml, overwrite);

        public Task<List<SmsSoftwareUpdatesPackage>> GetConflictingDeploymentPackagesAsync(string sourcePath) => Task.Run(() => Helper.GetConflictingConfigMgrSourcePaths(sourcePath));
        // The query and application helpers of the older copy.

        private WqlArrayItems ExecuteMethod(string className, string methodName, Dictionary<string, object> parameters) => Helper.ExecuteMethod(className, methodName, parameters);

        private WqlResultObject CreateInstance(string className) => Helper.CreateInstance(className);

        private WqlResultObject GetInstanceByIdentifier(string classAndIdentifier) => Helper.GetInstanceByIdentifier(classAndIdentifier);

        private WqlResultObject GetFilteredInstance(string classname, string filter, string properties = "*") => Helper.GetFilteredInstance(classname, filter, properties);

        private List<WqlResultObject> GetFilteredInstances(string classname, string filter, string properties = "*") => Helper.GetFilteredInstances(classname, filter, properties);

        private WqlQueryResultsObject ExecuteQuery(string query) => Helper.ExecuteQuery(query);

        private string GetEmbeddedPropertyValue(WqlResultObject component, string propertyName, string valueName) => Helper.GetEmbeddedPropertyValue(component, propertyName, valueName);

        private List<string> SplitStringByChar(string stringToSplit, char splitChar) => Helper.SplitStringByChar(stringToSplit, splitChar);

        private static string RemoveVersionFromTitle(string title, string version) => ConfigMgrSmsProviderHelper.RemoveVersionFromTitle(title, version);

        private AppManWrapper GetApplicationFromModelName(string modelName) => Helper.GetApplicationFromModelName(modelName);

        private AppManWrapper GetApplicationFromPackageId(string packageId) => Helper.GetApplicationFromPackageId(packageId);

        public string GetApplicationModelNameFromPackageId(string packageId) => Helper.GetApplicationModelNameFromPackageId(packageId);

        private string ConvertApplicationModelNameToCIID(string appModelName) => Helper.ConvertApplicationModelNameToCIID(appModelName);

        private List<string> GetDependentAppIdList(string appId) => Helper.GetDependentAppIdList(appId);

        private void UpdateDependencies(List<string> dependentAppList, ObjectId oldDTID, ObjectId newDTID) => Helper.UpdateDependencies(dependentAppList, oldDTID, newDTID);

        private DeploymentType CreateDeploymentType(SmsApplication smsApp) => Helper.CreateDeploymentType(smsApp);

        private static void CopySupersedenceRelationships(DeploymentType oldDeploymentType, DeploymentType newDeploymentType) => ConfigMgrSmsProviderHelper.CopySupersedenceRelationships(oldDeploymentType, newDeploymentType);

        private int GetDeploymentCount(string scopeId, string nameId) => Helper.GetDeploymentCount(scopeId, nameId);

        private int DeleteDeployments(string scopeId, string nameId) => Helper.DeleteDeployments(scopeId, nameId);

        private SmsCategory? GetCategory(string categoryName, string categoryTypeName) => Helper.GetCategory(categoryName, categoryTypeName);

        private Task<SmsCategory?> GetCategoryAsync(string categoryName, string categoryTypeName) => Task.Run(() => GetCategory(categoryName, categoryTypeName));

        /// <summary>The rows of the filtered query, each mapped; with disposed the rows are let go once mapped.</summary>
        private Task<List<T>> GetFilteredInstancesAsync<T>(string classname, string filter, Func<WqlResultObject, T> map, string properties = "*", bool disposed = false) => Task.Run(() =>
            GetFilteredInstances(classname, filter, properties).Select(row =>
            {
                try
                {
                    return map(row);
                }
                finally
                {
                    if (disposed)
                    {
                        row.Dispose();
                    }
                }
            }).ToList());

        // Members that stand in neither copy, written from their callers.

        /// <summary>The model name is "ScopeId/ApplicationId".</summary>
        public int DeleteDeployments(string modelName)
        {
            string[] parts = modelName.Split('/');
            return DeleteDeployments(parts[0], parts[1]);
        }

        public Dictionary<string, (int Revision, bool IsSuperseded)> GetAllModelNamesAndRevisions()
        {
            var result = new Dictionary<string, (int Revision, bool IsSuperseded)>();
            foreach (WqlResultObject application in ExecuteQuery("SELECT ModelName, CIVersion, IsSuperseded FROM SMS_ApplicationLatest"))
            {
                result[application["ModelName"].StringValue] = (application["CIVersion"].IntegerValue, application["IsSuperseded"].BooleanValue);
            }

            return result;
        }

        /// <summary>The content of every deployment type of the application's latest revision.</summary>
        public Task<List<SmsContent>> GetApplicationContentsFromModelNameAsync(string modelName) => Task.Run(() =>
            GetFilteredInstances("SMS_CIContentPackage", "ModelName='" + EscapeWqlString(modelName) + "'", "PackageID")
                .SelectMany(package => GetFilteredInstances(SmsContent.ClassName, "PackageID='" + EscapeWqlString(package["PackageID"].StringValue) + "'"))
                .Select(content => new SmsContent
                {
                    ContentID = content["ContentID"].IntegerValue,
                    ContentSource = content["ContentSource"].StringValue,
                    ContentUniqueID = content["ContentUniqueID"].StringValue,
                    ContentVersion = content["ContentVersion"].IntegerValue,
                    ContentType = content["ContentType"].IntegerValue,
                    PackageID = content["PackageID"].StringValue,
                })
                .ToList());

        public List<SmsApplicationDTO> GetApplicationDTOs()
        {
            return ExecuteQuery("SELECT CI_ID, Manufacturer, LocalizedDisplayName, SoftwareVersion, NumberOfDeployments, NumberOfDependentTS, NumberOfDependentDTs, DateCreated, ModelName FROM SMS_ApplicationLatest")
                .Cast<WqlResultObject>()
                .Select(app => new SmsApplicationDTO
                {
                    CI_ID = app["CI_ID"].IntegerValue,
                    Vendor = app["Manufacturer"].StringValue,
                    Name = app["LocalizedDisplayName"].StringValue,
                    Version = app["SoftwareVersion"].StringValue,
                    Deployments = app["NumberOfDeployments"].IntegerValue,
                    DependentTaskSequences = app["NumberOfDependentTS"].IntegerValue,
                    DependentDeploymentTypes = app["NumberOfDependentDTs"].IntegerValue,
                    ReleaseDate = app["DateCreated"].DateTimeValue,
                    ModelName = app["ModelName"].StringValue,
                })
                .ToList();
        }

        /// <summary>Each application content package with its source folder and the distribution points that hold it.</summary>
        public List<ConfigMgrAppInfo> GetConfigMgrAppContentInfo(CancellationToken cancellationToken = default)
        {
            var result = new List<ConfigMgrAppInfo>();
            foreach (WqlResultObject package in GetAllInstances("SMS_CIContentPackage", "PackageID, ModelName"))
            {
                cancellationToken.ThrowIfCancellationRequested();
                string packageId = package["PackageID"].StringValue;
                string modelName = package["ModelName"].StringValue;
                WqlResultObject app = GetFilteredInstance("SMS_ApplicationLatest", "ModelName='" + EscapeWqlString(modelName) + "'",
                    "DateCreated, DateLastModified, SoftwareVersion, NumberOfDeployments, NumberOfDependentTS, NumberOfDependentDTs");
                string sourceFolder = GetPackageSourceFolder(packageId);
                result.Add(new ConfigMgrAppInfo
                {
                    PackageId = packageId,
                    ModelName = modelName,
                    SourceFolder = sourceFolder,
                    UpdateId = Guid.TryParse(Path.GetFileName(sourceFolder?.TrimEnd('\\', '/') ?? string.Empty), out Guid updateId) ? updateId : Guid.Empty,
                    CreatedDate = app?["DateCreated"].DateTimeValue ?? default,
                    ModifiedDate = app?["DateLastModified"].DateTimeValue ?? default,
                    SoftwareVersion = app?["SoftwareVersion"].StringValue,
                    NumberOfDeployments = app?["NumberOfDeployments"].IntegerValue ?? 0,
                    NumberOfDependentTaskSequences = app?["NumberOfDependentTS"].IntegerValue ?? 0,
                    NumberOfDependentDTs = app?["NumberOfDependentDTs"].IntegerValue ?? 0,
                    AvailableDPs = GetDistributionPointsForPackageId(packageId),
                });
            }

            return result;
        }

        /// <summary>The update folders under the package source folder: vendor\product\update, also inside "Retained Apps".</summary>
        public List<DirectoryContentInfo> GetConfigMgrDirectoryContentInfo(CancellationToken cancellationToken = default)
        {
            var result = new List<DirectoryContentInfo>();
            string root = _coreSettingsService.GetCoreSettings().PackageSourceFolder;
            if (string.IsNullOrWhiteSpace(root) || !Directory.Exists(root))
            {
                return result;
            }

            foreach (string vendor in Directory.GetDirectories(root))
            {
                foreach (string product in Directory.GetDirectories(vendor))
                {
                    foreach (string folder in Directory.GetDirectories(product, "*", SearchOption.AllDirectories).Where(f => Guid.TryParse(Path.GetFileName(f), out _)))
                    {
                        cancellationToken.ThrowIfCancellationRequested();
                        result.Add(new DirectoryContentInfo(folder, Path.GetFileName(vendor), Path.GetFileName(product)));
                    }
                }
            }

            return result;
        }

        public List<string> GetDistributionPointsForPackageId(string packageId)
        {
            return GetFilteredInstances("SMS_DistributionPoint", "PackageID='" + EscapeWqlString(packageId) + "'", "ServerNALPath")
                .Select(dp => dp["ServerNALPath"].StringValue)
                .ToList();
        }

        public List<DistributionPointInfo> GetDistributionPoints(string? dpNameFilter = null)
        {
            List<WqlResultObject> rows = string.IsNullOrEmpty(dpNameFilter)
                ? GetAllInstances(DistributionPointInfo.ClassName, "NALPath, ServerName, SiteCode, SslState")
                : GetFilteredInstances(DistributionPointInfo.ClassName, "ServerName LIKE '%" + EscapeWqlString(dpNameFilter) + "%'", "NALPath, ServerName, SiteCode, SslState");
            return rows.Select(dp => new DistributionPointInfo
            {
                NALPath = dp["NALPath"].StringValue,
                ServerName = dp["ServerName"].StringValue,
                SiteCode = dp["SiteCode"].StringValue,
                SslEnabled = dp["SslState"].IntegerValue != 0,
            }).ToList();
        }

        private List<WqlResultObject> GetAllInstances(string className, string properties = "*") => Helper.GetAllInstances(className, properties);
    }
}
