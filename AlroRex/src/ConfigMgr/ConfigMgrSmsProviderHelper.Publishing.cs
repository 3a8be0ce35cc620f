/*
 * Creates, revises and removes Configuration Manager applications through the SMS Provider, and
 * keeps their content file lists and exit codes in step. Publishing builds a new Application with
 * one deployment type and one display info entry, validates it and saves it through Store, which
 * returns the PackageID the server assigns. Republish and update load the existing application by
 * PackageID and rebuild its display info and single deployment type. They carry relationships and
 * requirements over from the old deployment type, save, and then repoint dependents from the old
 * deployment type ID to the new one. Publish, republish and update each set
 * NamedObject.DefaultScope from the connection's authoring scope first. Deletion retires the
 * latest revision, deletes every revision and then removes the content folder on disk.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using VellaRix;
using static VellaRix.Logger;
using System.IO;
using TordeNia.ConfigMgr;
using TordeNia;
using PelbeFen;
using static PelbeFen.Enums;
using TallaLin;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules;
using AdminUI.AppManFoundation;
using static PelbeFen.EnumExtensions;
using Task = System.Threading.Tasks.Task;

namespace AlroRex.ConfigMgr
{
    public partial class ConfigMgrSmsProviderHelper
    {
        /// <summary>
        /// Rebuilds the file list of every content item of the given deployment type from what is
        /// currently on disk, gives each content a fresh Content_ ID, then saves the wrapper.
        /// Returns true after the save. An SmsException is logged and yields false, while file
        /// system errors such as a missing Location are not caught here and reach the caller.
        /// </summary>
        private bool DoRefresh(AppManWrapper wrapper, DeploymentType dtSelected)
        {
            try
            {

                foreach (var content in dtSelected.Installer.Contents)
                {
                    // Clearing first makes the list an exact snapshot of the folder; without it,
                    // entries from an earlier refresh would stay alongside the new ones.
                    content.Files.Clear();
                    content.Id = $"Content_{Guid.NewGuid()}";
                    string rootDir = content.Location;
                    // Length of the prefix to strip, including one separator. Example: Location
                    // \\srv\src\app is 13 characters with no trailing separator, so the prefix is
                    // 14, and \\srv\src\app\bin\setup.exe becomes bin\setup.exe. With a trailing
                    // separator the separator is already counted.
                    int newRootDirLength = rootDir.Length + (rootDir.EndsWith(Path.DirectorySeparatorChar.ToString()) ? 0 : 1);
                    // Recursive listing, so files in every subfolder are recorded with their
                    // relative path and byte size.
                    foreach (string file in Directory.GetFiles(rootDir, "*", SearchOption.AllDirectories))
                    {
                        FileInfo fi = new FileInfo(file);
                        content.Files.Add(new Microsoft.ConfigurationManagement.ApplicationManagement.ContentFile() { Name = file.Substring(newRootDirLength), Size = fi.Length });
                    }

                    // Empty folders hold no files, so they are recorded as separate entries whose
                    // name ends in a separator and whose size is 0. A folder holding only
                    // subfolders also counts as empty, because only its top level is checked.
                    foreach (string dir in Directory.GetDirectories(rootDir, "*", SearchOption.AllDirectories))
                    {
                        if (Directory.GetFiles(dir, "*", SearchOption.TopDirectoryOnly).Length == 0)
                        {
                            content.Files.Add(new Microsoft.ConfigurationManagement.ApplicationManagement.ContentFile() { Name = $"{dir.Substring(newRootDirLength)}{Path.DirectorySeparatorChar}", Size = 0 });
                        }
                    }
                }


                // The new lists reach the server only through this save of the wrapper, so
                // dtSelected is expected to be part of the application the wrapper holds.
                wrapper.Put();
                return true;
            }
            catch (SmsException se)
            {
                Logger.WriteException($"A failure occurred while attempting to update content for [Deployment Type Name: {dtSelected.Name}] [Deployment Type ID: {dtSelected.Id}]", se);
            }
            return false;
        }
        /// <summary>
        /// Creates a brand new application from smsApp and returns the PackageID the server
        /// assigns. CheckRequisites runs before anything is logged or built, so a failed check
        /// stops the publish before any object is created.
        /// </summary>
        public string PublishSMSApplication(SmsApplication smsApp)
        {
            smsApp.CheckRequisites();

            // Write to log

            Logger.Write("Publishing ConfigMgr application for " + smsApp.Title);

            // Set before the Application and deployment type below are constructed, so they are
            // created under the site's authoring scope.
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);

            
            // AutoInstall is true only when task sequence use is allowed and installation runs as
            // System. ReleaseDate is local time as text in yyyy-MM-dd HH:mm:ss form.
            Application newApp = new Application()
            {
                Title = smsApp.RemoveAppVersion ? RemoveVersionFromTitle(smsApp.Title, smsApp.Version) : smsApp.Title,
                Publisher = smsApp.Manufacturer,
                SoftwareVersion = smsApp.Version,
                AutoInstall = smsApp.AllowAppTaskSequence && smsApp.InstallationBehavior == evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior.System,
                ReleaseDate = string.Format("{0:yyyy-MM-dd HH:mm:ss}", DateTime.Now),
                Description = "Created by RallaTix Version " + publishedByVersion
            };





            // Exactly one deployment type is added; republish and update later read index 0 as the
            // deployment type to replace.
            newApp.DeploymentTypes.Add(CreateDeploymentType(smsApp));

            // Cleared so the display info built below is the only entry, with smsApp.Language as
            // the default language.
            newApp.DisplayInfo.Clear();
            newApp.DisplayInfo.DefaultLanguage = smsApp.Language;

            AppDisplayInfo displayInfo = GetDisplayInfo(smsApp);

            newApp.DisplayInfo.Add(displayInfo);

            // Validating before Store makes an invalid model fail before anything is written to
            // the provider.
            newApp.Validate();

            return Store(newApp, smsApp);
        }
        /// <summary>
        /// Replaces the deployment type of an existing application, found by smsApp.PackageID, with
        /// a freshly built one while keeping its supersedence, dependencies and non-OS
        /// requirements, then saves it. Unlike UpdateSmsApplication, it adds no OS requirements,
        /// admin categories or security scopes.
        /// </summary>
        public void RepublishSmsApplication(SmsApplication smsApp)
        {
            smsApp.CheckRequisites();
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);

            var oldAppManWrapper = GetApplicationFromPackageId(smsApp.PackageID);

            // The cast assumes the wrapper found by PackageID holds an Application.
            Application app = (Application)oldAppManWrapper.InnerAppManObject;

            // Retrieve dependent application dependency. The ConfigMgr dependency tree gets blown away when a new revision of an app is published,
            // and dependency relationships must be manually restored.
            string modelName = ConvertApplicationModelNameToCIID(app.Scope + "/" + app.Name);
            // Read before the save below, so the dependents are known while they still point at
            // the current deployment type.
            List<String> dependentAppIds = GetDependentAppIdList(modelName);

            app.AutoInstall = smsApp.AllowAppTaskSequence && smsApp.InstallationBehavior == evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior.System;

            // Starts empty so an app without display info restores no categories; otherwise the
            // user categories of the first display info are kept before the Clear below drops that
            // entry.
            IList<string> appCategoryRefs = new List<string>();
            if (app.DisplayInfo != null && app.DisplayInfo.Any())
            {
                appCategoryRefs = app.DisplayInfo[0].UserCategories;
            }

            app.DisplayInfo.Clear();
            app.DisplayInfo.DefaultLanguage = smsApp.Language;

            AppDisplayInfo displayInfo = GetDisplayInfo(smsApp);

            // Restore user categories (as applicable) as they were a bit of an oversight on the initial publish
            foreach (var categoryRef in appCategoryRefs)
            {
                // The Contains check stops a category that GetDisplayInfo already set from being
                // added twice.
                if (!displayInfo.UserCategories.Contains(categoryRef))
                {
                    displayInfo.UserCategories.Add(categoryRef);
                }
            }

            app.DisplayInfo.Add(displayInfo);


            app.Title = smsApp.RemoveAppVersion ? RemoveVersionFromTitle(smsApp.Title, smsApp.Version) : smsApp.Title;
            app.SoftwareVersion = smsApp.Version;

            // Despite its name, newDt is the existing deployment type at index 0; any other
            // deployment types are dropped when the list is cleared below.
            DeploymentType newDt = app.DeploymentTypes[0];
            // The old ID is kept before the swap so dependents can be moved from it to updatedDt's
            // ID after the save.
            ObjectId oldDtId = newDt.Id;
            DeploymentType updatedDt = CreateDeploymentType(smsApp);
            ObjectId updatedDtId = updatedDt.Id;

            //
            // Carry supersedence and dependency relationships
            //
            foreach (DeploymentTypeRule supersedes in newDt.Supersedes)
            {
                updatedDt.Supersedes.Add(supersedes);
            }

            foreach (DeploymentTypeRule dependency in newDt.Dependencies)
            {
                updatedDt.Dependencies.Add(dependency);
            }

            // Requirements other than OS ones are copied from the old deployment type; this path
            // adds no OS requirements afterwards.
            CopyNonOsRequirements(newDt, updatedDt, false);

            app.ReleaseDate = string.Format("{0:yyyy-MM-dd HH:mm:ss}", DateTime.Now);
            // Clear then Add leaves updatedDt as the only deployment type.
            app.DeploymentTypes.Clear();
            app.DeploymentTypes.Add(updatedDt);
            app.Description = "Created by RallaTix Version " + publishedByVersion;

            // The modified app goes back into the same wrapper, so the save updates the existing
            // application instead of creating a new one.
            oldAppManWrapper.InnerAppManObject = app;
            oldAppManWrapper.Featured = smsApp.IsFeatured ? (byte)1 : (byte)0;

            // UpdateDependencies runs only after this save returns; if PutWithRetry throws,
            // dependents are left pointing at the old deployment type.
            oldAppManWrapper.PutWithRetry();

            // Update dependency relationships using the IDs of the old and the new deployment types
            UpdateDependencies(dependentAppIds, oldDtId, updatedDtId);
        }

        /// <summary>
        /// Follows the same rebuild as RepublishSmsApplication. It also adds OS requirements from
        /// smsApp, copies supersedence through a helper, appends missing admin categories and
        /// optionally updates security scopes. Failures while carrying dependencies or updating
        /// scopes are logged instead of stopping the save. CheckRequisites is not called here.
        /// </summary>
        public void UpdateSmsApplication(SmsApplication smsApp)
        {
            Logger.Write("Updating " + smsApp.Title);
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);

            var oldAppManWrapper = GetApplicationFromPackageId(smsApp.PackageID);

            Application app = (Application)oldAppManWrapper.InnerAppManObject;

            // Retrieve dependent application dependency. The ConfigMgr dependency tree gets blown away when a new revision of an app is published,
            // and dependency relationships must be manually restored.
            string modelName = ConvertApplicationModelNameToCIID(app.Scope + "/" + app.Name);
            List<String> dependentAppIds = GetDependentAppIdList(modelName);

            app.AutoInstall = smsApp.AllowAppTaskSequence && smsApp.InstallationBehavior == evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior.System;

            IList<string> appCategoryRefs = new List<string>();
            if (app.DisplayInfo != null && app.DisplayInfo.Any())
            {
                appCategoryRefs = app.DisplayInfo[0].UserCategories;
            }

            app.DisplayInfo.Clear();
            app.DisplayInfo.DefaultLanguage = smsApp.Language;

            AppDisplayInfo displayInfo = GetDisplayInfo(smsApp);

            // Restore user categories (as applicable) as they were a bit of an oversight on the initial publish
            foreach (var categoryRef in appCategoryRefs)
            {
                if (!displayInfo.UserCategories.Contains(categoryRef))
                {
                    displayInfo.UserCategories.Add(categoryRef);
                }
            }

            app.DisplayInfo.Add(displayInfo);
            
            

            app.Title = smsApp.RemoveAppVersion ? RemoveVersionFromTitle(smsApp.Title, smsApp.Version) : smsApp.Title;
            app.SoftwareVersion = smsApp.Version;

            DeploymentType newDt = app.DeploymentTypes[0];
            ObjectId oldDtId = newDt.Id;
            DeploymentType updatedDt = CreateDeploymentType(smsApp);
            ObjectId updatedDtId = updatedDt.Id;

           
            

            // true here versus false in RepublishSmsApplication; OS requirements are then added
            // from smsApp instead of being copied from the old deployment type.
            CopyNonOsRequirements(newDt, updatedDt, true);
            AddOsRequirements(smsApp, updatedDt);
            CopySupersedenceRelationships(newDt, updatedDt);

            try
            {
                int carriedDependencies = 0;
                // app.DeploymentTypes[0] is still the old deployment type here, because the list
                // is cleared only further down, so this reads the same dependencies as newDt.
                foreach (DeploymentTypeRule dependency in app.DeploymentTypes[0].Dependencies)
                {
                    updatedDt.Dependencies.Add(dependency);
                    carriedDependencies++;
                }

                if (carriedDependencies > 0)
                {
                    // Grammar pick: 1 gives "1 dependency has", 3 gives "3 dependencies have".
                    Logger.Write($"{carriedDependencies} dependenc{(carriedDependencies > 1 ? "ies have" : "y has")} been carried from the previous deployment type.");
                }
            }
            catch (Exception e)
            {
                // A failure here loses only the carried dependencies; the update continues and
                // still saves.
                Logger.WriteException("Unable to preserve the dependencies from the previous release", e);
            }

            // Add admin categories that were not included in the original set
            foreach(var cat in smsApp.AdminCategories)
            {
                // Each category from smsApp that the wrapper lacks is appended. CategoryIds is
                // rewritten inside the loop, so a category listed twice in smsApp is added only
                // once. Existing categories are never removed.
                var missing = new List<string>();
                if (!oldAppManWrapper.CategoryIds.Contains(cat))
                {
                    missing.Add(cat);
                }

                if (missing.Any())
                {
                    var newIds = oldAppManWrapper.CategoryIds.ToList();
                    newIds.AddRange(missing);
                    oldAppManWrapper.CategoryIds = newIds.ToArray();
                }
            }


            // Update security scopes if provided
            if (SecurityScopes.Any() && smsApp.SecurityScopes.Any())
            {
                // Runs only when both the helper's SecurityScopes and smsApp's are non-empty. An
                // error is logged with Errors severity and the update goes on without the scope
                // change.
                try
                {
                    UpdateSecurityScopes(smsApp.PackageID, smsApp.SecurityScopes, smsApp.EnforceSecurityScopes);
                }
                catch (Exception ex)
                {
                    Logger.WriteException($"while updating Security Scopes for {smsApp.Title}", ex, Logger.Severity.Errors, $"https://rallatix.com/ui-doc-sms-provider-permissions");
                }
            }


            app.ReleaseDate = string.Format("{0:yyyy-MM-dd HH:mm:ss}", DateTime.Now);
            app.DeploymentTypes.Clear();
            app.DeploymentTypes.Add(updatedDt);
            app.Description = "Created by RallaTix Version " + publishedByVersion;

            oldAppManWrapper.InnerAppManObject = app;
            oldAppManWrapper.Featured = smsApp.IsFeatured ? (byte)1 : (byte)0;
            Logger.Write("Sending " + smsApp.Title + " to SCCM");
            // The save comes after the category and scope steps, and UpdateDependencies follows
            // only when this save returns.
            oldAppManWrapper.PutWithRetry();

            // Update dependency relationships using the IDs of the old and the new deployment types
            UpdateDependencies(dependentAppIds, oldDtId, updatedDtId);
        }
        /// <summary>
        /// Splits a model name at its first "/" into scope and name. A name without "/" makes
        /// IndexOf return -1, and Substring(0, -1) then throws ArgumentOutOfRangeException.
        /// </summary>
        public void DeleteApplication(string modelName)
        {
            DeleteApplication(modelName.Substring(0, modelName.IndexOf("/")), modelName.Substring(modelName.IndexOf("/") + 1));
        }
        /// <summary>
        /// Removes every revision of an application, its deployments and, when found, its content
        /// folder on disk. Returns early with a warning when no title is found for the scope and
        /// name pair.
        /// </summary>
        public void DeleteApplication(string scopeId, string nameId)
        {
            //
            // Delete all versions of the application
            //

            string appTitle = GetApplicationTitleFromModelName(scopeId, nameId);

            if (string.IsNullOrEmpty(appTitle))
            {
                Logger.Write("Unable to find an application with ScopeId=" + scopeId + " and NameId=" + nameId, Logger.Severity.Warning);
                return;
            }

            Logger.Write("Deleting application " + appTitle);

            // Escapes the values for the quoted WQL string. Backslashes are doubled first, so the
            // backslashes added before quotes are not doubled again; for example, a'b becomes
            // a\'b.
            string escapedScopeId = scopeId?.Replace("\\", "\\\\").Replace("'", "\\'");
            string escapedNameId = nameId?.Replace("\\", "\\\\").Replace("'", "\\'");
            // LIKE with a trailing /% matches the CI_UniqueID of every revision under scope/name,
            // and the rows come back in ascending CIVersion.
            string query = "SELECT * FROM SMS_Application WHERE CI_UniqueID LIKE '" + escapedScopeId + "/" + escapedNameId + "/%' ORDER BY CIVersion";

            WqlQueryResultsObject wqlQueryResultsObject = this.ExecuteQuery(query);

            string contentLocation = string.Empty;
            int contentVersionCounter = 0;

            // Deployments are removed before any revision is deleted.
            if (GetDeploymentCount(scopeId, nameId) > 0)
            {
                DeleteDeployments(scopeId, nameId);
            }

            foreach (WqlResultObject wqlResultObject in wqlQueryResultsObject)
            {
                // Counts the revisions actually enumerated; a count of zero later means nothing
                // matched the query.
                contentVersionCounter++;

                //
                // When deleting the latest SCCM application, SCCM will keep the application content on the primary share.
                // For this reason, the application must be marked as retired before deletion.
                //

                if (wqlResultObject.PropertyList["IsLatest"] == "True")
                {
                    Logger.Write("Retiring latest version of " + appTitle);

                    // SetIsExpired with Expired set to true retires this revision, and Get then
                    // reloads the object from the server before it is deleted.
                    Dictionary<string, object> inParams = new Dictionary<string, object>();
                    inParams.Add("Expired", true);

                    wqlResultObject.ExecuteMethod("SetIsExpired", inParams);
                    wqlResultObject.Get();

                    Logger.Write("Latest version of " + appTitle + " set as retired");

                    // Keep the content location of the latest version of the application. The primary content share is deleted at the end.

                    try
                    {
                        // Walks to the first content of the first deployment type, read only for
                        // the revision flagged latest. Any cast or index failure is swallowed and
                        // leaves contentLocation empty, which later skips the folder removal with
                        // a warning.
                        contentLocation = ((ScriptInstaller)((Application)((AppManWrapper)AppManWrapper.WrapExisting(wqlResultObject, new ApplicationFactory())).InnerAppManObject).DeploymentTypes[0].Installer).Contents[0].Location;
                    }
                    catch
                    {
                    }
                }

                //
                // Delete the application
                //

                wqlResultObject.Delete();

                // CIVersion comes from the properties already loaded on the object, so it can
                // still be logged after Delete.
                Logger.Write(appTitle + " content version = " + wqlResultObject.PropertyList["CIVersion"] + " has been deleted.");
            }

            // No matching revision means there is no content location to clean up either, so the
            // method stops here.
            if (contentVersionCounter == 0)
            {
                Logger.Write("No application has been deleted.", Logger.Severity.Warning);

                return;
            }

            //
            // Delete the application's content folder
            //

            if (string.IsNullOrEmpty(contentLocation))
            {
                Logger.Write("Unable to find the content folder.", Logger.Severity.Warning);
                return;
            }

            // Delete(true) removes the folder with all its files and subfolders; a failure is
            // logged as an error and not rethrown.
            DirectoryInfo dir = new DirectoryInfo(contentLocation);

            if (dir.Exists)
            {
                Logger.Write("Deleting content folder: " + contentLocation);

                try
                {
                    dir.Delete(true);

                    Logger.Write(appTitle + " has been fully removed from ConfigMgr.");
                }
                catch (Exception ex)
                {
                    Logger.Write("An error occurred while deleting the content folder: " + ex.Message + " " + ex.GetType().FullName, Logger.Severity.Errors);
                }
            }
            else
            {
                Logger.Write("The content folder " + contentLocation + " doesn't exist.", Logger.Severity.Warning);
            }
        }
        /// <summary>
        /// Convenience overload that passes the featured flag and admin categories taken from
        /// smsApp.
        /// </summary>
        private string Store(Application application, SmsApplication smsApp)
        {
            return Store(application, smsApp.IsFeatured, smsApp.AdminCategories.ToArray());
        }
        /// <summary>
        /// Creates a new wrapper on the connection, applies categories only when at least one is
        /// given, saves, then reloads the result object so the PackageID can be read and returned.
        /// </summary>
        private string Store(Application application, bool isFeatured, string[] adminCategories)
        {
            ApplicationFactory appFactory = new ApplicationFactory();

            var appManWrapper = AppManWrapper.Create(_connectionManager, appFactory) as AppManWrapper;

            if (adminCategories != null && adminCategories.Length > 0)
            {
                appManWrapper.CategoryIds = adminCategories;
            }

            appManWrapper.InnerAppManObject = application;
            appManWrapper.Featured = isFeatured ? (byte)1 : (byte)0;

            appManWrapper.PutWithRetry();
            // Reloads after the save so the property list includes values the provider set, such
            // as PackageID.
            appManWrapper.InnerResultObject.Get();
            return (appManWrapper.InnerResultObject as WqlResultObjectBase).PropertyList["PackageID"];
        }





        /// <summary>
        /// Updates default return codes to custom return codes defined in Console UI
        /// </summary>
        /// <param name="returnCodes">The collection of Return Codes defined in the UI, i.e. default and custom</param>
        public void UpdateReturnCodes(string packageId, List<ReturnCodeEntry> returnCodes)
        {
            // Only the first deployment type is touched. First throws when there is none, and the
            // cast requires a script installer.
            var appManWrapper = GetApplicationFromPackageId(packageId);
            var app = (Application)appManWrapper.InnerAppManObject;
            var deploymentType = app.DeploymentTypes.First();
            var scriptInstaller = (ScriptInstaller)deploymentType.Installer;
            var existingReturnCodes = scriptInstaller.ExitCodes;



            // Writes only when ReturnCodesChanged reports a difference, so an unchanged set causes
            // no save.
            if (ReturnCodesChanged(returnCodes, existingReturnCodes))
            {
                Logger.Write("Updating return codes…");
                foreach (var returnCode in returnCodes)
                {
                    Logger.Write($"Setting return code: {returnCode.Code.Value} - Type: {returnCode.Type.GetDescription()}");
                }

                // The whole exit code set is replaced by returnCodes, so codes absent from the
                // list are removed; each entry's Code must hold a value. The description records
                // whether the code is customer defined.
                scriptInstaller.ExitCodes = returnCodes.ConvertAll(rc => new ExitCode { Code = rc.Code.Value, Class = ResolveExitCodeClass(rc.Type), Description = $"{(rc.IsCustomerDefined ? "Customer" : "RallaTix")} defined" }).ToArray();
                appManWrapper.InnerAppManObject = app;
                appManWrapper.PutWithRetry();
                Logger.Write("Return codes updated");
            }
        }

        /// <summary>
        /// Gets any RallaTix defined return codes
        /// </summary>
        private List<ExitCode> GetVelverenDefinedExitCodes(SmsApplication smsApp)
        {
            // Matches two hard-coded manufacturer and title prefix pairs, compared in lower case.
            // Returns one soft-reboot exit code for the first pair that matches, otherwise an
            // empty list.
            var velverenDefinedReturnCodes = new List<ExitCode>();
            var manufacturer = smsApp.Manufacturer;
            var title = smsApp.Title;

            // A null Manufacturer or Title throws on ToLower; the empty catch turns that into an
            // empty result.
            try
            {
                if (manufacturer.ToLower().StartsWith("adobe systems") && title.ToLower().StartsWith("adobe digital editions"))
                {
                    velverenDefinedReturnCodes.Add(new ExitCode { Class = ExitCodeClass.SoftReboot, Code = 1223, Description = "VELVEREN Defined" });
                }
                else if (manufacturer.ToLower().StartsWith("evernote") && title.ToLower().StartsWith("evernote"))
                {
                    velverenDefinedReturnCodes.Add(new ExitCode { Class = ExitCodeClass.SoftReboot, Code = -1073741819, Description = "VELVEREN Defined" });
                }
            }
            catch{}
     
            return velverenDefinedReturnCodes;
        }

        /// <summary>
        /// Gets any customer defined return codes
        /// </summary>
        private List<ExitCode> GetCustomerDefinedExitCodes(SmsApplication smsApp)
        {
            // Returns an empty list when ReturnCodes is null or empty.
            var customerDefinedReturnCodes = new List<ExitCode>();
            if (smsApp.ReturnCodes is not null && smsApp.ReturnCodes.Any())
            {
                foreach (var customerReturnCode in smsApp.ReturnCodes)
                {
                    // For a duplicate code the first entry wins: code 5 as SoftReboot followed by
                    // code 5 as Failed yields only the SoftReboot entry.
                    if (!customerDefinedReturnCodes.Any(ec => ec.Code == customerReturnCode.Code))
                    {
                        customerDefinedReturnCodes.Add(new ExitCode { Class = ResolveExitCodeClass(customerReturnCode.Type), Code = customerReturnCode.Code.Value, Description = $"{(customerReturnCode.IsCustomerDefined ? "Customer" : "RallaTix")} defined" });
                    }
                }
            }
            return customerDefinedReturnCodes;
        }

        /// <summary>
        /// Resolves Console ReturnCodeType to ExitCodeClass
        /// </summary>
        private ExitCodeClass ResolveExitCodeClass(ReturnCodeType returnCodyType)
        {
            // Retry maps to FastRetry. Failed and any value without its own case map to Failure,
            // so an unexpected type never throws here.
            switch (returnCodyType)
            {
                case ReturnCodeType.Success:
                    return ExitCodeClass.Success;
                case ReturnCodeType.SoftReboot:
                    return ExitCodeClass.SoftReboot;
                case ReturnCodeType.HardReboot:
                    return ExitCodeClass.HardReboot;
                case ReturnCodeType.Retry:
                    return ExitCodeClass.FastRetry;
                case ReturnCodeType.Failed:
                    return ExitCodeClass.Failure;
                default:
                    return ExitCodeClass.Failure;
            }
        }
    }
}
