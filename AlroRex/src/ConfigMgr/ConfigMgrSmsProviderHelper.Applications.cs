/*
 * Reads and changes Configuration Manager applications, deployment types and content through the
 * SMS Provider with WQL queries. Most read methods build a filter string, pass it to
 * GetAllInstances, GetFilteredInstances, GetFilteredInstance, ExecuteQuery or
 * GetInstanceByIdentifier, and on failure log the exception and return null, an empty list or an
 * empty string. Package-based work follows one path: GetApplicationModelNameFromPackageId finds
 * the model name, and GetApplicationFromModelName loads and wraps the application.
 * UpdateContentPath, CopyApplication, RefreshPackage and TestPackageExistsByPackageId all use that
 * path, and all but RefreshPackage first set the static NamedObject.DefaultScope from
 * _connectionManager. Where several content revisions exist, the one with the highest ContentID is
 * treated as the newest.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Management;
using System.Data;
using Microsoft.Win32;

using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ApplicationManagement.Serialization;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.ExpressionEvaluation;

using VellaRix;
using TordeNia.ConfigMgr;

namespace AlroRex.ConfigMgr
{
    public partial class ConfigMgrSmsProviderHelper
    {
        /// <summary>
        /// Create a copy of supersedence relationships
        /// </summary>
        /// <param name="oldDeploymentType"></param>
        /// <param name="newDeploymentType"></param>
        /// <seealso cref="https://msdn.microsoft.com/en-us/library/jj667168.aspx" />
        internal static void CopySupersedenceRelationships(DeploymentType oldDeploymentType, DeploymentType newDeploymentType)
        {
            // The null checks are nested with oldDeploymentType first, so when both arguments are
            // null the exception names oldDeploymentType.
            if (oldDeploymentType != null)
            {
                if (newDeploymentType != null)
                {
                    // Any returns false on an empty Supersedes collection, so nothing is added to
                    // newDeploymentType and only a debug line is written.
                    if (oldDeploymentType.Supersedes.Any<DeploymentTypeRule>())
                    {
                        foreach (var supersedence in oldDeploymentType.Supersedes)
                        {
                            // Each rule is added to newDeploymentType's collection; rules already
                            // on newDeploymentType are neither removed nor compared, so calling
                            // this twice for the same pair adds every rule a second time.
                            newDeploymentType.Supersedes.Add(supersedence);
                        }

                        // The count is read from the old deployment type, so it reports how many
                        // rules were offered for copying.
                        Logger.Write(string.Format(@"A total of {0} supersedence relationships copied forward", oldDeploymentType.Supersedes.Count), Logger.Severity.Debug);
                    }
                    else
                    {
                        Logger.Write(string.Format(@"No supersedence relationships found to copy forward from {0} with id {1}", oldDeploymentType.Name, oldDeploymentType.Id), Logger.Severity.Debug);
                    }
                }
                else
                {
                    throw new ArgumentNullException("newDeploymentType", "Parameter newDeploymentType cannot be null.");
                }
            }
            else
            {
                throw new ArgumentNullException("oldDeploymentType", "Parameter oldDeploymentType cannot be null.");
            }
        }

        public List<WqlResultObject> GetAllCMApps()
        {
            try
            {
                // Unlike most lookups here, this returns null rather than an empty list when the
                // query fails, so callers must check for null before iterating.
                return GetAllInstances("SMS_ApplicationLatest");
            }
            catch (Exception doh)
            {
                Logger.WriteException("while retreiving ConfigMgr applications:", doh);
                return null;
            }
        }

        public List<WqlResultObject> GetDeploymentTypeDependencies(int deploymentTypeCIID, int applicationCIID)
        {
            List<WqlResultObject> deploymentTypeDependencyList = new List<WqlResultObject>();

            try
            {
                // Both ids are integers formatted into the filter, so no quote doubling is needed;
                // they are compared as quoted values in the WQL text.
                deploymentTypeDependencyList = GetFilteredInstances("SMS_AppDependenceRelation", string.Format("FromApplicationCIID = '{0}' AND FromDeploymentTypeCIID = '{1}'", applicationCIID, deploymentTypeCIID));
            }
            catch (Exception doh)
            {
                // The exception is only logged. The empty list created at the start of the method
                // is then returned, so a failed query looks the same to callers as an application
                // with no dependencies.
                Logger.WriteException(string.Format("while retrieving a deployment type dependency info for ConfigMgr application [{0}]", applicationCIID), doh);
            }

            return deploymentTypeDependencyList;
        }

        public List<WqlResultObject> GetLatestDeploymentTypeInfo(string appModelName, string contentId)
        {
            List<WqlResultObject> deploymentTypeList = new List<WqlResultObject>();

            try
            {
                // Single quotes are doubled to keep the WQL string literal intact. A null argument
                // becomes an empty string in the filter, so it matches only an empty AppModelName
                // or ContentId. IsLatest limits the rows to current revisions.
                deploymentTypeList = GetFilteredInstances("SMS_DeploymentType", @"AppModelName = '" + appModelName?.Replace("'", "''") + @"' AND IsLatest = 'True' AND ContentId = '" + contentId?.Replace("'", "''") + @"'");
            }
            catch (Exception doh)
            {
                Logger.WriteException(@"while retrieving a deployment type info for ConfigMgr application [" + appModelName + @"]", doh);
            }

            return deploymentTypeList;
        }

        public List<WqlResultObject> GetCMAppDeploymentInfo(int AppModelID)
        {
            List<WqlResultObject> appAssignments = new List<WqlResultObject>();

            try
            {
                // AppModelID is an integer, so it is written without quotes. On failure the empty
                // list is returned.
                appAssignments = GetFilteredInstances("SMS_ApplicationAssignment", string.Format("AppModelID={0}", AppModelID));
            }
            catch (Exception doh)
            {
                Logger.WriteException(string.Format("while retreiving a deployment info for ConfigMgr application [{0}]", AppModelID), doh);
            }

            return appAssignments;
        }

        public List<AppManWrapper> GetApplicationList()
        {
            List<AppManWrapper> appList = new List<AppManWrapper>();

            try
            {
                // The outer try covers this query. If it throws, appList stays empty and is
                // returned as is.
                List<WqlResultObject> applicationList = GetAllInstances("SMS_ApplicationLatest");

                string appName = string.Empty;

                foreach (WqlResultObject application in applicationList)
                {
                    // The inner try is per application, so one object that fails to wrap is logged
                    // and skipped while the rest are still added.
                    try
                    {
                        // Reset on each pass so a failure logs this application's name, not the
                        // name left over from the previous one.
                        appName = string.Empty;
                        try
                        {
                            // A missing or unreadable display name is swallowed and leaves appName
                            // empty. The name is used only in the log message.
                            appName = application.PropertyList["LocalizedDisplayName"];
                        }
                        catch { }

                        // WrapExisting is given a new ApplicationFactory for each object, and its
                        // result is cast to AppManWrapper.
                        AppManWrapper wrappedApplication = (AppManWrapper)AppManWrapper.WrapExisting(application, new ApplicationFactory());
                        appList.Add(wrappedApplication);
                    }
                    catch (Exception doh)
                    {
                        Logger.WriteException("while retreiving a ConfigMgr application [" + appName + "]", doh);
                    }
                }
            }
            catch (Exception doh)
            {
                Logger.WriteException("while retreiving ConfigMgr applications", doh);
            }

            return appList;
        }

        public string GetApplicationTitleFromCIID(string appCIID)
        {
            try
            {
                // SMS_ApplicationLatest = Get most recent version of each application object
                // CIId = Configuration Item Identifier, each ID belongs to a named version of the application, including superseded versions
                string wmiQuery = "SELECT LocalizedDisplayName FROM SMS_ApplicationLatest WHERE CI_ID='" + appCIID?.Replace("'", "''") + "'";

                // Returns the display name from the first row. With no rows, or after a logged
                // exception, the method falls through to string.Empty.
                foreach (WqlResultObject application in ExecuteQuery(wmiQuery))
                {
                    return application["LocalizedDisplayName"].StringValue;
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("An error occurred while retrieving ConfigMgr application title fro CIID " + appCIID, e);
            }

            return string.Empty;
        }

        public Dictionary<string, int> GetAllModelNamesAndRevisions()
        {
            Dictionary<string, int> modelNamesRevisions = new Dictionary<string, int>();

            try
            {
                // Only ModelName and CIVersion are requested, keeping the result small.
                foreach (WqlResultObject application in GetAllInstances("SMS_ApplicationLatest", "ModelName, CIVersion"))
                {
                    // Dictionary.Add throws on a repeated key. The catch then ends the loop, and
                    // the partly filled dictionary is returned. For example, if the third row
                    // repeats the first row's ModelName, the result holds only the first two
                    // entries.
                    modelNamesRevisions.Add(application["ModelName"].StringValue, application["CIVersion"].IntegerValue);
                }
            }
            catch (Exception e)
            {
                // Only the message and exception type are logged, not the stack trace.
                Logger.Write("An error occurred while retreiving all ConfigMgr application ModelNames and Revisions: " + e.Message + " " + e.GetType().FullName, Logger.Severity.Errors);
            }

            return modelNamesRevisions;
        }

        internal AppManWrapper GetApplicationFromModelName(string modelName)
        {
            // SMS_ApplicationLatest = Get most configured recent version of each application object
            WqlResultObject resultObject = GetInstanceByIdentifier("SMS_ApplicationLatest.ModelName='" + modelName + "'");

            if (resultObject != null)
            {
                // Get() loads the full instance before it is wrapped, so the wrapper works from
                // the complete object rather than a partial query row.
                resultObject.Get();
                return (AppManWrapper)AppManWrapper.WrapExisting(resultObject, new ApplicationFactory());
            }

            Logger.Write("No application found with ModelName: " + modelName, Logger.Severity.Warning);
            return null;
        }

        /// <summary>
        /// When no model name is found, string.Empty is passed on, and the result rests on how the
        /// lookup treats an empty ModelName.
        /// </summary>
        internal AppManWrapper GetApplicationFromPackageId(string packageId) => GetApplicationFromModelName(GetApplicationModelNameFromPackageId(packageId));

        public AppManWrapper GetApplicationFromCIID(string appCIID)
        {
            try
            {
                WqlResultObject objectResult = GetApplicationReferenceFromCIID(appCIID);
                // If no reference was found, calling Get on null throws. The catch logs that and
                // returns null, so null covers both "not found" and "failed".
                objectResult.Get();

                return (AppManWrapper)AppManWrapper.WrapExisting(objectResult, new ApplicationFactory());
            }
            catch (Exception pullTheTriggerYaDamnFool)
            {
                Logger.WriteException("while getting application from CIID", pullTheTriggerYaDamnFool);
                return null;
            }
        }

        public WqlResultObject GetApplicationReferenceFromCIID(string appCIID)
        {
            try
            {
                // appCIID is inserted without quote doubling. Exceptions are logged, and null is
                // returned.
                return GetInstanceByIdentifier("SMS_ApplicationLatest.CI_ID='" + appCIID + "'");
            }
            catch (Exception pullTheTriggerYaDamnFool)
            {
                Logger.WriteException("while getting application reference from CI_ID", pullTheTriggerYaDamnFool);
            }

            return null;
        }

        public List<WqlResultObject> GetCMAppByModelName(string modelName)
        {
            try
            {
                // The filter has % on both sides, so it matches any ModelName containing the text;
                // for example, "Foo" matches "MyFooApp". Only quotes are doubled, so % or _ inside
                // modelName act as wildcards. Returns null on failure.
                return GetFilteredInstances("SMS_ApplicationLatest", "ModelName LIKE '%" + modelName?.Replace("'", "''") + "%'");
            }
            catch (Exception doh)
            {
                Logger.WriteException("while retrieving a ConfigMgr application with ModelName [" + modelName + "]:", doh);
                return null;
            }
        }

        public List<WqlResultObject> GetCMAppsByModelName(List<string> modelNames)
        {
            try
            {
                // Each name has its quotes doubled and is joined with ',' inside IN ('...'). For
                // example, ["A", "B'C"] yields ModelName IN ('A','B''C'). An empty list yields IN
                // (''), which matches only an empty ModelName.
                string filter = string.Join("','", modelNames.Select(ModelName => ModelName.Replace("'", "''")));
                Logger.Write("Querying ConfigMgr for matching applications", Logger.Severity.Debug);
                return GetFilteredInstances("SMS_ApplicationLatest", "ModelName IN ('" + filter + "')");
            }
            catch (Exception ex)
            {
                Logger.WriteException("while retrieving ConfigMgr applications with ModelNames [" + string.Join(", ", modelNames) + "]:", ex);
                return null;
            }
        }

        public string GetPackageName(string packageID)
        {
            try
            {
                // SMS_ContentPackage = Collection of content stored at a distribution point.
                WqlResultObject resultObject = GetFilteredInstance("SMS_ContentPackage", "PackageID='" + packageID?.Replace("'", "''") + "'", "Name");

                if (resultObject == null)
                {
                    Logger.Write("No package found with PackageID: " + packageID, Logger.Severity.Errors);
                }
                else
                {
                    return resultObject["Name"].StringValue;
                }
            }
            catch (Exception ex)
            {
                Logger.Write("An error occurred while querying for the package name: [PackageID: " + ((packageID == null) ? "null" : packageID) + "] " + ex.Message, Logger.Severity.Errors);
            }

            // Reached both when no package matches and when the query throws, so callers cannot
            // tell those cases apart from the return value.
            return "Unknown Package";
        }

        /// <summary>
        /// Find the application model name based on the publisher assigned package ID
        /// </summary>
        /// <param name="packageId"></param>
        /// <returns></returns>
        internal string GetApplicationModelNameFromPackageId(string packageId)
        {
            // SMS_CIContentPackage = Content based on content. Package only.
            Logger.Write("Searching for application model name for " + packageId, Logger.Severity.Debug);
            // The first row's ModelName is returned. There is no try, so query errors propagate,
            // and with no rows the method returns string.Empty.
            foreach (WqlResultObject app in GetFilteredInstances("SMS_CIContentPackage", "PackageID='" + packageId?.Replace("'", "''") + "'", "ModelName"))
            {
                string modelName = app["ModelName"].StringValue;

                Logger.Write("Model name found: " + modelName, Logger.Severity.Debug);

                return modelName;
            }

            Logger.Write("No application model name found for package ID: " + packageId, Logger.Severity.Debug);
            return string.Empty;
        }

        /// <summary>
        /// Converts the applicatio model name into a ConfigMgr CIID
        /// </summary>
        /// <param name="appModelName"></param>
        /// <returns></returns>
        internal string ConvertApplicationModelNameToCIID(string appModelName)
        {
            // SMS_Application = Method parameter for class SMS_CIPackageInfo
            // SMS_ApplicationLatest = Get most recent version of each application object
            // CIId = Configuration Item Identifier, each ID belongs to a named version of the application, including superseded versions
            string wmiQuery = "SELECT CI_ID FROM SMS_ApplicationLatest WHERE ModelName='" + appModelName?.Replace("'", "''") + "'";

            foreach (WqlResultObject application in ExecuteQuery(wmiQuery))
            {
                // Returns the first CI_ID, read as text through PropertyList. If there are no
                // rows, string.Empty is returned.
                return application.PropertyList["CI_ID"];
            }

            return string.Empty;
        }

        public string GetApplicationTitleFromModelName(string scopeId, string nameId)
        {
            try
            {
                //SMS_ApplicationLatest = Get most recent version of each application object
                //CI_UniqueID = Unique CM Confiurattion Item ID
                string wmiQuery = "SELECT LocalizedDisplayName FROM SMS_ApplicationLatest WHERE CI_UniqueID LIKE '" + scopeId?.Replace("'", "''") + "/" + nameId?.Replace("'", "''") + "/%'";

                foreach (WqlResultObject application in ExecuteQuery(wmiQuery))
                {
                    return application["LocalizedDisplayName"].StringValue;
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("while retreiving ConfigMgr application title", e);
            }

            return string.Empty;
        }

        public void UpdateContentPath(string packageId, string contentPath)
        {
            // The static default scope must be set to the site's authoring scope before
            // application objects are loaded and changed. Because it is static, it is shared with
            // every other caller.
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(this._connectionManager);
            // There is no null check or try. An unknown packageId gives a null wrapper, and the
            // next line then throws.
            AppManWrapper application = this.GetApplicationFromPackageId(packageId);

            Application appClone = (Application)application.InnerAppManObject;

            // Only the first deployment type is changed, and it must hold a ScriptInstaller, or
            // the cast throws InvalidCastException.
            ScriptInstaller scriptInstaller = (ScriptInstaller)appClone.DeploymentTypes[0].Installer;
            // The old content is kept before Clear so its slow-network and fallback settings can
            // be carried over to the replacement.
            Content oldContent = scriptInstaller.Contents[0];
            scriptInstaller.Contents.Clear();

            Content content = ContentImporter.CreateContentFromFolder(contentPath);
            content.OnSlowNetwork = oldContent.OnSlowNetwork;
            content.FallbackToUnprotectedDP = oldContent.FallbackToUnprotectedDP;

            scriptInstaller.Contents.Add(content);
            // Install content is re-pointed to the new folder. UninstallContent is not changed by
            // this method.
            scriptInstaller.InstallContent = new ContentRef(content);

            application.InnerAppManObject = appClone;
            // The changed application object is put back on the wrapper and then saved to the
            // provider with PutWithRetry.
            application.PutWithRetry();
        }

        public bool TestPackageExistsByPackageId(string packageId)
        {
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(this._connectionManager);

            Logger.Write("Checking if packages exist in ConfigMgr based on package Id: " + packageId, Logger.Severity.Debug);
            // True when the package id resolves to an application. An empty model-name result
            // leads to the null-returning lookup path.
            return GetApplicationFromPackageId(packageId) != null;
        }

        public bool TestPackageExistsBySourceFolder(string sourceFolder)
        {
            Logger.Write("Checking if packages exist in ConfigMgr based on source folder: " + sourceFolder, Logger.Severity.Debug);
            // True when at least one latest-revision content entry has a source path starting with
            // sourceFolder.
            return GetLatestContentForApplications(sourceFolder).Any();
        }

        public List<SmsContent> GetLatestContentForApplications(String sourceFolder) 
        {
            // Sets the same shared authoring scope that the other application methods set.
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);
            List<SmsContent> smsContentList = new List<SmsContent>();

            // The path is converted by GetQueryFormattedPath before being used in the LIKE filter.
            // That filter, with a trailing %, matches every ContentSource that starts with the
            // path.
            string querySourceFolder = GetQueryFormattedPath(sourceFolder);

            Logger.Write(@"Querying SMSProvider for package info based on [SourceFolder: " + sourceFolder + "] [EscapedSourceFolder: " + querySourceFolder + "]", Logger.Severity.Debug);
            // SMS_Content = ADO Object containing info about a content object.  This class specifies information about content that can be distributed to distribution points.
            List<WqlResultObject> contentInfos = GetFilteredInstances("SMS_Content", "ContentSource LIKE '" + querySourceFolder + "%'", "ContentId, ContentSource, SecurityKey, ContentType, ContentUniqueID, ContentVersion, ObjectTypeId, RelatedContentID");
            // Each content row is kept only if no other content sharing its SecurityKey has a
            // higher ContentId.
            foreach (WqlResultObject contentInfo in contentInfos)
            {
                int conId = contentInfo["ContentId"].IntegerValue;

                // SMS_PackageToContent = App stored in ConfigMgr
                // ContentId = ID number of a content instance in ConfigMgr
                // PackageId = Id of the ConfigMgr application
                // SecureObjectID = Security ID (Key)
                string infoSecurityKey = contentInfo["SecurityKey"].StringValue;
                // SecurityKey is inserted without quote doubling. This returns every content id
                // tied to the same secured object, including older revisions.
                List<WqlResultObject> infoObjects = GetFilteredInstances("SMS_PackageToContent", "SecureObjectId = '" + infoSecurityKey + "'", "ContentID");
                // Starting from the row's own id means a row with no siblings counts as its own
                // highest.
                int highestContentId = conId;

                // ConfigMgr retains all content part of applications. We must ensure the most recent revision is used to ensure updates are correctly applied.
                foreach (WqlResultObject wro in infoObjects)
                {
                    int wroConId = wro["ContentID"].IntegerValue;

                    // For example, a row with ContentId 12 whose siblings are 10 and 15 ends with
                    // highestContentId 15 and is skipped, while the row with id 15 is kept.
                    if (wroConId > highestContentId)
                    {
                        highestContentId = wroConId;
                    }
                }

                // If the ContentId is lower than the highest found Content ID found above than this is not the most recent revision associated with the application.
                if (conId == highestContentId)
                {
                    // Latest folder found where package data exists
                    smsContentList.Add(new SmsContent
                    {
                        ContentID = conId,
                        ContentSource = contentInfo["ContentSource"].StringValue,
                        SecurityKey = infoSecurityKey,
                        ContentType = contentInfo["ContentType"].IntegerValue,
                        ContentUniqueID = contentInfo["ContentUniqueID"].StringValue,
                        ContentVersion = contentInfo["ContentVersion"].IntegerValue,
                        ObjectTypeId = contentInfo["ObjectTypeId"].IntegerValue,
                        RelatedContentID = contentInfo["RelatedContentID"].StringValue
                    });
                }
            }

            // The list is empty when no ContentSource matches, which is what makes
            // TestPackageExistsBySourceFolder return false.
            return smsContentList;
        }

        /// <summary>
        /// Returns the source path used within the content source for the application.
        /// </summary>
        /// <param name="packageID"></param>
        /// <returns></returns>
        public string GetPackageSourceFolder(string packageID)
        {
            // SMS_PackageToContent = App stored in ConfigMgr
            // ContentId = ID number of a content instance in ConfigMgr            
            string sourcePath = string.Empty;
            // Starting at 0 means any positive ContentID replaces it. When no rows are found,
            // sourcePath stays empty and string.Empty is returned.
            int highestContentId = 0;

            // There can be multiple sets of revisions stored with the same ID. Because revisions are based on ContentVersion, and we want the most recent content, we need to find the highest ContentId.
            foreach (WqlResultObject packageContent in ExecuteQuery("SELECT ContentID FROM SMS_PackageToContent WHERE PackageID='" + packageID?.Replace("'", "''") + "'"))
            {
                // ContentID is read as text and placed straight into the inner query.
                string contentId = packageContent["ContentID"].StringValue;

                // SMS_Content = ADO Object containing info about a content object.  This class specifies information about content that can be distributed to distribution points.
                foreach (WqlResultObject smsContent in ExecuteQuery("SELECT ContentSource, ContentID FROM SMS_Content WHERE ContentID='" + contentId + "'"))
                {
                    try
                    {
                        // Keeps the ContentSource of the highest ContentID seen so far. For
                        // example, ids 20 then 25 leave the source of 25, while 25 then 20 also
                        // leave 25.
                        if (smsContent["ContentID"].IntegerValue > highestContentId)
                        {
                            highestContentId = smsContent["ContentID"].IntegerValue;
                            sourcePath = smsContent["ContentSource"].StringValue;
                        }
                    }
                    catch (Exception e)
                    {
                        // A row whose values cannot be read is logged and skipped; the scan
                        // carries on with the remaining rows.
                        Logger.WriteException("An error occurred while retrieving content source for package ID " + packageID + ". Instance will be ignored", e);
                    }
                }
            }

            return sourcePath;
        }

        public string CopyApplication(string packageId)
        {
            Logger.Write("Making a copy of application with PackageID: " + packageId, Logger.Severity.Information);
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(this._connectionManager);

            // There is no try. An unknown packageId gives a null wrapper, and the next steps throw
            // NullReferenceException.
            AppManWrapper appToCopyWrapper = GetApplicationFromPackageId(packageId);
            Application appToCopy = appToCopyWrapper.InnerAppManObject as Application;

            // The as-cast gives null for a non-script installer, which then throws on .Contents.
            // Only the first deployment type's first content is used.
            Content existingContent = ((appToCopy.DeploymentTypes[0].Installer) as ScriptInstaller).Contents[0];

            // The new path keeps the folder name and places it under a "Retained Apps" folder
            // beside it. For example, C:\Src\App1 becomes C:\Src\Retained Apps\App1. A root folder
            // has no Parent, and the code would throw.
            DirectoryInfo directoryInfo = new DirectoryInfo(existingContent.Location);

            // The copy is made before any edits, so the changes below touch the copy and not
            // appToCopy.
            Application application = appToCopy.Copy() as Application;
            string newLocation = Path.Combine(directoryInfo.Parent.FullName, "Retained Apps", directoryInfo.Name);

            Content content = (existingContent.Copy()) as Content;
            // Only the content record's Location is changed here; nothing on disk is moved, copied
            // or created by this method.
            content.Location = newLocation;

            // "HH" is the 24-hour clock, so 14:05 and 02:05 give different text.
            application.ReleaseDate = string.Format(@"{0:yyyy-MM-dd HH:mm:ss}", DateTime.Now);

            // The copy's first deployment type gets the relocated content as its only content.
            var newInstaller = (ScriptInstaller)application.DeploymentTypes[0].Installer;
            newInstaller.Contents.Clear();
            newInstaller.Contents.Add(content);

            newInstaller.InstallContent = new ContentRef(content);
            // Install and uninstall both reference the relocated content, so neither points at the
            // original folder.
            newInstaller.UninstallContent = new ContentRef(content);
            // Validate runs before Store so an invalid object is rejected before anything is
            // saved.
            application.Validate();

            // The copy is stored with the original's category ids, and the id returned by Store is
            // passed back to the caller.
            string newPackageId = Store(application, false, appToCopyWrapper.CategoryIds);
            Logger.Write("PackageID of newly copied package: " + newPackageId, Logger.Severity.Information);

            return newPackageId;
        }

        public bool RefreshPackage(string packageId)
        {
            // Stays false if the lookup throws or the application has no deployment types.
            bool success = false;

            try
            {
                AppManWrapper appToCopyWrapper = GetApplicationFromPackageId(packageId);
                var application = (Application)appToCopyWrapper.InnerAppManObject;

                foreach (var deploymentType in application.DeploymentTypes)
                {
                    // success is overwritten on each pass, so only the last deployment type's
                    // DoRefresh result is returned. For example, false then true returns true.
                    success = DoRefresh(appToCopyWrapper, deploymentType);
                }
            }
            catch (Exception e)
            {
                // Any exception, including a null wrapper for an unknown packageId, is logged here
                // and leaves the method returning false unless a refresh had already set success.
                Logger.WriteException("while refreshing package source content", e);
            }

            return success;
        }
    }
}
