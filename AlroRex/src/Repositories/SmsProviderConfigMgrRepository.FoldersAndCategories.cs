/*
 * Reads and changes ConfigMgr console folders and application categories through WQL against the
 * SMS provider. Folder reads fetch flat rows of SMS_ObjectContainerNode with ObjectType=6000 and
 * link them into a tree by parent ID. Path lookups walk the path from root 0 one segment at a time
 * and create any folder that is missing, so a lookup can write to the server. Moving resolves the
 * destination path first and then calls SMS_ObjectContainerItem.MoveMembers. Category methods
 * query SMS_CategoryInstance by type name, "CatalogCategories" for user and "AppCategories" for
 * admin, and edits to an application are committed with PutWithRetry. Many methods log a failure
 * and return 0, an empty string or an empty list, but the path lookup, GetCategory and
 * DeleteCategory throw.
 */
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using AlroRex.ConfigMgr;
using AlroRex.Repositories.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace AlroRex.Repositories
{
    public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository
    {
        /// <summary>
        /// Runs one query for all folders of object type 6000, pairs each folder with its parent
        /// ID, and builds the tree below rootFolderId; the default 0 gives the top-level folders.
        /// Any exception is logged and an empty list is returned, so a failure looks the same as a
        /// server with no folders.
        /// </summary>
        public List<SmsConsoleFolder> GetConsoleFolderStructure(int rootFolderId = 0)
        {
            try
            {
                string query = "SELECT Name, ContainerNodeID, ParentContainerNodeID FROM SMS_ObjectContainerNode WHERE ObjectType=6000";
                WqlQueryResultsObject folders = ExecuteQuery(query);

                List<(SmsConsoleFolder folder, int parentId)> flatFolders = new List<(SmsConsoleFolder folder, int parentId)>();
                
                // A null result leaves the flat list empty, which gives an empty tree rather than
                // an error.
                if (folders != null)
                {
                    foreach (WqlResultObject folder in folders)
                    {
                        flatFolders.Add((new SmsConsoleFolder(
                            folder["Name"].StringValue,
                            folder["ContainerNodeID"].IntegerValue), 
                            folder["ParentContainerNodeID"].IntegerValue));
                    }
                }

                return BuildConsoleFolderTree(flatFolders, rootFolderId);            
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting ConfigMgr console folder structure", ex);
            }

            return new List<SmsConsoleFolder>();
        }

        /// <summary>
        /// Same filter, columns and tree build as the synchronous version, but the rows come from
        /// GetFilteredInstancesAsync with a projection that builds each (folder, parentId) pair.
        /// ConfigureAwait(false) lets the rest of the method run without returning to the caller's
        /// context.
        /// </summary>
        public async Task<List<SmsConsoleFolder>> GetConsoleFolderStructureAsync(int rootFolderId = 0)
        {
            try
            {
                List<(SmsConsoleFolder folder, int parentId)> flatFolders =
                    await GetFilteredInstancesAsync<(SmsConsoleFolder folder, int parentId)>(
                        SmsConsoleFolder.ClassName,
                        "ObjectType=6000",
                        (folder) => (
                            new SmsConsoleFolder(
                            folder["Name"].StringValue,
                            folder["ContainerNodeID"].IntegerValue),
                            folder["ParentContainerNodeID"].IntegerValue),
                            properties: "Name, ContainerNodeID, ParentContainerNodeID"
                    ).ConfigureAwait(false);

                return BuildConsoleFolderTree(flatFolders, rootFolderId);
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting ConfigMgr console folder structure", ex);
            }

            return new List<SmsConsoleFolder>();
        }

        /// <summary>
        /// Groups the flat rows by parent ID and recursively sets each folder's ChildFolders,
        /// starting from the children of rootFolderId. Example: rows (A, id 5, parent 0), (B, id 7,
        /// parent 5) and (C, id 9, parent 0) with root 0 give [A, C], where A.ChildFolders is [B]
        /// and C.ChildFolders is empty. Rows whose parent chain never reaches the root are left out
        /// of the result.
        /// </summary>
        internal static List<SmsConsoleFolder> BuildConsoleFolderTree(
            List<(SmsConsoleFolder folder, int parentId)> flatFolders,
            int rootFolderId)
        {
            // parent pointers → children lists
            var childrenByParentId = flatFolders
                .GroupBy(f => f.parentId)
                .ToDictionary(
                    g => g.Key,
                    g => g.Select(f => f.folder).ToList());

            // recursively attach children while keeping the original 
            // List<SmsConsoleFolder> signature callers expect
            List<SmsConsoleFolder> AttachChildren(int parentId)
            {
                // A parent with no entry is a leaf; it gets a new empty list, so every folder
                // reached by the walk ends with a non-null ChildFolders.
                if (!childrenByParentId.TryGetValue(parentId, out var children))
                    return new List<SmsConsoleFolder>();

                // Recursion goes one level deeper for each level of folder nesting.
                foreach (var child in children)
                    child.ChildFolders = AttachChildren(child.Id);

                return children;
            }

            return AttachChildren(rootFolderId);
        }

        /// <summary>
        /// Turns the package ID into the application's model name, then reads the container item
        /// for that instance key with object type 6000. It returns 0 when there is no row or when
        /// an error is logged. Because 0 is also the root folder ID, the result alone does not show
        /// which of these cases happened.
        /// </summary>
        public int GetConsoleFolderIDForApplicationByPackageID(string packageID)
        {
            try
            {
                string modelName = GetApplicationModelNameFromPackageId(packageID);
                WqlResultObject subfolder = GetFilteredInstance("SMS_ObjectContainerItem", "InstanceKey='" + EscapeWqlString(modelName) + "' AND ObjectType=6000", "ContainerNodeID");
                // The loop returns on its first item, so only the first matching container counts.
                foreach (WqlResultObject result in subfolder)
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
        /// Does the same lookup as the package-ID variant, but it takes the model name directly and
        /// filters on a different object type. It also returns 0 for both a missing row and a
        /// logged error.
        /// </summary>
        public int GetConsoleFolderIDForApplicationByModelName(string modelName)
        {
            try
            {
                WqlResultObject subfolder = GetFilteredInstance("SMS_ObjectContainerItem", "InstanceKey='" + EscapeWqlString(modelName) + "' AND ObjectType=31", "ContainerNodeID"); // use ObjectType=31 for HostedApplicationModel classified as an application (model)
                foreach (WqlResultObject result in subfolder)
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
        /// Get the ConfigMgr console folder ID from a folder path.
        /// </summary>
        /// <param name="folderPath">The folder path that will be seeked.</param>
        /// <returns>The ConfigMgr console folder ID.</returns>
        public int GetConsoleFolderId(string folderPath)
        {
            // Unlike most lookups here, failures are rethrown, so callers cannot mistake an
            // unresolved path for the root folder.
            try
            {
                _logger.LogDebug("Getting console folder ID for " + folderPath);

                // Only a whole leading "applications" segment is stripped, and case is ignored.
                // "ApplicationsOld\Tools" is kept as it is, so "ApplicationsOld" becomes an
                // ordinary folder name to find or create.
                if (folderPath.Equals("applications", StringComparison.InvariantCultureIgnoreCase) ||
                    folderPath.StartsWith("applications\\", StringComparison.InvariantCultureIgnoreCase))
                {
                    folderPath = folderPath.Substring("applications".Length);
                }

                // RemoveEmptyEntries drops the backslash left at the front by stripping, as well
                // as doubled or trailing separators, so "\Vendor\\Tools\" still gives two
                // segments.
                var arrayPath = folderPath.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
                int consoleFolderID = 0;
                foreach (var folderName in arrayPath)
                {
                    // Each segment is resolved under the previous one, starting from root 0.
                    // Missing segments are created, so this lookup can write to the server.
                    // Example: "Applications\Vendor\Tools" is stripped to "\Vendor\Tools", which
                    // gives ["Vendor", "Tools"]. An empty path, or "Applications" alone, returns
                    // 0. A failed segment gives 0, and then the lookup throws without resolving
                    // the rest of the path, so a failure is not taken for the root.
                    consoleFolderID = GetConsoleFolderId(folderName, consoleFolderID);
                    if (consoleFolderID == 0) throw new InvalidOperationException("The console folder " + folderName + " could not be found or created.");
                }

                return consoleFolderID;
            }
            catch (Exception ex)
            {
                // The logged path is the value after stripping, not the value the caller passed.
                _logger.LogException("while getting folderId for " + folderPath, ex);
                throw;
            }
        }

        /// <summary>
        /// Get the ConfigMgr console folder ID.
        /// </summary>
        /// <param name="folderName">The name of the folder that will be seeked.</param>
        /// <param name="parentNodeId">The ID of the parent folder.</param>
        /// <returns>The ConfigMgr console folder ID.</returns>
        private int GetConsoleFolderId(string folderName, int parentNodeId)
        {
            // Lists the child folders of parentNodeId and returns the ID of the first one whose
            // name matches, ignoring case with ordinal rules. If none matches, it creates the
            // folder. Errors here and in folder creation give 0, which the path walker treats as
            // failure.
            try
            {
                _logger.LogDebug($"Getting console folder ID for {folderName} with parentNodeId {parentNodeId}");

                List<WqlResultObject> folders = GetFilteredInstances("SMS_ObjectContainerNode", $"ParentContainerNodeID='{parentNodeId}' AND ObjectType=6000", "Name, ContainerNodeID");
                foreach (WqlResultObject subfolder in folders)
                {
                    string currentfolderName = subfolder["Name"]?.StringValue ?? string.Empty;
                    if (string.Equals(currentfolderName, folderName, StringComparison.OrdinalIgnoreCase))
                    {
                        // A missing ContainerNodeID on a matched row gives 0, so the path walker
                        // fails instead of going on from the root.
                        return subfolder["ContainerNodeID"]?.IntegerValue ?? 0;
                    }
                }

                // Names are compared without case, so "tools" matches an existing "Tools" and no
                // duplicate is created.
                return CreateConsoleFolder(folderName, parentNodeId);
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting console folder ID for " + folderName, ex);
            }

            return 0;
        }

        /// <summary>
        /// Returns the first ContainerNodeID for the instance key with object type 6000, or 0 when
        /// the key is in no folder. Unlike its sibling lookups, it returns -1 when an error is
        /// logged, so callers can tell a failure from not found.
        /// </summary>
        public int GetConsoleFolderIdByInstanceKey(string instanceKey)
        {
            try
            {
                string subfolderQuery = "SELECT ContainerNodeID FROM SMS_ObjectContainerItem WHERE InstanceKey='" + EscapeWqlString(instanceKey) + "' AND ObjectType=6000";
                WqlQueryResultsObject subfolder = ExecuteQuery(subfolderQuery);
                foreach (WqlResultObject instance in subfolder)
                {
                    int containerNodeId = instance["ContainerNodeID"].IntegerValue;
                    //get the first item

                    _logger.LogDebug($"Folder ID for application: {containerNodeId}");
                    return containerNodeId;
                }

                _logger.LogDebug("Application not found in subfolder");
                return 0;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting console folder ID by instance key", ex);
            }

            return -1;
        }

        /// <summary>
        /// Writes a new folder row under parentFolderId and returns its server-assigned ID, or 0
        /// when an error is logged. No check for an existing folder with the same name is made
        /// here; that check happens in the lookup that calls it.
        /// </summary>
        private int CreateConsoleFolder(string folderName, int parentFolderId)
        {
            try
            {
                WqlResultObject subfolder = CreateInstance("SMS_ObjectContainerNode");
                subfolder["Name"].StringValue = folderName;
                subfolder["ParentContainerNodeID"].IntegerValue = parentFolderId;
                subfolder["ObjectType"].IntegerValue = 6000;
                // Put creates the instance on the server, and Get then reloads it so the
                // ContainerNodeID assigned by the server can be read.
                subfolder.Put();
                subfolder.Get();

                return subfolder["ContainerNodeID"].IntegerValue;
            }
            catch (Exception ex)
            {
                _logger.LogException("while creating console folder", ex);
            }

            return 0;
        }

        /// <summary>
        /// Returns the folder's name. A missing folder logs a warning and an error logs an
        /// exception, and both return an empty string.
        /// </summary>
        public string GetFolderName(int folderId)
        {
            try
            {
                WqlResultObject folder = GetFilteredInstance("SMS_ObjectContainerNode", $"ContainerNodeID='{folderId}'", "Name");
                if (folder == null)
                {
                    _logger.LogWarning($"ConfigMgr folder with ID {folderId} not found");
                    return string.Empty;
                }

                return folder["Name"].StringValue;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting folder name", ex);
            }

            return string.Empty;
        }

        /// <summary>
         /// Move the ConfigMgr application to another ConfigMgr console folder.
         /// </summary>
         /// <param name="packageID">PackageID of the application that will determine the current ConfigMgr console folder.</param>
         /// <param name="destinationFolderPath">The path of the new ConfigMgr console folder.</param>
        public void MoveApplicationByPackageID(string packageID, string destinationFolderPath, int sourceFolderId = 0)
        {
            // Errors from the model-name lookup are logged and not rethrown, and the inner move
            // also logs its own errors, so callers get no signal that the move failed.
            try
            {
                string modelName = GetApplicationModelNameFromPackageId(packageID);
                MoveApplicationByModelName(modelName, destinationFolderPath, sourceFolderId);
            }
            catch (Exception ex)
            {
                _logger.LogException("while moving application by package ID", ex);
            }
        }


        /// <summary>
        /// Move the ConfigMgr application to another ConfigMgr console folder.
        /// </summary>
        /// <param name="modelName">Identifier of the application that will determine the old ConfigMgr console folder.</param>
        /// <param name="destinationFolderPath">The path of the new ConfigMgr console folder.</param>
        public void MoveApplicationByModelName(string modelName, string destinationFolderPath, int sourceFolderID = 0)
        {
            try
            {
                // Resolving the path can create missing folders. Those folders stay on the server
                // even if the move later fails, and a path that cannot be resolved throws to the
                // catch below.
                int destinationFolderID = GetConsoleFolderId(destinationFolderPath);

                var parameters = new Dictionary<string, object>();
                var instanceKeysArr = new string[1];

                // The move is skipped when the resolved destination equals sourceFolderID. With
                // the default source 0, that happens only when the path resolves to the root, for
                // example an empty path or "Applications".
                if (destinationFolderID != sourceFolderID)
                {
                    _logger.LogInformation($"Moving application from {sourceFolderID} to {destinationFolderID}");           
                    instanceKeysArr[0] = modelName;
                    parameters.Add("InstanceKeys", instanceKeysArr);
                    parameters.Add("ContainerNodeID", sourceFolderID);
                    parameters.Add("TargetContainerNodeID", destinationFolderID);
                    parameters.Add("ObjectType", 6000);

                    // MoveMembers takes an array of instance keys plus the source and target
                    // container IDs and the object type. Here it moves only this one model name.
                    WqlResultObject result = ExecuteMethod("SMS_ObjectContainerItem", "MoveMembers", parameters);
                    string returnValue = result.PropertyList["ReturnValue"];

		            // A ReturnValue of "0" counts as success; any other value is logged as the
		            // error code.
		            if (returnValue.ToString() == "0")
                        _logger.LogInformation($"Application moved to [{destinationFolderID}] {destinationFolderPath}");
                    else
                        _logger.LogError("Failed to move the application to [" + destinationFolderPath + "], error code:" + returnValue);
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
        /// Only adds categories and never removes them. User category IDs are compared with the
        /// first DisplayInfo entry, and admin IDs with the wrapper's CategoryIds. Each new ID is
        /// checked with GetCategory, which throws for an unknown ID; that error is logged and the
        /// ID is skipped. Except also drops duplicates in the input, so user IDs [a, b, b] on an
        /// application that has [a] add b once. There is no outer try, so a failure to load or
        /// commit the application reaches the caller.
        /// </summary>
        public void UpdateCategories(string packageId, List<string> adminCategoryIDs, List<string> userCategoryIDs)
        {
            var applicationMan = GetApplicationFromPackageId(packageId);
            Application application = (Application)applicationMan.InnerAppManObject;
            var wasModified = false;
            var missingUserCategoryIds = userCategoryIDs
                .Except(application.DisplayInfo[0].UserCategories); //we only account for the default en-US language
            foreach (var categoryUniqueId in missingUserCategoryIds)
            {
                try
                {
                    var categoryName = GetCategory(categoryUniqueId).Name;
                    _logger.LogInformation($"Adding a missing user category to {application.Title}: {categoryName}");
                    application.DisplayInfo[0].UserCategories.Add(categoryUniqueId);
                    wasModified = true;
                }
                catch (Exception ex)
                {
                    _logger.LogException("while retrieving an SmsCategory from his ID", ex);
                }
            }

            // Admin IDs are gathered first because CategoryIds is an array that has to be replaced
            // as a whole, not appended to in place.
            var missingAdminCategoryIds = new List<string>();
            foreach (var categoryUniqueId in adminCategoryIDs.Except(applicationMan.CategoryIds))
            {
                try
                {
                    var categoryName = GetCategory(categoryUniqueId).Name;
                    _logger.LogInformation($"Adding a missing admin category to {application.Title}: {categoryName}");
                    missingAdminCategoryIds.Add(categoryUniqueId);
                }
                catch (Exception ex)
                {
                    _logger.LogException("while retrieving an SmsCategory from his ID", ex);
                }
            }

            if (missingAdminCategoryIds.Any())
            {
                // Copies the current IDs, appends the new ones and assigns a new array, for
                // example [x] plus [y, z] gives [x, y, z].
                var newList = applicationMan.CategoryIds.ToList();
                newList.AddRange(missingAdminCategoryIds);
                applicationMan.CategoryIds = newList.ToArray();
            }

            // Commits only when at least one category was added, so an application that already
            // has them all is not written.
            if (wasModified || missingAdminCategoryIds.Any())
            {
                _logger.LogInformation("Committing changes…");
                // Assigns the edited Application back to the wrapper before PutWithRetry, so the
                // commit includes the user category changes as well as the admin ones.
                applicationMan.InnerAppManObject = application;
                applicationMan.PutWithRetry();
                _logger.LogInformation("Changes committed");
            }
        }

        /// <summary>
        /// Resolves the product content, then clears every admin category from each superseded
        /// application that has a package ID. Each application has its own try, so one failure is
        /// logged and the loop goes on to the rest.
        /// </summary>
        public void RemoveAdminCategories(ConfigMgrProductContentResolver contentResolver)
        {
            contentResolver.Resolve();

            foreach (var app in contentResolver.AppContents.Where(app => app.Superseded && !string.IsNullOrEmpty(app.PackageId)))
            {
                try
                {
                    _logger.LogDebug($"Found a superseded application: {app.PackageDirectory}");

                    AppManWrapper applicationMan = GetApplicationFromPackageId(app.PackageId);
                    // Applications that already have no admin categories are not written.
                    if (applicationMan.CategoryIds.Length != 0)
                    {
                        _logger.LogInformation($"Identified {applicationMan.CategoryIds.Length} Administrative Categories to be removed from {applicationMan.InnerAppManObject.Name}.");
                        foreach (string id in applicationMan.CategoryIds)
                        {
                            _logger.LogInformation($"Will remove category with ID " + id);
                        }
                        // Assigns an empty array, not null, so later reads of CategoryIds.Length
                        // stay valid.
                        applicationMan.CategoryIds = new string[] { };
                        applicationMan.PutWithRetry();
                    }
                    else
                    {
                        _logger.LogDebug($"No need to clear list of Administrative Categories for {applicationMan.InnerAppManObject.Name} because it is an empty list.");
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogException("while clearing administrative categories for retained applications", ex);
                }
            }
        }

        /// <summary>
        /// Admin categories use the AppCategories type; the user variant below uses
        /// CatalogCategories.
        /// </summary>
        public SmsCategory CreateAdminCategory(string name)
        {
            return CreateCategory(name, SmsCategory.CategoryType.AppCategories);
        }

        public SmsCategory CreateUserCategory(string name)
        {
            return CreateCategory(name, SmsCategory.CategoryType.CatalogCategories);
        }

        /// <summary>
        /// Builds a category with one localized-properties object and a unique ID of the form
        /// "&lt;type&gt;:&lt;new GUID&gt;", saves it, and returns its name, numeric ID and unique
        /// ID. No name check is made, so calling it twice with the same name creates two categories
        /// with different unique IDs. Errors are not caught.
        /// </summary>
        private SmsCategory CreateCategory(string name, SmsCategory.CategoryType categoryType)
        {
            WqlResultObject newCategory = CreateInstance("SMS_CategoryInstance");
            WqlResultObject newCategoryLocalProps = CreateInstance("SMS_Category_LocalizedProperties");
            newCategoryLocalProps["CategoryInstanceName"].StringValue = name;
            newCategoryLocalProps["LocaleID"].IntegerValue = 0; //if we specify another locale ID, the category will simply not show on the console nodes.
            newCategory["CategoryInstance_UniqueID"].StringValue = $"{categoryType}:{Guid.NewGuid()}";

            // The localized properties go in as an embedded object inside the category; they are
            // not saved on their own.
            newCategory["LocalizedInformation"].ObjectArrayValue = new object[] { newCategoryLocalProps.ManagedObject };
            newCategory["CategoryTypeName"].StringValue = categoryType.ToString();
            newCategory.Put();
            // Reloading after Put makes the CategoryInstanceID assigned by the server readable.
            newCategory.Get();

            int categoryId = newCategory["CategoryInstanceID"].IntegerValue;
            string uniqueId = newCategory["CategoryInstance_UniqueID"].StringValue;

            return new SmsCategory(name, categoryId, uniqueId);
        }

        /// <summary>
        /// instanceID is the numeric CategoryInstanceID, not the unique ID string, and it is used
        /// to build the object path. A category that is not found throws
        /// ArgumentOutOfRangeException instead of being ignored.
        /// </summary>
        public void DeleteCategory(string instanceID)
        {
            WqlResultObject instance = GetInstanceByIdentifier("SMS_CategoryInstance.CategoryInstanceID=" + instanceID);
            if (instance != null)
            {
                instance.Delete();
            }
            else
            {
                throw new ArgumentOutOfRangeException(nameof(instanceID));
            }
        }

        /// <summary>
        /// Strips the prefix from the application title, ignoring case, and commits only when the
        /// title starts with it. For example, "BASEINSTALLONLYNOTFORUPDATING_Tool" becomes "Tool".
        /// Titles without the prefix cause no write.
        /// </summary>
        public void ClearBaseInstallPrefix(string packageId)
        {
            const string baseinstallanotforupdatingPrefix = "baseinstallonlynotforupdating_";

            var applicationMan = GetApplicationFromPackageId(packageId);
            Application application = (Application)applicationMan.InnerAppManObject;
            ScriptInstaller scriptInstaller = application.DeploymentTypes.FirstOrDefault()?.Installer as ScriptInstaller;
            
            if (application.Title.StartsWith(baseinstallanotforupdatingPrefix, StringComparison.InvariantCultureIgnoreCase))
            {
                string cleanedTitle = application.Title.Substring(baseinstallanotforupdatingPrefix.Length);
                _logger.LogWarning($"Identified errant title prefix on application. Clearing the base install prefix for application: {application.Title} -> {cleanedTitle}");
                application.Title = cleanedTitle;
                applicationMan.InnerAppManObject = application;
                applicationMan.PutWithRetry();
                _logger.LogInformation("Errant base install prefix cleared");
            }
        }
                
        /// <summary>
        /// Get a list of User Categories currently existing in the SCCM server (CategoryInstance)
        /// </summary>
        public IList<SmsCategory> GetUserCategories()
        {
            return GetCategories("CatalogCategories");
        }

        public async Task<List<SmsCategory>> GetUserCategoriesAsync()
        {
            return await GetCategoriesAsync("CatalogCategories").ConfigureAwait(false);
        }

        /// <summary>
        /// Looks up one user category by name with the CatalogCategories type; the return type lets
        /// the result be null.
        /// </summary>
        public SmsCategory? GetUserCategory(string categoryName)
        {
            return GetCategory(categoryName, "CatalogCategories");
        }

        public async Task<SmsCategory?> GetUserCategoryAsync(string categoryName)
        {
            return await GetCategoryAsync(categoryName, "CatalogCategories").ConfigureAwait(false);
        }

        /// <summary>
        /// Finds a category by its unique ID and returns the first match. A null ID or no match is
        /// logged and throws ArgumentOutOfRangeException. UpdateCategories relies on that exception
        /// to skip unknown IDs.
        /// </summary>
        public SmsCategory GetCategory(string uniqueID)
        {
            if (uniqueID != null)
            {
                string query = "SELECT LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID FROM SMS_CategoryInstance WHERE CategoryInstance_UniqueID='" + EscapeWqlString(uniqueID) + "'";
                WqlQueryResultsObject categoryObject = ExecuteQuery(query);
                foreach (WqlResultObject instance in categoryObject)
                {
                    return new SmsCategory(
                            instance["LocalizedCategoryInstanceName"].StringValue,
                            instance["CategoryInstanceID"].IntegerValue,
                            instance["CategoryInstance_UniqueID"].StringValue
                        );
                }
            }

            _logger.LogError("Cannot retrieve SmsCategory with UniqueID=" + (uniqueID ?? "null"));
            throw new ArgumentOutOfRangeException(nameof(uniqueID));
        }

        /// <summary>
        /// Get a list of Administration Categories currently existing in the SCCM server (CategoryInstance)
        /// </summary>
        public IList<SmsCategory> GetAdminCategories()
        {
            return GetCategories("AppCategories");
        }

        public async Task<List<SmsCategory>> GetAdminCategoriesAsync()
        {
            return await GetCategoriesAsync("AppCategories").ConfigureAwait(false);
        }

        /// <summary>
        /// Looks up one admin category by name with the AppCategories type; the return type lets
        /// the result be null.
        /// </summary>
        public SmsCategory? GetAdminCategory(string categoryName)
        {
            return GetCategory(categoryName, "AppCategories");
        }

        public async Task<SmsCategory?> GetAdminCategoryAsync(string categoryName)
        {
            return await GetCategoryAsync(categoryName, "AppCategories").ConfigureAwait(false);
        }

        /// <summary>
        /// Reads every category of one type name. If an error occurs part way, the categories read
        /// so far are still returned along with the logged error, so the list may be partial or
        /// empty.
        /// </summary>
        private IList<SmsCategory> GetCategories(string categoryTypeName)
        {
            List<SmsCategory> categoryList = new List<SmsCategory>();
            try
            {
                List<WqlResultObject> categories = GetFilteredInstances("SMS_CategoryInstance", "CategoryTypeName='" + EscapeWqlString(categoryTypeName) + "'", "LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID");
                foreach (WqlResultObject category in categories)
                {
                    var cat = new SmsCategory(
                        category["LocalizedCategoryInstanceName"].StringValue,
                        category["CategoryInstanceID"].IntegerValue,
                        category["CategoryInstance_UniqueID"].StringValue);
                    categoryList.Add(cat);
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting all " + categoryTypeName, ex);
            }
            return categoryList;
        }

        /// <summary>
        /// Async counterpart that projects each row straight into an SmsCategory. Exceptions are
        /// not caught here, so they reach the awaiting caller.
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

    }


}
