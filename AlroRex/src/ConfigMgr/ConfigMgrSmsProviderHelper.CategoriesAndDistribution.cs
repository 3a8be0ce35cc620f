/*
 * Manages Configuration Manager applications and site objects through the SMS Provider: it moves
 * applications between console folders, adds or clears their user and administrative categories,
 * and creates, finds and deletes categories. It also distributes packages to distribution points
 * or groups, reads collection member counts, and switches update category subscriptions. Reads
 * build WQL queries whose string values pass through EscapeQueryValue. Writes modify a fetched or
 * newly created instance and then call Put or PutWithRetry. Most methods log failures and return
 * an empty, partial or default result, but DeleteCategory, GetCategory(uniqueID), the computer
 * count methods and DistributePackageToDPGroup let exceptions reach the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using System.Threading;
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using PelbeFen;
using VellaRix;
using TordeNia.ConfigMgr;
namespace AlroRex.ConfigMgr;

public partial class ConfigMgrSmsProviderHelper
{
    public void MoveApplicationByModelName(string modelName, string destinationFolderPath, int sourceFolderID = 0)
    {
        // Every failure, including folder lookup, is logged and swallowed, so callers cannot tell
        // from the return whether the move happened.
        try
        {
            var targetContainerNodeId = GetConsoleFolderId(destinationFolderPath);
            var inParams = new Dictionary<string, object>();
            // The move is skipped when the resolved destination ID equals the caller's source ID.
            // With the default source of 0, a destination that resolves to 0 counts as already in
            // place.
            if (targetContainerNodeId != sourceFolderID)
            {
                Logger.Write($"Moving application from {sourceFolderID} to {targetContainerNodeId}");
                var products = new[] { modelName };
                inParams.Add("InstanceKeys", products);
                // The caller's sourceFolderID, not a looked-up value, is sent as the current
                // container, so it must match where the application actually sits.
                inParams.Add("ContainerNodeID", sourceFolderID);
                inParams.Add("TargetContainerNodeID", targetContainerNodeId);
                inParams.Add("ObjectType", 6000);

                // Invoke method

                var test = ExecuteMethod("SMS_ObjectContainerItem", "MoveMembers", inParams);
                {
                    var returnCode = test.PropertyList["ReturnValue"];

                    // ReturnValue is compared as text, so only a value that prints as "0" counts
                    // as success; any other value is logged as an error code.
                    if (returnCode.ToString() == "0")
                        Logger.Write($"Application moved to [{targetContainerNodeId}] {destinationFolderPath}");
                    else
                        Logger.Write("Failed to move the application to [" + destinationFolderPath + "], error code:" +
                                     returnCode, Logger.Severity.Errors);
                }
            }
            else
            {
                Logger.Write("The application already exists in the destination folder [ModelName: " + modelName +
                             "] [FolderPath: " + destinationFolderPath + "]", Logger.Severity.Debug);
            }
        }
        catch (Exception ex)
        {
            Logger.WriteException("while moving the ConfigMgr application to " + destinationFolderPath, ex);
        }
    }

    /// <summary>
    /// Adds only the missing categories and never removes any. Unknown IDs are logged and skipped.
    /// The application is written back once, and only if something was added.
    /// </summary>
    public void UpdateCategories(string packageId, List<string> adminCategoryIDs, List<string> userCategoryIDs)
    {
        // Obtain the application to be modified, both as an AppManWrapper (WQL) and the legacy Application type
        var wrapper = GetApplicationFromPackageId(packageId);
        // User categories live on the deserialized Application's first DisplayInfo entry, while
        // admin categories live on the wrapper's CategoryIds array. The two kinds are updated
        // through different objects.
        var application = (Application)wrapper.InnerAppManObject;

        var applicationWasChanged = false;

        // Iterate over the selected user categories; see if they exist; and if not, add them
        foreach (var userCategoryId in userCategoryIDs.Except(
                     application.DisplayInfo[0].UserCategories))
        {
            try
            {
                // GetCategory throws when no category has this unique ID. The catch below then
                // skips the ID, so only categories that exist on the site are added.
                var category = GetCategory(userCategoryId);
                Logger.Write($@"Adding a missing user category to {application.Title}: {category.Name}");
                application.DisplayInfo[0].UserCategories.Add(userCategoryId);
                applicationWasChanged = true;
            }
            catch (Exception ex)
            {
                Logger.WriteException(@"while retrieving an SmsCategory from his ID", ex);
            }
        }

        var adminCategoriesToAdd =
            new List<string>(); // Because it's easier to determine whether to change this first than last
        // Admin IDs are first collected in a list because CategoryIds is an array. It is rebuilt
        // once below instead of being grown per ID.
        foreach (var adminCategoryId in adminCategoryIDs.Except(wrapper.CategoryIds))
        {
            try
            {
                var category = GetCategory(adminCategoryId);
                Logger.Write($@"Adding a missing admin category to {application.Title}: {category.Name}");
                adminCategoriesToAdd.Add(adminCategoryId);
            }
            catch (Exception ex)
            {
                Logger.WriteException(@"while retrieving an SmsCategory from his ID", ex);
            }
        }

        if (adminCategoriesToAdd.Any())
        {
            // Copies the current IDs, appends the new ones and assigns a new array, so existing
            // admin categories keep their order ahead of the added ones.
            var newAdminCategories = wrapper.CategoryIds.ToList();
            newAdminCategories.AddRange(adminCategoriesToAdd);
            wrapper.CategoryIds = newAdminCategories.ToArray();
        }

        if (applicationWasChanged || adminCategoriesToAdd.Any())
        {
            Logger.Write(@"Committing changes…");
            // Reassigns the modified Application to the wrapper before the write, so the user
            // category changes are included in the put along with the new CategoryIds.
            wrapper.InnerAppManObject = application;
            wrapper.PutWithRetry();
            Logger.Write(@"Changes committed");
        }
    }

    /// <summary>
    /// Resolve must run first because AppContents is read right after it. Only superseded entries
    /// that have a package ID are touched.
    /// </summary>
    public void RemoveAdminCategories(ConfigMgrProductContentResolver contentResolver)
    {
        contentResolver.Resolve();

        foreach (var app in contentResolver.AppContents.Where(app =>
                     app.Superseded && !string.IsNullOrEmpty(app.PackageId)))
        {
            // Each application is handled in its own try, so one failure is logged and the
            // remaining superseded applications are still processed.
            try
            {
                Logger.Write($@"Found a superseded application: {app.PackageDirectory}", Logger.Severity.Debug);
                var wrapper = GetApplicationFromPackageId(app.PackageId);
                // Writing to the provider happens only when there is something to clear, which
                // avoids a put for applications with no admin categories.
                if (wrapper.CategoryIds.Length > 0)
                {
                    Logger.Write(
                        $@"Identified {wrapper.CategoryIds.Length} Administrative Categories to be removed from {wrapper.InnerAppManObject.Name}.");
                    foreach (var id in wrapper.CategoryIds) Logger.Write(@"Will remove category with ID " + id);
                    // An empty array, not null, is assigned to remove all administrative
                    // categories.
                    wrapper.CategoryIds = new string[0];
                    wrapper.PutWithRetry();
                }
                else
                {
                    Logger.Write(@"No need to clear list of Administrative Categories for " +
                                 wrapper.InnerAppManObject.Name + @" because it is an empty list.",
                        Logger.Severity.Debug);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException(@"while clearing administrative categories for retained applications", ex);
            }
        }
    }

    public SmsCategory CreateAdminCategory(string name)
    {
        return CreateCategory(name, SmsCategory.CategoryType.AppCategories);
    }

    public SmsCategory CreateUserCategory(string name)
    {
        return CreateCategory(name, SmsCategory.CategoryType.CatalogCategories);
    }

    /// <summary>
    /// Builds a new category instance with one localized name entry and saves it, then reads it
    /// back to return its site-assigned numeric ID together with its unique ID.
    /// </summary>
    private SmsCategory CreateCategory(string name, SmsCategory.CategoryType categoryType)
    {
        var category = CreateInstance("SMS_CategoryInstance");
        var localizedInfo = CreateInstance("SMS_Category_LocalizedProperties");
        localizedInfo["CategoryInstanceName"].StringValue = name;
        // The localized name is stored under locale ID 0.
        localizedInfo["LocaleID"].IntegerValue = 0;
        // The unique ID is the enum name, a colon and a fresh GUID, for example "AppCategories:"
        // followed by a new GUID. Each call therefore makes a new category even if the name
        // already exists.
        category["CategoryInstance_UniqueID"].StringValue = string.Format("{0}:{1}", categoryType, Guid.NewGuid());
        category["LocalizedInformation"].ObjectArrayValue = new object[] { localizedInfo.ManagedObject };
        category["CategoryTypeName"].StringValue = categoryType.ToString();
        category.Put();
        // CategoryInstanceID is assigned by the provider on Put, so it is only readable after this
        // Get.
        category.Get(); // needed when we refer to the ID of an attribute for an instance that existed before the Get() call.

        var instanceId = category["CategoryInstanceID"].IntegerValue;
        var uniqueId = category["CategoryInstance_UniqueID"].StringValue;

        return new SmsCategory(name, instanceId, uniqueId);
    }

    public void DeleteCategory(string instanceID)
    {
        // The ID is appended to the object path without quoting or escaping.
        var category = GetInstanceByIdentifier("SMS_CategoryInstance.CategoryInstanceID=" + instanceID);
        if (category != null)
        {
            category.Delete();
        }
        else
        {
            // Both a missing category and a null lookup result raise ArgumentOutOfRangeException,
            // so callers must catch it when deleting IDs that may be gone.
            throw new ArgumentOutOfRangeException("instanceID");
        }
    }

    /// <summary>
    ///     Gets a list of all the user categories defined in the site.
    /// </summary>
    public IList<SmsCategory> GetUserCategories()
    {
        // The type name must equal the stored CategoryTypeName, which CreateCategory sets from the
        // enum name.
        return GetCategories("CatalogCategories");
    }

    /// <summary>
    ///     Finds the user category matching the given display name.
    /// </summary>
    /// <param name="categoryName">The display name to look for.</param>
    /// <returns>The matching category, or <c>null</c> if there is no matching category.</returns>
    public SmsCategory? GetUserCategory(string categoryName)
    {
        // Delegates to the internal name lookup, which returns the first match or null and never
        // throws.
        return GetCategory(categoryName, "CatalogCategories");
    }

    /// <summary>
    ///     Gets an <see cref="SmsCategory" /> for a specified unique Id.
    /// </summary>
    /// <param name="uniqueID">The unique ID of the category to retrieve.</param>
    /// <returns>The result with the specified Id.</returns>
    public SmsCategory GetCategory(string uniqueID)
    {
        // A null ID skips the query and falls through to the same log-and-throw path as an ID with
        // no match.
        if (uniqueID != null)
        {
            var query =
                $"SELECT LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID FROM SMS_CategoryInstance WHERE CategoryInstance_UniqueID='{EscapeQueryValue(uniqueID)}'";
            // Returns from inside the loop, so only the first result is used. The loop body runs
            // only if a result exists.
            foreach (WqlResultObject wqlResultObject in ExecuteQuery(query))
                return new SmsCategory(wqlResultObject["LocalizedCategoryInstanceName"].StringValue,
                    wqlResultObject["CategoryInstanceID"].IntegerValue,
                    wqlResultObject["CategoryInstance_UniqueID"].StringValue);
        }

        Logger.Write("Cannot retrieve SmsCategory with UniqueID=" + (uniqueID ?? "null"), Logger.Severity.Errors);
        // Throws instead of returning null. UpdateCategories relies on this to skip unknown IDs
        // through its catch blocks.
        throw new ArgumentOutOfRangeException(nameof(uniqueID));
    }

    /// <summary>
    ///     Gets a list of all the administrative categories defined in the site.
    /// </summary>
    public IList<SmsCategory> GetAdminCategories()
    {
        // Uses the same type name string that CreateAdminCategory stores through the AppCategories
        // enum value.
        return GetCategories("AppCategories");
    }

    /// <summary>
    ///     Finds the administrative category matching the given display name.
    /// </summary>
    /// <param name="categoryName">The display name to look for.</param>
    /// <returns>The matching category, or <c>null</c> if there is no matching category.</returns>
    public SmsCategory? GetAdminCategory(string categoryName)
    {
        return GetCategory(categoryName, "AppCategories");
    }

    /// <summary>
    /// The type name is concatenated without escaping, and callers in this class pass only fixed
    /// literals.
    /// </summary>
    private IList<SmsCategory> GetCategories(string categoryTypeName)
    {
        var result = new List<SmsCategory>();

        try
        {
            // Only the three columns needed to build an SmsCategory are requested from each
            // instance.
            foreach (var instance in GetFilteredInstances("SMS_CategoryInstance",
                         "CategoryTypeName='" + categoryTypeName + "'",
                         "LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID"))
            {
                var category = new SmsCategory(instance["LocalizedCategoryInstanceName"].StringValue,
                    instance["CategoryInstanceID"].IntegerValue,
                    instance["CategoryInstance_UniqueID"].StringValue);
                result.Add(category);
            }
        }
        catch (Exception ex)
        {
            // A failed query is only logged, so the caller gets an empty list or whatever was
            // collected before the failure.
            Logger.WriteException("while getting all " + categoryTypeName, ex);
        }

        return result;
    }

    /// <summary>
    /// Returns the first category whose type and display name both match, or null. A failed query
    /// is logged as an exception and also reported as not found.
    /// </summary>
    internal SmsCategory? GetCategory(string categoryName, string categoryTypeName)
    {
        try
        {
            foreach (var instance in GetFilteredInstances("SMS_CategoryInstance",
                         "CategoryTypeName='" + categoryTypeName + "' AND LocalizedCategoryInstanceName='" +
                         EscapeQueryValue(categoryName) + "'",
                         "LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID"))
            {
                // Returning inside the loop means duplicate display names resolve to whichever
                // instance the provider lists first.
                return new SmsCategory(instance["LocalizedCategoryInstanceName"].StringValue,
                    instance["CategoryInstanceID"].IntegerValue,
                    instance["CategoryInstance_UniqueID"].StringValue);
            }
        }
        catch (Exception ex)
        {
            Logger.WriteException(
                "while getting a category of type " + categoryTypeName + " with name " + categoryName, ex);
        }

        // Reached both when nothing matched and after an exception, so the warning does not by
        // itself mean the category is absent.
        Logger.Write("Unable to find a category with type " + categoryTypeName + " and name " + categoryName,
            Logger.Severity.Warning);
        return null;
    }

    /// <summary>
    /// Groups come back ordered by name. A null result set gives an empty list, and an exception
    /// returns the groups read before it.
    /// </summary>
    public IEnumerable<SmsDistributionPointGroup> GetSmsDistributionPointGroup()
    {
        List<SmsDistributionPointGroup> result = new();

        try
        {
            var query =
                "Select GroupID, Name, Description, MemberCount From SMS_DistributionPointGroup Order By Name";
            IResultObject resultObjects = ExecuteQuery(query);

            if (resultObjects != null)
                foreach (IResultObject wqlResult in resultObjects)
                {
                    var dpGroup = new SmsDistributionPointGroup(
                        wqlResult.PropertyList["Name"],
                        wqlResult.PropertyList["Description"],
                        Convert.ToInt32(wqlResult.PropertyList["MemberCount"]),
                        wqlResult.PropertyList["GroupID"]);
                    result.Add(dpGroup);
                }

            return result;
        }
        catch (Exception ex)
        {
            Logger.WriteException("while getting all distribution point groups", ex);
            return result;
        }
    }

    /// <summary>
    ///     Get SmsDistributionPointGroup based on the name
    /// </summary>
    /// <param name="name">
    ///     Name of the DP Group
    /// </param>
    public SmsDistributionPointGroup GetDpGroupByName(string name)
    {
        // Need to escape single quotes
        var escapedName = _connectionManager.EscapeQueryString(name, ConnectionManagerBase.EscapeQuoteType.SingleQuote);

        try
        {
            var query =
                $@"Select GroupID, Name From SMS_DistributionPointGroup Where Name = '{escapedName}'";
            IResultObject? resultObjects = ExecuteQuery(query);

            // Only the first group with this exact name is returned.
            foreach (IResultObject wqlResult in resultObjects)
            {
                var dpGroup = new SmsDistributionPointGroup(wqlResult.PropertyList["Name"],
                    wqlResult.PropertyList["GroupID"]);
                return dpGroup;
            }
        }
        catch (Exception ex)
        {
            Logger.WriteException("while resolving Distribution Point Group based on name of " + name, ex);
        }

        // When no group matches or the query fails, a group built from the name alone is returned.
        // The result is never null, so callers cannot detect a miss by a null check.
        return new SmsDistributionPointGroup(name); // Fall-through default
    }

    /// <summary>
    /// Creates one SMS_DistributionPoint record per server that holds the distribution point role.
    /// It returns the names of the servers where the record was saved; failed servers are logged
    /// and left out.
    /// </summary>
    public List<string> DistributePackageToAllDPs(string packageID)
    {
        var result = new List<string>();
        var dps = GetAllDPs();
        foreach (var server in dps)
        {
            try
            {
                var dp = CreateInstance("SMS_DistributionPoint");
                dp["PackageID"].StringValue = packageID;
                // The server's NAL path and site code from the resource list tie the new record to
                // that specific distribution point.
                dp["ServerNALPath"].StringValue = server["NALPath"].StringValue;
                dp["SiteCode"].StringValue = server["SiteCode"].StringValue;
                dp.Put();
                // Reads the saved record back after Put. A failure in either call skips adding the
                // server name.
                dp.Get();
                result.Add(server["ServerName"].StringValue);
            }
            catch (Exception ex)
            {
                Logger.WriteException(
                    $@"while distributing package to {server["ServerName"].StringValue}", ex);
            }
        }

        return result;
    }

    /// <summary>
    /// For each group it calls AddPackages on the first instance matching the group ID and records
    /// that group's Name. Exceptions are not caught here and stop the whole loop.
    /// </summary>
    public List<string> DistributePackageToDPGroup(string packageID,
        ref List<SmsDistributionPointGroup> dpGroupList)
    {
        var result = new List<string>();
        foreach (var dpGroup in dpGroupList)
        {
            // The query filters SMS_DistributionPointGroup by group ID, so each pass is expected
            // to yield the group itself. Its AddPackages method is then invoked.
            var dpServers = GetFilteredInstances("SMS_DistributionPointGroup",
                @"GroupId='" + EscapeQueryValue(dpGroup.GroupId) + @"'",
                "*");
            foreach (var server in dpServers)
            {
                var methodResult =
                    server.ExecuteMethod("AddPackages", new Dictionary<string, object> { { "PackageIDs", new[] { packageID } } }) as WqlArrayItems;

                object value = methodResult.PropertyList["ReturnValue"];
                // A missing ReturnValue skips the group without recording it. Any non-null value,
                // whatever its number, counts as added.
                if (value == null)
                    break;
                result.Add(server["Name"].StringValue);
                // Stops after the first instance either way, so at most one name is added per
                // group.
                break;
            }
        }

        return result;
    }

    /// <summary>
    ///     Returns a collection of DP servers
    /// </summary>
    public List<WqlResultObject> GetAllDPs()
    {
        // Distribution point servers are found by role name in the site's system resource list.
        // Every column is fetched because callers read NALPath, SiteCode and ServerName.
        return GetFilteredInstances("SMS_SystemResourceList", "RoleName=\'SMS Distribution Point\'", "*");
    }

    /// <summary>
    ///     Returns the number of members in the given collection.
    /// </summary>
    public int GetComputerCount(string collectionId)
    {
        // A null, empty or whitespace ID falls back to the fixed collection ID below.
        if (string.IsNullOrWhiteSpace(collectionId))
        {
            collectionId = "SMSDM003";
        }

        try
        {
            var instance =
                GetFilteredInstance("SMS_Collection", $"CollectionID=\'{EscapeQueryValue(collectionId)}\'", "MemberCount");

            // A missing collection returns 0 with a warning. A query failure is instead logged and
            // rethrown, so callers must tell 0 apart from an exception.
            if (instance is null)
            {
                Logger.Write(
                    $@"Unable to gather the computer count from CollectionId {collectionId} - this is expected if the Publisher is remote from the Site Server and Read Collection is not configured.",
                    Logger.Severity.Warning);
                return 0;
            }

            return instance["MemberCount"].IntegerValue;
        }
        catch (Exception ex)
        {
            Logger.WriteException($@"while querying the computer count of collectionId {collectionId}.", ex);
            throw;
        }
    }

    /// <summary>
    /// Same flow as GetComputerCount, but always against one fixed collection ID.
    /// </summary>
    public int GetTotalComputerCount()
    {
        try
        {
            var instance =
                GetFilteredInstance("SMS_Collection", $"CollectionID = 'SMS00001'", "MemberCount");

            if (instance is null)
            {
                Logger.Write(
                    $@"Unable to gather the computer count from CollectionId SMS00001 - this is expected if the Publisher is remote from the Site Server and Read Collection is not configured.",
                    Logger.Severity.Warning);
                return 0;
            }

            return instance["MemberCount"].IntegerValue;
        }
        catch (Exception ex)
        {
            Logger.WriteException($@"while querying the computer count of collectionId SMS00001.", ex);
            throw;
        }
    }

    /// <summary>
    ///     Queries for the Product instance based on the product name
    /// </summary>
    /// <param name="productName">
    ///     Localized Category Instance Name
    /// </param>
    /// <returns>
    ///     List of matching update category instances
    /// </returns>
    public List<SmsUpdateCategoryInstance> GetProductList(string productName)
    {
        // Returns every update category instance whose localized name matches exactly. An empty
        // list means no match or a failed query.
        List<SmsUpdateCategoryInstance> productIdList = new();
        try
        {
            var query =
                "SELECT CategoryInstanceID, CategoryInstance_UniqueID, CategoryTypeName, LocalizedCategoryInstanceName, IsSubscribed FROM SMS_UpdateCategoryInstance WHERE LocalizedCategoryInstanceName = '" +
                EscapeQueryValue(productName) + "'";

            foreach (WqlResultObject wqlResults in ExecuteQuery(query))
                if (wqlResults != null)
                {
                    // Enum.Parse throws on a type name the enum does not define. The outer catch
                    // then ends the whole loop and returns only the products read so far.
                    var categoryTypeName =
                        (Enums.SmsCategoryTypeName)Enum.Parse(typeof(Enums.SmsCategoryTypeName),
                            wqlResults["CategoryTypeName"].StringValue);
                    SmsUpdateCategoryInstance product = new(wqlResults["CategoryInstanceID"].IntegerValue,
                        wqlResults["CategoryInstance_UniqueID"].StringValue,
                        wqlResults["LocalizedCategoryInstanceName"].StringValue, categoryTypeName,
                        wqlResults["IsSubscribed"].BooleanValue);
                    productIdList.Add(product);
                }
        }
        catch (Exception ex)
        {
            Logger.WriteException($"while querying for product based on name: {productName}", ex);
        }

        return productIdList;
    }

    /// <summary>
    ///     Enable a RallaTix catalog
    /// </summary>
    /// <param name="productName">
    ///     Name of the catalog that needs to be Enabled
    /// </param>
    public void EnableProduct(string productName)
    {
        // Subscribes every update category with this exact localized name, not just the first.
        // Errors are logged with guidance to enable the product manually.
        var wqlQuery = "SELECT * FROM SMS_UpdateCategoryInstance WHERE LocalizedCategoryInstanceName = '" +
                       EscapeQueryValue(productName) + "'";

        try
        {
            foreach (WqlResultObject wqlResult in ExecuteQuery(wqlQuery))
            {
                var categoryInstanceId = wqlResult.PropertyList["CategoryInstanceID"];
                var localizedCategoryInstanceName = wqlResult.PropertyList["LocalizedCategoryInstanceName"];
                var isSubscribed = wqlResult.PropertyList["IsSubscribed"];
                Logger.Write(
                    $"Identified Update Category - [Name: {localizedCategoryInstanceName}] [Id: {categoryInstanceId}] [IsSubscribed: {isSubscribed}]",
                    isSubscribed == "True" ? Logger.Severity.Information : Logger.Severity.Warning);
                wqlResult["IsSubscribed"].BooleanValue = true;
                // Put writes the changed IsSubscribed value back to the provider for this
                // instance.
                wqlResult.Put();

                Logger.Write(
                    $"[Name: {localizedCategoryInstanceName}] [Id: {categoryInstanceId}] Update Category has been enabled in ConfigMgr");
            }
        }
        catch (Exception ex)
        {
            Logger.WriteException(
                "while attempting to enable RallaTix update category in ConfigMgr. Please enable the product manually according to the setup docs.",
                ex, kbUrl: @"https://docs.rallatix.com/installation-guides/configmgr/updates");
        }
    }

    /// <summary>
    ///     Re-query for the product and wait for it to return
    /// </summary>
    /// <param name="productName">
    ///     Name of the Category Instance Name (the name of the product)
    /// </param>
    public bool WaitForProductToExist(string productName)
    {
        // Polls once a second. The loop stops on the first successful check or after 121 checks,
        // when counter reaches 121, so the wait lasts about two minutes at most.
        var productExists = false;
        var counter = 0;

        do
        {
            // The sleep comes before the first check, so even a product that already exists costs
            // one second.
            Thread.Sleep(1000);
            productExists = TestProductExists(productName);
            counter++;
        } while (!productExists && counter <= 120);

        return productExists;
    }

    private bool TestProductExists(string productName)
    {
        // GetProductList swallows query errors and returns an empty list, so a failing query looks
        // the same as a missing product and keeps the wait loop polling.
        return GetProductList(productName).Any();
    }

    /// <summary>
    ///     Enable / Disable a RallaTix catalog
    /// </summary>
    /// <param name="uniqueId">
    ///     Unique ID of the catalog that needs to be Enabled or Disabled
    /// </param>
    /// <param name="enabled">
    ///     (bool) True for Enable, False for Disable
    /// </param>
    public void SetProductState(string uniqueId, bool enabled)
    {
        // Matches by unique ID, so normally one instance is changed, unlike EnableProduct, which
        // matches by display name.
        var wqlQuery = $"SELECT * FROM SMS_UpdateCategoryInstance WHERE CategoryInstance_UniqueID = '{EscapeQueryValue(uniqueId)}'";

        try
        {
            foreach (WqlResultObject wqlResult in ExecuteQuery(wqlQuery))
            {
                var categoryInstanceId = wqlResult["CategoryInstanceID"].IntegerValue;
                var localizedCategoryInstanceName = wqlResult["LocalizedCategoryInstanceName"].StringValue;
                var isSubscribed = wqlResult["IsSubscribed"].BooleanValue;
                Logger.Write(
                    $"Identified Update Category - [Name: {localizedCategoryInstanceName}] [Id: {categoryInstanceId}] [IsSubscribed: {isSubscribed}]",
                    isSubscribed ? Logger.Severity.Information : Logger.Severity.Warning);
                // The requested state is written even when it already matches, so a repeated call
                // still issues a Put.
                wqlResult["IsSubscribed"].BooleanValue = enabled;
                wqlResult.Put();

                Logger.Write(
                    $"[Name: {localizedCategoryInstanceName}] [Id: {categoryInstanceId}] Update Category has been {(enabled ? "enabled" : "disabled")} in ConfigMgr");
            }
        }
        catch (Exception ex)
        {
            Logger.WriteException(
                $"while attempting to {(enabled ? "enable" : "disable")} RallaTix update category in ConfigMgr.",
                ex, kbUrl: @"https://docs.rallatix.com/installation-guides/configmgr/updates");
        }
    }

    public bool TestCertManagement()
    {
        // Returns true only when the EnableThirdPartyUpdates embedded property holds "3". Any
        // other value, including "1" or an unlisted one, gives false; only "1" and "3" are logged.
        var isAutoManaged = false;
        var results = GetFilteredInstance("SMS_SCI_Component",
            "ItemName='SMS_WSUS_SYNC_MANAGER|SMS Site Server'", "*").EmbeddedProperties;

        if (results.ContainsKey("EnableThirdPartyUpdates"))
        {
            // Values are compared as text against the two cases in the switch below.
            var cert = results["EnableThirdPartyUpdates"].PropertyList["Value"];
            switch (cert)
            {
                case "1":
                    Logger.Write(
                        "ConfigMgr is configured to manually manage the code signing certificate.");
                    isAutoManaged = false;
                    break;

                case "3":
                    Logger.Write("ConfigMgr is configured to manage the code signing certificate automatically.");
                    isAutoManaged = true;
                    break;
            }
        }
        else
        {
            Logger.Write("EnableThirdPartyUpdates property not found in ConfigMgr configuration.", Logger.Severity.Errors);
            return false;
        }

        return isAutoManaged;
    }

    private string EscapeQueryValue(string value)
    {
        // A null value stays null instead of being escaped, so interpolating it into a query
        // leaves an empty value between the quotes. Non-null values have their single quotes
        // escaped by the connection manager for use inside single-quoted WQL literals.
        return value == null
            ? null
            : _connectionManager.EscapeQueryString(value, ConnectionManagerBase.EscapeQuoteType.SingleQuote);
    }
}
