/*
 * Reads and changes ConfigMgr console folders, application folder membership and application
 * categories through WQL queries, WMI instances and the application-management object wrapper.
 * Folder paths are resolved one segment at a time: each name is looked up under its parent, and a
 * missing folder is created, so resolving a destination can itself add folders before a move.
 * Category changes go through the application wrapper and are committed with PutWithRetry, while
 * category definitions are created, read and deleted as SMS_CategoryInstance objects. Most public
 * methods log exceptions and return a fallback value (0, an empty string or an empty list), while
 * several of the category methods let exceptions reach the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using AlroRex.ConfigMgr;
using AlroRex.Repositories.Interfaces;
using velveren.Logger.Extensions;
using TordeNia.ConfigMgr;
using static AlroRex.ConfigMgr.AppManWrapperExtensions;

namespace AlroRex.Repositories
{
    public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository
    {
        /// <summary>
        /// Gets the ConfigMgr console folder structure as a tree (recursive SmsConsoleFolder)
        /// </summary>
        /// <param name="rootFolderId"></param>
        /// <returns></returns>
        public async Task<List<SmsConsoleFolder>> GetConsoleFolderStructureAsync(int rootFolderId = 0)
        {
            // Any failure in the query or while building the tree is logged, and the caller gets
            // an empty list, the same result as a root with no children.
            try
            {
                string wql = "ObjectType=6000";
                string propertyList = "Name, ContainerNodeID, ParentContainerNodeID";
                // Each folder row is projected into a tuple of the folder and its parent ID,
                // because the parent ID is needed only to assemble the tree and is not kept on the
                // folder itself.
                var flat = await GetFilteredInstancesAsync(SmsConsoleFolder.ClassName, wql,
                                folder => (new SmsConsoleFolder(
                                    folder["Name"].StringValue,
                                    folder["ContainerNodeID"].IntegerValue),
                                    folder["ParentContainerNodeID"].IntegerValue),
                                propertyList, disposed: true)
                            .ConfigureAwait(false);
                return BuildConsoleFolderTree(flat, rootFolderId);
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting ConfigMgr console folder structure", ex);
            }
            return new List<SmsConsoleFolder>();
        }

        /// <summary>
        /// Builds the tree from flat rows by grouping folders under their parent ID and attaching
        /// children recursively from the requested root. For example, rows (A id 5, parent 0) and
        /// (B id 7, parent 5) with root 0 produce [A] with A.ChildFolders = [B]. Folders whose
        /// parent chain never reaches the root are not included in the result. The returned lists
        /// are the grouped lists themselves, not copies.
        /// </summary>
        internal static List<SmsConsoleFolder> BuildConsoleFolderTree(List<(SmsConsoleFolder Folder, int ParentId)> flatFolders, int rootFolderId)
        {
            var childrenByParentId = flatFolders
                .GroupBy(f => f.ParentId)
                .ToDictionary(g => g.Key, g => g.Select(f => f.Folder).ToList());

            List<SmsConsoleFolder> AttachChildren(int parentId)
            {
                // A leaf folder has no group in the dictionary, so it gets a new empty list rather
                // than null, and callers can iterate ChildFolders without a null check.
                if (!childrenByParentId.TryGetValue(parentId, out var children))
                {
                    return new List<SmsConsoleFolder>();
                }

                foreach (var child in children)
                {
                    child.ChildFolders = AttachChildren(child.Id);
                }
                return children;
            }

            return AttachChildren(rootFolderId);
        }

        /// <summary>
        /// Resolves the application's model name from its package ID, then reads the folder that
        /// holds it. The result is 0 both when the application is in no folder and when an error
        /// occurs.
        /// </summary>
        public int GetConsoleFolderIDForApplicationByPackageID(string packageID)
        {
            try
            {
                string modelName = GetApplicationModelNameFromPackageId(packageID);
                WqlResultObject folder = GetFilteredInstance("SMS_ObjectContainerItem", $"InstanceKey='{EscapeWqlValue(modelName)}' AND ObjectType=6000", "ContainerNodeID");

                // Only the first container item is used; the loop returns on its first pass.
                foreach (WqlResultObject result in folder)
                {
                    return result["ContainerNodeID"].IntegerValue;
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting console folder ID for application by package ID", ex);
            }
            return 0;
        }

        /// <summary>
        /// Works like the package-ID variant, but takes the model name directly and filters
        /// container items with ObjectType=31 instead of 6000. It also returns 0 when no item is
        /// found or on error.
        /// </summary>
        public int GetConsoleFolderIDForApplicationByModelName(string modelName)
        {
            try
            {
                WqlResultObject folder = GetFilteredInstance("SMS_ObjectContainerItem", $"InstanceKey='{EscapeWqlValue(modelName)}' AND ObjectType=31", "ContainerNodeID");
                foreach (WqlResultObject result in folder)
                {
                    return result["ContainerNodeID"].IntegerValue;
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting console folder ID for application by model name", ex);
            }
            return 0;
        }

        /// <summary>
        /// Gets the ConfigMgr console folder ID for the destination ‘subfolder’ folder(s), creating them along the way, if required.
        /// </summary>
        /// <param name="folderPath">Example: "Applications\Set1\Set2\Set3\Set4"</param>
        /// <returns>SMS_ObjectContainerNode.ContainerNodeID</returns>
        public int GetConsoleFolderId(string folderPath)
        {
            // The path is walked from the root (ID 0), and each segment is resolved or created
            // under the previous one. For example, "Applications\Set1\Set2" drops the prefix,
            // splits into ["Set1", "Set2"] and returns Set2's ContainerNodeID. A path with no
            // segments after stripping returns 0.
            try
            {
                _logger.LogDebug("Getting console folder ID for " + folderPath);
                // The prefix match ignores case, so "APPLICATIONS\X" is treated the same as
                // "Applications\X".
                if (folderPath.StartsWith("applications", StringComparison.InvariantCultureIgnoreCase))
                {
                    folderPath = folderPath.Substring("applications".Length);
                }

                // Now folderPath = "\Set1\Set2\Set3\Set4"
                string[] folderParts = folderPath.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
                int parentId = 0;
                foreach (string p in folderParts)
                {
                    parentId = GetConsoleFolderId(p, parentId);
                }
                return parentId;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting folderId for " + folderPath, ex);
            }
            return 0;
        }

        /// <summary>
        /// Lists the folders directly under parentNodeId and matches names without regard to case.
        /// When no name matches, it creates the folder, so this lookup has a side effect. It
        /// returns 0 on error.
        /// </summary>
        private int GetConsoleFolderId(string folderName, int parentNodeId)
        {
            try
            {
                _logger.LogDebug(string.Format("Getting console folder ID for {0} with parentNodeId {1}", folderName, parentNodeId));
                List<WqlResultObject> foldersList = GetFilteredInstances("SMS_ObjectContainerNode", $"ParentContainerNodeID='{parentNodeId}' AND ObjectType=6000", "Name, ContainerNodeID");
                foreach (WqlResultObject folder in foldersList)
                {
                    // A missing Name property is treated as an empty string so that the comparison
                    // cannot throw on a null value.
                    string name = folder["Name"]?.StringValue ?? string.Empty;
                    if (name.Equals(folderName, StringComparison.OrdinalIgnoreCase))
                    {
                        return folder["ContainerNodeID"]?.IntegerValue ?? 0;
                    }
                }
                return CreateConsoleFolder(folderName, parentNodeId);
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting console folder ID for " + folderName, ex);
            }
            return 0;
        }

        /// <summary>
        /// Unlike the other lookups, this one separates three outcomes: a folder ID when the key is
        /// found, 0 when the item is in no folder, and -1 when the query fails.
        /// </summary>
        public int GetConsoleFolderIdByInstanceKey(string instanceKey)
        {
            try
            {
                // The instance key is escaped before it is embedded in the quoted WQL literal, so
                // a quote in the key cannot end the string early.
                string sqlQuery = $"SELECT ContainerNodeID FROM SMS_ObjectContainerItem WHERE InstanceKey='{EscapeWqlValue(instanceKey)}' AND ObjectType=6000";
                WqlQueryResultsObject results = ExecuteQuery(sqlQuery);
                foreach (WqlResultObject result in results)
                {
                    int folderID = result["ContainerNodeID"].IntegerValue;
                    _logger.LogDebug(string.Format("Folder ID for application: {0}", folderID));
                    return folderID;
                }
                _logger.LogDebug("Application not found in subfolder");

                // Application not found in subfolder
                return 0;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting console folder ID by instance key", ex);
            }
            // Error occurred
            return -1;
        }

        /// <summary>
        /// Creates one folder under the given parent and returns its new ID, or 0 if creation
        /// fails.
        /// </summary>
        private int CreateConsoleFolder(string folderName, int parentFolderId)
        {
            try
            {
                // ContainerNodeID is a numeric unique ID
                WqlResultObject folder = CreateInstance("SMS_ObjectContainerNode");
                folder["Name"].StringValue = folderName;
                folder["ParentContainerNodeID"].IntegerValue = parentFolderId;
                folder["ObjectType"].IntegerValue = 6000;
                // Put saves the new node, and the Get that follows reloads it, because
                // ContainerNodeID is assigned on save and is not set on the local object
                // beforehand.
                folder.Put();
                folder.Get();
                return folder["ContainerNodeID"].IntegerValue;
            }
            catch (Exception ex)
            {
                _logger.LogException("while creating console folder", ex);
            }
            return 0;
        }

        /// <summary>
        /// Returns the folder name, or an empty string both when the ID matches no folder and when
        /// the lookup fails.
        /// </summary>
        public string GetFolderName(int folderId)
        {
            try
            {
                WqlResultObject folder = GetFilteredInstance("SMS_ObjectContainerNode", $"ContainerNodeID='{folderId}'", "Name");
                if (folder == null)
                {
                    _logger.LogWarning(String.Format("ConfigMgr folder with ID {0} not found", folderId));
                    return String.Empty;
                }
                return folder["Name"].StringValue;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting folder name", ex);
            }
            return String.Empty;
        }

        /// <summary>
        /// Converts the package ID to a model name and hands off to MoveApplicationByModelName;
        /// errors from either step are logged here.
        /// </summary>
        public void MoveApplicationByPackageID(string packageID, string destinationFolderPath, int sourceFolderId = 0)
        {
            try
            {
                MoveApplicationByModelName(GetApplicationModelNameFromPackageId(packageID), destinationFolderPath, sourceFolderId);
            }
            catch (Exception ex)
            {
                _logger.LogException("while moving application by package ID", ex);
            }
        }

        /// <summary>
        /// Resolving the destination path happens before the comparison with sourceFolderID, so any
        /// missing destination folders are created even when the move turns out to be unnecessary.
        /// With the default sourceFolderID of 0, the application is assumed to start in the root.
        /// </summary>
        public void MoveApplicationByModelName(string modelName, string destinationFolderPath, int sourceFolderID = 0)
        {
            try
            {
                int destinationFolderID = GetConsoleFolderId(destinationFolderPath);
                if (destinationFolderID != sourceFolderID)
                {
                    _logger.LogInformation(String.Format("Moving application from {0} to {1}", sourceFolderID, destinationFolderID));
                    // MoveMembers takes an array of instance keys, so the single model name is
                    // wrapped in a one-element array.
                    var InArgs = new Dictionary<string, object>
                    {
                        { "InstanceKeys", new string[] { modelName } },
                        { "ContainerNodeID", sourceFolderID },
                        { "TargetContainerNodeID", destinationFolderID },
                        { "ObjectType", 6000 }
                    };
                    WqlResultObject outArgs = ExecuteMethod("SMS_ObjectContainerItem", "MoveMembers", InArgs);
                    object returnValue = outArgs.PropertyList["ReturnValue"];
                    // The method result is compared as a string, and "0" is the only value logged
                    // as success; any other code is logged as an error, not thrown.
                    if (returnValue.ToString() == "0")
                    {
                        _logger.LogInformation(String.Format("Application moved to [{0}] {1}", destinationFolderID, destinationFolderPath));
                    }
                    else
                    {
                        _logger.LogError("Failed to move the application to [" + destinationFolderPath + "], error code:" + returnValue);
                    }
                }
                else
                {
                    _logger.LogDebug("The application already exists in the destination folder [ModelName: " + modelName + "] [FolderPath: " + destinationFolderPath + "]");
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while moving the ConfigMgr application to " + destinationFolderPath, ex);
            }
        }

        /// <summary>
        /// Update the categories of a specific application, thanks to his package ID
        /// 
        /// ADMINISTRATIVE CATEGORIES:  MaIntenance window categories that can be assigned to Applications, DeploymentTypes, and DeploymentGroups to determine the rules for deployments.
        ///                             SMS_CategoryInstance.CategoryTypeName = "AppCategories"
        ///                                 SMS_AuxiliaryUniqueIDs.CategoryInstance_UniqueID = "AppCategories:?"
        ///                                 SMS_ApplicationAssignment.DesiredConfigType = SMS_CategoryInstance.CategoryInstanceID
        /// 
        /// USER CATEGORIES:  User categories (or facets, or graphical filters) that not only display to the end user in Software Center, but are also used to provide additional filtering control for ConfigMgr reporting.
        ///                   SMS_CategoryInstance.CategoryTypeName = "CatalogCategories"
        ///                       SMS_AuxiliaryUniqueIDs.CategoryInstance_UniqueID = "UserCategories:?"
        ///                           SMS_CIRelation.ToID = AuxiliaryUniqueIDs.AuxiliaryUniqueID
        ///                           SMS_CIRelation.FromID = ApplicationVersions.RevisionID
        ///                           SMS_CIRelation.RelationshipType = 6 (RELATION_CONDITIONAL)
        ///                           AND BINARY EXISTS
        ///                               SMS_CIRelation.FromID = ApplicationVersions.RevisionID
        ///                           SMS_CIRelation.RelationshipType = 1 (RELATION_MEMBERS)
        ///                           AND BINARY EXISTS
        ///                               SMS_CIRelation.FromID = Applications.ModelID
        ///
        /// </summary>
        /// <param name="packageId"></param>
        /// <param name="adminCategoryIDs"></param>
        /// <param name="userCategoryIDs"></param>
        public void UpdateCategories(string packageId, List<string> adminCategoryIDs, List<string> userCategoryIDs)
        {
            // Exceptions from loading the application are not caught here and reach the caller.
            // Only the per-category lookups are guarded.
            AppManWrapper app = GetApplicationFromPackageId(packageId);
            Application sccmApp = app.InnerAppManObject as Application;

            bool changesApplied = false;

            // ------ user categories -----
            foreach (string categoryID in userCategoryIDs.Except(sccmApp.DisplayInfo.FirstOrDefault().UserCategories))
            {
                try
                {
                    // Retrieve the category name for logging
                    string categoryName = this.GetCategory(categoryID).Name;
                    _logger.LogInformation("Adding a missing user category to " + sccmApp.Title + ": " + categoryName);
                    sccmApp.DisplayInfo.FirstOrDefault().UserCategories.Add(categoryID);
                    changesApplied = true;
                }
                catch(Exception ex) { 
                    _logger.LogException("while retrieving an SmsCategory from his ID", ex);
                }
            }

            // ------ Administrative Categories -----
            // AppManWrapper.CategoryIds represents the ConfigMgr admin categories
            List<string> newAdminCategories = new List<string>();
            // New admin IDs are collected first and assigned in one step, because CategoryIds is
            // replaced as a whole array rather than changed in place. For example, requested ["A",
            // "B"] with existing ["A"] gives ["A", "B"].
            foreach (string categoryID in adminCategoryIDs.Except(app.CategoryIds))
            {
                try
                {
                    // Retrieve the category name for logging
                    string categoryName = this.GetCategory(categoryID).Name;
                    _logger.LogInformation("Adding a missing admin category to " + sccmApp.Title + ": " + categoryName);
                    newAdminCategories.Add(categoryID);
                }
                catch (Exception ex)
                {
                    _logger.LogException("while retrieving an SmsCategory from his ID", ex);
                }
            }
            if (newAdminCategories.Any())
            {
                List<string> categories = app.CategoryIds.ToList();
                categories.AddRange(newAdminCategories);
                app.CategoryIds = categories.ToArray();
            }

            // The application is written back only when at least one user or admin category was
            // added, so calling this with nothing new sends no update.
            if (changesApplied || newAdminCategories.Any())
            {
                _logger.LogInformation("Committing changes…");
                app.InnerAppManObject = sccmApp;
                app.PutWithRetry();
                _logger.LogInformation("Changes committed");
            }
        }

        /// <summary>
        /// Remove all administrative categories (but not user categories) from any appropriate ConfigMgr applications for retired applications
        /// </summary>
        /// <param name="contentResolver"></param>
        public void RemoveAdminCategories(ConfigMgrProductContentResolver contentResolver)
        {
            // Resolve runs before AppContents is read so that the Superseded and PackageId values
            // used by the filter are populated.
            contentResolver.Resolve();
            List<ConfigMgrAppContent> appListSuperseded =
                contentResolver
                    .AppContents
                    .Where(app => (app.Superseded && !String.IsNullOrEmpty(app.PackageId)))
                    .ToList();

            // Each application is handled in its own try block, so one failure is logged and the
            // remaining superseded applications are still processed.
            foreach (ConfigMgrAppContent appToClear in appListSuperseded)
            {
                try
                {
                    _logger.LogDebug(String.Format("Found a superseded application: {0}", appToClear.PackageDirectory));
                    // We *must* use the SDK, because it will preserve existing User Categories, while clearing Administrative categories
                    // Don't query WMI, because that appears to directly manipulate the database, clearing out both Admin and User categories
                    AppManWrapper sccmApp = this.GetApplicationFromPackageId(appToClear.PackageId);
                    if (sccmApp.CategoryIds.Length > 0)
                    {
                        _logger.LogInformation(String.Format("Identified {0} Administrative Categories to be removed from {1}.", sccmApp.CategoryIds.Length, sccmApp.InnerAppManObject.Name));
                        foreach (string categoryId in sccmApp.CategoryIds)
                        {
                            _logger.LogInformation("Will remove category with ID " + categoryId);
                        }
                        // Assigning an empty array clears only the admin categories; user
                        // categories are kept in the display info and are not touched.
                        sccmApp.CategoryIds = new string[] { };
                        sccmApp.PutWithRetry();
                    }
                    else
                    {
                        _logger.LogDebug("No need to clear list of Administrative Categories for " + sccmApp.InnerAppManObject.Name + " because it is an empty list.");
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogException("while clearing administrative categories for retained applications", ex);
                }
            }
        }

        /// <summary>
        /// Both public creators pass the category type, whose name is used as the CategoryTypeName
        /// and as the prefix of the unique ID.
        /// </summary>
        public SmsCategory CreateAdminCategory(string name)
        {
            return this.CreateCategory(name, SmsCategory.CategoryType.AppCategories);
        }

        public SmsCategory CreateUserCategory(string name)
        {
            return this.CreateCategory(name, SmsCategory.CategoryType.CatalogCategories);
        }

        /// <summary>
        /// Builds an SMS_CategoryInstance that embeds one localized-name object, saves it, and
        /// reloads it to read the server-assigned CategoryInstanceID. The unique ID has the form
        /// "&lt;type&gt;:&lt;new GUID&gt;", for example "AppCategories:" followed by a fresh GUID,
        /// so two categories with the same name still get distinct IDs. Exceptions from WMI are not
        /// caught here.
        /// </summary>
        private SmsCategory CreateCategory(string name, SmsCategory.CategoryType categoryType)
        {
            // "HOWTO Programmatically add a user category to a deployment using the SCCM SDK. When you create a user category(aka CatalogCategory in SCCM speak) using the console, it creates a Category in WMI. 
            // This is completely irrelevant. You need to create a CategoryInstance. Once you have done that, then you use the CategoryInstance_UniqueID property as your UniqueID in WMI."
            WqlResultObject categoryInstance = this.CreateInstance("SMS_CategoryInstance");
            WqlResultObject localizedInformation = this.CreateInstance("SMS_Category_LocalizedProperties");
            localizedInformation["CategoryInstanceName"].StringValue = name;
            localizedInformation["LocaleID"].IntegerValue = 0;
            categoryInstance["CategoryInstance_UniqueID"].StringValue = String.Format("{0}:{1}", categoryType, Guid.NewGuid());
            // The localized object is not saved on its own; its ManagedObject is stored in the
            // LocalizedInformation array and is saved together with the instance by the Put below.
            categoryInstance["LocalizedInformation"].ObjectArrayValue = new object[] { localizedInformation.ManagedObject };
            categoryInstance["CategoryTypeName"].StringValue = categoryType.ToString();
            categoryInstance.Put();
            categoryInstance.Get();
            int categoryInstanceId = categoryInstance["CategoryInstanceID"].IntegerValue;
            string categoryInstanceUniqueId = categoryInstance["CategoryInstance_UniqueID"].StringValue;
            return new SmsCategory(name, categoryInstanceId, categoryInstanceUniqueId);
        }

        /// <summary>
        /// The instance is addressed by its numeric CategoryInstanceID through an object path. An
        /// ID that finds nothing causes ArgumentOutOfRangeException instead of a silent return.
        /// </summary>
        public void DeleteCategory(string instanceID)
        {
            WqlResultObject category = this.GetInstanceByIdentifier($"SMS_CategoryInstance.CategoryInstanceID={instanceID}");
            if (category != null)
            {
                category.Delete();
            }
            else
            {
                throw new ArgumentOutOfRangeException("instanceID");
            }
        }

        /// <summary>
        /// Removes the errant "baseinstallonlynotforupdating_" prefix from the title of the application, if present.
        /// </summary>
        /// <param name="packageId"></param>
        public void ClearBaseInstallPrefix(string packageId)
        {
            // The prefix test ignores case, and the prefix length is removed from the current
            // title, so "BaseInstallOnlyNotForUpdating_Foo" becomes "Foo". The application is
            // saved only when the prefix is found.
            AppManWrapper app = GetApplicationFromPackageId(packageId);
            Application sccmApp = app.InnerAppManObject as Application;
            // The first deployment type's installer is read as a ScriptInstaller before the prefix
            // check. An application without one, or with a different installer, gives null.
            ScriptInstaller sccmScript = sccmApp.DeploymentTypes.FirstOrDefault()?.Installer as ScriptInstaller;

            if (sccmApp.Title.StartsWith("baseinstallonlynotforupdating_", StringComparison.InvariantCultureIgnoreCase))
            {
                string errantBaseInstallOnlyNotForUpdatingPrefix = "baseinstallonlynotforupdating_";
                string updatedTitle = sccmApp.Title.Substring(errantBaseInstallOnlyNotForUpdatingPrefix.Length);
                _logger.LogWarning("Identified errant title prefix on application. Clearing the base install prefix for application: " + sccmApp.Title + " -> " + updatedTitle);
                sccmApp.Title = updatedTitle;
                app.InnerAppManObject = sccmApp;
                app.PutWithRetry();
                _logger.LogInformation("Errant base install prefix cleared");
            }
        }

        /// <summary>
        /// The user-category getters delegate with the type name "CatalogCategories"; the admin
        /// getters below use "AppCategories" in the same way.
        /// </summary>
        public IList<SmsCategory> GetUserCategories()
        {
            return this.GetCategories("CatalogCategories");
        }

        public async Task<List<SmsCategory>> GetUserCategoriesAsync()
        {
            return await GetCategoriesAsync("CatalogCategories").ConfigureAwait(false);
        }

        public SmsCategory? GetUserCategory(string categoryName)
        {
            return this.GetCategory(categoryName, "CatalogCategories");
        }

        public async Task<SmsCategory?> GetUserCategoryAsync(string categoryName)
        {
            return await GetCategoryAsync(categoryName, "CatalogCategories").ConfigureAwait(false);
        }

        /// <summary>
        /// Looks up a category by its CategoryInstance_UniqueID, not by name, and returns the first
        /// match. Both a null ID and an unmatched ID are logged and then raise
        /// ArgumentOutOfRangeException, which UpdateCategories relies on to skip unknown IDs.
        /// </summary>
        public SmsCategory GetCategory(string uniqueID)
        {
            if (uniqueID != null)
            {
                string query = $"SELECT LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID FROM SMS_CategoryInstance WHERE CategoryInstance_UniqueID='{EscapeWqlValue(uniqueID)}'";
                WqlQueryResultsObject results = ExecuteQuery(query);
                foreach (WqlResultObject category in results)
                {
                    return new SmsCategory(
                        category["LocalizedCategoryInstanceName"].StringValue,
                        category["CategoryInstanceID"].IntegerValue, 
                        category["CategoryInstance_UniqueID"].StringValue);
                }
            }
            _logger.LogError("Cannot retrieve SmsCategory with UniqueID=" + (uniqueID ?? "null"));
            throw new ArgumentOutOfRangeException("uniqueID");
        }

        public IList<SmsCategory> GetAdminCategories()
        {
            return this.GetCategories("AppCategories");
        }

        public async Task<List<SmsCategory>> GetAdminCategoriesAsync()
        {
            return await GetCategoriesAsync("AppCategories").ConfigureAwait(false);
        }

        public SmsCategory? GetAdminCategory(string categoryName)
        {
            return this.GetCategory(categoryName, "AppCategories");
        }

        public async Task<SmsCategory?> GetAdminCategoryAsync(string categoryName)
        {
            return await GetCategoryAsync(categoryName, "AppCategories").ConfigureAwait(false);
        }

        /// <summary>
        /// SCCM 2012: "ConfigMgr 2012 replaces the approval request feature in ConfigMgr 2007 SP1 with administrative categories"...
        /// https://docs.microsoft.com/en-us/configmgr/core/plan-design/changes/whats-new-in-version-2012#bk_changema
        /// </summary>
        /// <param name="categoryTypeName"></param>
        /// <returns></returns>
        private IList<SmsCategory> GetCategories(string categoryTypeName)
        {
            // Errors are logged rather than thrown, so the caller may receive an empty list, or a
            // partial one if reading fails partway through the results.
            List<SmsCategory> categories = new List<SmsCategory>();
            try
            {
                List<WqlResultObject> catList = GetFilteredInstances("SMS_CategoryInstance", "CategoryTypeName='" + categoryTypeName + "'", "LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID");
                foreach (WqlResultObject cat in catList)
                {
                    SmsCategory category = new SmsCategory(cat["LocalizedCategoryInstanceName"].StringValue, cat["CategoryInstanceID"].IntegerValue, cat["CategoryInstance_UniqueID"].StringValue);
                    categories.Add(category);
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting all " + categoryTypeName, ex);
            }
            return categories;
        }
        /// <summary>
        /// Unlike the synchronous version, this one has no catch, so query failures reach the
        /// awaiting caller.
        /// </summary>
        private async Task<List<SmsCategory>> GetCategoriesAsync(string categoryTypeName)
        {
            return 
                await GetFilteredInstancesAsync(SmsCategory.ClassName, 
                    "CategoryTypeName='" + categoryTypeName + "'", 
                    cat => (new SmsCategory(
                        cat["LocalizedCategoryInstanceName"].StringValue, 
                        cat["CategoryInstanceID"].IntegerValue, 
                        cat["CategoryInstance_UniqueID"].StringValue)),
                    "LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID", 
                    disposed: true).ConfigureAwait(false);
        }

        /// <summary>
        /// Backslashes are doubled before quotes are escaped; in the other order, the backslash
        /// added in front of each quote would be doubled too. For example, O'Brien\x becomes
        /// O\'Brien\\x. A null value returns null.
        /// </summary>
        private static string EscapeWqlValue(string value)
        {
            return value?.Replace("\\", "\\\\").Replace("'", "\\'");
        }
    }

}
