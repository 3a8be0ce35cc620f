/*
 * Creates, refreshes, updates and removes ConfigMgr applications through the application
 * management object model and WQL queries, and rewrites a deployment type's return codes.
 * Publishing builds a new Application with one deployment type and one display info, validates it
 * and stores it through a new wrapper, returning the package ID read back from the server.
 * Republish and update both load an existing application by package ID and build a fresh
 * deployment type. They carry over user categories, supersedence, dependencies and non-OS
 * requirements from the first deployment type, replace the deployment types with the new one,
 * save, and then hand the old and new deployment type IDs to the dependent applications found
 * beforehand. Deletion removes deployments, retires the latest revision, deletes every revision in
 * ascending CIVersion and can then delete the content folder.
 */
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Expressions;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules;
using AlroRex.ConfigMgr;
using AlroRex.Repositories.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using velveren.Logger.Extensions;
using velveren.Logger;
using AlroRex.Exceptions;
using AlroRex.Helpers;
using TordeNia;
using TordeNia.ConfigMgr;
using evlaDex.Shared.Enums;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace AlroRex.Repositories
{
    public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository
    {
        /// <summary>
        /// Builds a brand-new application from smsApp, stores it, and returns the PackageID that
        /// the server assigned.
        /// </summary>
        public string PublishSMSApplication(SmsApplication smsApp)
        {

            smsApp.CheckRequisites();

            _logger.LogInformation($"Publishing ConfigMgr application for {smsApp.Title}");
            // NamedObject.DefaultScope is static and shared by every later object construction in
            // the process, so it is set before new Application() and CreateDeploymentType run.
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);
            Application application = new Application()
            {
                Title = smsApp.RemoveAppVersion ? RemoveVersionFromTitle(smsApp.Title, smsApp.Version) : smsApp.Title,
                Publisher = smsApp.Manufacturer,
                SoftwareVersion = smsApp.Version,
                AutoInstall = (smsApp.AllowAppTaskSequence
                               &&
                               smsApp.InstallationBehavior == InstallationBehavior.InstallForSystemIfResourceIsDeviceOtherwiseInstallForUser),
                ReleaseDate = DateTimeHelper.FormatReleaseDate(DateTime.Now),
                Description = $"Created by RallaTix Version {publishedByVersion}"
            };

            application.DeploymentTypes.Add(CreateDeploymentType(smsApp));

            // Clearing first means the application ends up with exactly one display info, in
            // smsApp.Language.
            application.DisplayInfo.Clear();
            application.DisplayInfo.DefaultLanguage = smsApp.Language;

            var newAppDisplayInfo = GetDisplayInfo(smsApp);

            application.DisplayInfo.Add(newAppDisplayInfo);

            application.Validate();
            // Store creates a new wrapper, saves it and returns the PackageID read back after the
            // save.
            return Store(application, smsApp);
        }

        /// <summary>
        /// Rebuilds the deployment type of an existing application from smsApp while keeping
        /// supersedence, dependencies, non-OS requirements and user categories. Unlike
        /// UpdateSmsApplication, it adds no OS requirements and leaves admin categories and
        /// security scopes untouched.
        /// </summary>
        public void RepublishSmsApplication(SmsApplication smsApp)
        {
        smsApp.CheckRequisites();
        NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);
           
        // The dependent-application list is collected from the CI ID before anything is saved,
        // because UpdateDependencies consumes it after the put.
        var appmanWrapper = GetApplicationFromPackageId(smsApp.PackageID);
        Application application = (Application)appmanWrapper.InnerAppManObject;
        var ciId = ConvertApplicationModelNameToCIID($"{application.Scope}/{application.Name}");
        List<string> listOfDependentAppIds = GetDependentAppIdList(ciId);
        
         application.AutoInstall = (smsApp.AllowAppTaskSequence
                               &&
                               smsApp.InstallationBehavior == InstallationBehavior.InstallForSystemIfResourceIsDeviceOtherwiseInstallForUser);
           
        IList<string> userCategories = new List<string>();
            Icon currentIcon = null;
            // Categories and icon are taken from the first display info before Clear discards all
            // entries; with no display info they stay an empty list and null.
            if (application.DisplayInfo != null && application.DisplayInfo.Any())
            {
                userCategories = application.DisplayInfo[0].UserCategories;
                currentIcon = application.DisplayInfo[0].Icon;
            }

            application.DisplayInfo.Clear();
            application.DisplayInfo.DefaultLanguage = smsApp.Language;

            var newAppDisplayInfo = GetDisplayInfo(smsApp);

            // A true result from PreserveExistingIcon only triggers the log line here.
            if (PreserveExistingIcon(newAppDisplayInfo, currentIcon))
            {
                _logger.LogInformation($"No icon was resolved for {smsApp.Title}; keeping the existing application icon.");
            }

            // Old categories are merged into the new display info, skipping those already present;
            // e.g. old [A,B] and new [B,C] give [B,C,A].
            foreach (var category in userCategories)
            {
                if (!newAppDisplayInfo.UserCategories.Contains(category))
                {
                    newAppDisplayInfo.UserCategories.Add(category);
                }
            }

            application.DisplayInfo.Add(newAppDisplayInfo);

            application.Title = smsApp.RemoveAppVersion ? RemoveVersionFromTitle(smsApp.Title, smsApp.Version) : smsApp.Title;
            application.SoftwareVersion = smsApp.Version;

            // Only DeploymentTypes[0] is read as the current deployment type, and the whole
            // collection is later replaced by the single new one, so any further deployment types
            // do not survive the save.
            DeploymentType currentDeploymentType = application.DeploymentTypes[0];
            // Both IDs are kept in locals because the collection is cleared below and
            // UpdateDependencies needs the old and new values after the save.
            ObjectId currentDeploymentTypeID = currentDeploymentType.Id;

            DeploymentType newDeploymentType = CreateDeploymentType(smsApp);
            ObjectId newDeploymentTypeID = newDeploymentType.Id;

            //Add Supersedence rule.
            foreach (var dep in currentDeploymentType.Supersedes)
            {
                newDeploymentType.Supersedes.Add(dep);
            }


            //Add dependency rules
            foreach (var dep in currentDeploymentType.Dependencies)
            {
                newDeploymentType.Dependencies.Add(dep);
            }
            //Copy Non-OS requirements into the new deployment type before publishing it.
            CopyNonOsRequirements(currentDeploymentType, newDeploymentType, false);


            application.ReleaseDate = DateTimeHelper.FormatReleaseDate(DateTime.Now);

            // Clear followed by Add leaves the application with exactly the new deployment type.
            application.DeploymentTypes.Clear();
            application.DeploymentTypes.Add(newDeploymentType);
            application.Description = $"Created by RallaTix Version {publishedByVersion}";


            // The edited Application is put back on the wrapper before PutWithRetry writes it;
            // Featured is stored as 1 or 0.
            appmanWrapper.InnerAppManObject = application;
            appmanWrapper.Featured = smsApp.IsFeatured ? 1 : 0;
            appmanWrapper.PutWithRetry();
            // Runs only after the put succeeds; if PutWithRetry throws, dependent applications are
            // not touched.
            UpdateDependencies(listOfDependentAppIds, currentDeploymentTypeID, newDeploymentTypeID);

        }

        /// <summary>
        /// Performs the same rebuild as republish, and also adds OS requirements, copies
        /// supersedence through CopySupersedenceRelationships, appends missing admin categories and
        /// updates security scopes. Failures in the dependency copy and in the scope update are
        /// logged and do not stop the save.
        /// </summary>
        public void UpdateSmsApplication(SmsApplication smsApp)
        {
            _logger.LogInformation($"Updating {smsApp.Title}");
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);
            var appmanWrapper = GetApplicationFromPackageId(smsApp.PackageID);
            Application application = (Application)appmanWrapper.InnerAppManObject;
            var ciId = ConvertApplicationModelNameToCIID($"{application.Scope}/{application.Name}");
            List<string> listOfDependentAppIds = GetDependentAppIdList(ciId);

            application.AutoInstall = (smsApp.AllowAppTaskSequence
                                       &&
                                       smsApp.InstallationBehavior == InstallationBehavior.InstallForSystemIfResourceIsDeviceOtherwiseInstallForUser);

            IList<string> userCategories = new List<string>();
            Icon currentIcon = null;
            if (application.DisplayInfo != null && application.DisplayInfo.Any())
            {
                userCategories = application.DisplayInfo[0].UserCategories;
                currentIcon = application.DisplayInfo[0].Icon;
            }

            application.DisplayInfo.Clear();
            application.DisplayInfo.DefaultLanguage = smsApp.Language;

            var newAppDisplayInfo = GetDisplayInfo(smsApp);

            if (PreserveExistingIcon(newAppDisplayInfo, currentIcon))
            {
                _logger.LogInformation($"No icon was resolved for {smsApp.Title}; keeping the existing application icon.");
            }

            foreach (var category in userCategories)
            {
                if (!newAppDisplayInfo.UserCategories.Contains(category))
                {
                    newAppDisplayInfo.UserCategories.Add(category);
                }
            }

            application.DisplayInfo.Add(newAppDisplayInfo);

            application.Title = smsApp.RemoveAppVersion ? RemoveVersionFromTitle(smsApp.Title, smsApp.Version) : smsApp.Title;
            application.SoftwareVersion = smsApp.Version;

            DeploymentType currentDeploymentType = application.DeploymentTypes[0];
            ObjectId currentDeploymentTypeID = currentDeploymentType.Id;

            DeploymentType newDeploymentType = CreateDeploymentType(smsApp);
            ObjectId newDeploymentTypeID = newDeploymentType.Id;

            // Passes true here, where the republish path passes false.
            CopyNonOsRequirements(currentDeploymentType, newDeploymentType, true);

            AddOsRequirements(smsApp, newDeploymentType);

            //Copy supersedence rule to version in CM
            CopySupersedenceRelationships(currentDeploymentType, newDeploymentType);


            //Copy Dependencies rule to version in CM

            try
            {
                int dependencyCount = 0;
                // DeploymentTypes[0] is still the old deployment type at this point, because the
                // collection is not cleared until just before the save.
                var currentDependencyRules = application.DeploymentTypes[0].Dependencies;

                foreach (DeploymentTypeRule dependency in currentDependencyRules)
                {

                    newDeploymentType.Dependencies.Add(dependency);
                    dependencyCount++;

                }

                if (dependencyCount > 0)
                {
                    // The count chooses the wording: 1 gives "1 dependency has been carried…", 3
                    // gives "3 dependencies have been carried…"; 0 logs nothing.
                    _logger.LogInformation($"{dependencyCount} dependenc{(dependencyCount > 1 ? "ies have" : "y has")} been carried from the previous deployment type.");
                }
            }
            catch(Exception ex)
            {
                // Only logged, so the update continues with whatever dependencies were added
                // before the failure.
                _logger.LogException("while preserving the dependencies from the previous release", ex);
            }

            // For each requested category not yet in CategoryIds, the array is rebuilt with that
            // category appended; e.g. existing [X] and requested [X,Y] yield [X,Y], and a category
            // already present leaves the array unchanged.
            foreach (var category in smsApp.AdminCategories)
            {
                var categoriesToAdd = new List<string>();

                if (!appmanWrapper.CategoryIds.Contains(category))
                {
                    categoriesToAdd.Add(category);
                }

                if (categoriesToAdd.Any())
                {
                    var existingCategories = appmanWrapper.CategoryIds.ToList();
                    existingCategories.AddRange(categoriesToAdd);
                    appmanWrapper.CategoryIds = existingCategories.ToArray();
                }
            }


            // Scopes are changed only when both the repository's SecurityScopes and the app's list
            // are non-empty; a failure is logged and the save still goes ahead.
            if (SecurityScopes.Any() && smsApp.SecurityScopes.Any())
            {
                try
                {
                    UpdateSecurityScopes(smsApp.PackageID, smsApp.SecurityScopes, smsApp.EnforceSecurityScopes);
                }
                catch (Exception ex)
                {
                    _logger.LogException("while updating Security Scopes for " + smsApp.Title, ex, "https://rallatix.com/ui-doc-sms-provider-permissions");
                }
            }

            // ReleaseDate is reset to the current date on every update.
            application.ReleaseDate = DateTimeHelper.FormatReleaseDate(DateTime.Now);

            application.DeploymentTypes.Clear();
            application.DeploymentTypes.Add(newDeploymentType);
            application.Description = $"Created by RallaTix Version {publishedByVersion}";
            appmanWrapper.InnerAppManObject = application;

            appmanWrapper.Featured = smsApp.IsFeatured ? 1 : 0;

            _logger.LogInformation("Sending " + smsApp.Title + " to SCCM");
            // The dependent applications are updated only after this save succeeds.
            appmanWrapper.PutWithRetry();
            UpdateDependencies(listOfDependentAppIds, currentDeploymentTypeID, newDeploymentTypeID);
        }

        /// <summary>
        /// Splits the model name at the first slash; e.g. "S1/A1" gives scope "S1" and name "A1".
        /// With no slash, IndexOf returns -1 and Substring(0, -1) throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public void DeleteApplication(string modelName, bool deleteContent = true)
        {
            DeleteApplication(modelName.Substring(0, modelName.IndexOf("/")), modelName.Substring(modelName.IndexOf("/") + 1), deleteContent);
        }

        /// <summary>
        /// Removes deployments, then every revision row, retiring the latest before its delete, and
        /// finally the latest revision's content folder when deleteContent is true. The first
        /// failed revision delete throws, so later revisions and the folder stay in place.
        /// </summary>
        public void DeleteApplication(string scopeId, string nameId, bool deleteContent = true)
        {
            string appTitle = GetApplicationTitleFromModelName(scopeId, nameId);
            // An unknown scope and name pair only logs a warning and deletes nothing.
            if (string.IsNullOrEmpty(appTitle))
            {
                _logger.LogWarning("Unable to find an application with ScopeId=" + scopeId + " and NameId=" + nameId);
                return;
            }
            _logger.LogInformation($"Deleting application " + appTitle);

            // Backslashes are doubled before quotes are escaped; the other order would double the
            // backslashes that escape the quotes. The values then sit inside the quoted LIKE
            // pattern, whose trailing /% matches every revision of the model.
            var safeScopeId = scopeId?.Replace("\\", "\\\\").Replace("'", "\\'");
            var safeNameId = nameId?.Replace("\\", "\\\\").Replace("'", "\\'");
            var query = $"SELECT * FROM SMS_Application WHERE CI_UniqueID LIKE '{safeScopeId}/{safeNameId}/%' ORDER BY CIVersion";
            WqlQueryResultsObject results = ExecuteQuery(query);
            string contentFolder = string.Empty;
            int resultIterations = 0;
            bool foundLatestVersion = false;

            // Deployments are removed before any revision row is touched.
            if (GetDeploymentCount(scopeId, nameId) > 0)
            {
                DeleteDeployments(scopeId, nameId);
            }

            foreach (WqlResultObject r in results)
            {
                resultIterations++;
                // IsLatest is compared as the string "True"; only such rows are retired and supply
                // the content folder.
                bool isLatestRow = r.PropertyList["IsLatest"] == "True";
                bool retireConfirmed = false;
                if (isLatestRow)
                {
                    foundLatestVersion = true;
                    _logger.LogInformation("Retiring latest version of " + appTitle + " (CIVersion=" + r.PropertyList["CIVersion"] + ")");

                    try
                    {
                        var setIsExpiredParams = new Dictionary<string, object>
                        {
                            { "Expired", true }
                        };
                        // Get re-reads the row after SetIsExpired, so IsExpired shows the server
                        // state rather than the value loaded by the query. A null IsExpired
                        // becomes an empty string and counts as not confirmed.
                        r.ExecuteMethod("SetIsExpired", setIsExpiredParams);

                        r.Get();
                        string isExpiredValue = r.PropertyList["IsExpired"]?.ToString() ?? string.Empty;
                        retireConfirmed = IsRetireConfirmed(isExpiredValue);

                        if (retireConfirmed)
                        {
                            _logger.LogInformation("Latest version of " + appTitle + " (CIVersion=" + r.PropertyList["CIVersion"] +
                                                   ") confirmed retired (IsExpired=True).");
                        }
                        else
                        {
                            _logger.LogWarning("Latest version of " + appTitle + " (CIVersion=" + r.PropertyList["CIVersion"] +
                                               ") still reports IsExpired=" + isExpiredValue +
                                               " after calling SetIsExpired. ConfigMgr may not have processed the retirement yet, " +
                                               "so the delete below is likely to fail with 'Could not delete active application'.");
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failed retire is logged but not rethrown, so the delete below is still
                        // attempted.
                        _logger.LogException("Failed to retire the latest version of " + appTitle + " (CIVersion=" + r.PropertyList["CIVersion"] +
                                             "). The delete below is expected to fail because the application is still active.",
                                            ex);
                    }

                    try
                    {
                        // The folder is the first content location of the first deployment type's
                        // script installer; if any cast or index fails here, contentFolder keeps
                        // its earlier value.
                        AppManWrapper wrapper = (AppManWrapper)AppManWrapper.WrapExisting(r, new ApplicationFactory());

                        Application application = (Application)wrapper.InnerAppManObject;
                        ScriptInstaller scriptInstaller = (ScriptInstaller)application.DeploymentTypes[0].Installer;
                        contentFolder = scriptInstaller.Contents[0].Location;
                    }
                    catch
                    {
                    }
                }

                try
                {
                    r.Delete();
                }
                catch (Exception exUnwrapped)
                {
                    string appendixMessage = string.Empty;
                    // Only WqlQueryException details are inspected: "lock" maps to a console lock
                    // message, and "active application" maps to a message that depends on the
                    // retire outcome. A matched message is logged and thrown as an
                    // InvalidOperationException wrapping the original. Anything else is logged and
                    // rethrown unchanged, and in both cases the loop stops.
                    if (exUnwrapped is WqlQueryException wqlException)
                    {
                        if (wqlException.Details.Contains("lock"))
                        {
                            appendixMessage = "Lock could not be obtained. Ensure application is not open in ConfigMgr Console.";
                        }
                        else if (IndicatesApplicationStillActive(wqlException.Details))
                        {
                            // E.g. the latest row with IsExpired still not "True" gives the first
                            // text; an older row, or a latest row confirmed retired, gives the
                            // second.
                            appendixMessage = isLatestRow && !retireConfirmed
                                ? "ConfigMgr reports this content version is still active. The retire step above did not take effect before delete was attempted."
                                : "ConfigMgr reports this content version is still active, even though it was not the version this run attempted to retire.";
                        }

                        if (!string.IsNullOrEmpty(appendixMessage))
                        {
                            _logger.LogException(appTitle + " content version = " + r.PropertyList["CIVersion"] + " has NOT been deleted. " + appendixMessage, exUnwrapped);
                            throw new InvalidOperationException(appendixMessage, exUnwrapped);
                        }
                    }
                    _logger.LogException(appTitle + " content version = " + r.PropertyList["CIVersion"] + " has NOT been deleted. Error has occurred. " + appendixMessage, exUnwrapped);
                    throw;
                }

                _logger.LogInformation(appTitle + " content version = " + r.PropertyList["CIVersion"] + " has been deleted.");
            }

            // Zero rows means the query matched no revision, although deployments may already have
            // been removed above.
            if (resultIterations == 0)
            {
                _logger.LogWarning("No application has been deleted.");
                return;
            }

            // Without an IsLatest row no content folder was read, so the method stops once the
            // revisions are deleted.
            if (!foundLatestVersion)
            {
                _logger.LogWarning($"{appTitle}: none of the {resultIterations} content version(s) evaluated had IsLatest=True, so no version was retired. " +
                                   "ConfigMgr may still treat an existing version as active, which can cause deletion to fail.");
                return;
            }

            // Empty when the lookup above failed or gave no location; no folder is touched then.
            if (string.IsNullOrEmpty(contentFolder))
            {
                _logger.LogWarning("Unable to find the content folder.");
                return;
            }

            // With deleteContent false, an existing folder stays on disk and nothing is logged. A
            // missing folder is reported only when deletion was requested.
            var di = new DirectoryInfo(contentFolder);
            if (di.Exists)
            {
                if (deleteContent)
                {

                    _logger.LogInformation("Deleting content folder: " + contentFolder);

                    try
                    {
                        // Deletes the folder recursively; an error is logged and not thrown, so
                        // the revisions stay deleted either way.
                        di.Delete(true);
                        _logger.LogInformation(appTitle + " has been fully removed from ConfigMgr.");
                    }
                    catch (Exception exc)
                    {
                        _logger.LogError("An error occurred while deleting the content folder: " + exc.Message + " " + exc.GetType().FullName);
                    }
                }
            }
            else
            {
                if (deleteContent)
                {
                    _logger.LogWarning("The content folder " + contentFolder + " doesn't exist.");
                }
            }
        }

        // Returns true only when the IsExpired property reports the string "True".
        internal static bool IsRetireConfirmed(string isExpiredPropertyValue)
        {
            // The string comparison is ordinal and case-sensitive, so "true" or "TRUE" give false.
            return isExpiredPropertyValue == "True";
        }

        // Returns true when the exception details contain the phrase "active application".
        internal static bool IndicatesApplicationStillActive(string wqlExceptionDetails)
        {
            // Null or empty details return false before Contains runs; the match is
            // case-sensitive.
            return !string.IsNullOrEmpty(wqlExceptionDetails) && wqlExceptionDetails.Contains("active application");
        }

        /// <summary>
        ///  Stores the SMS application and returns the package ID
        /// </summary>
        private string Store(Application application, SmsApplication smsApp)
        {
            // Passes the featured flag and the admin categories, as an array, to the overload
            // below.
            return Store(application, smsApp.IsFeatured, smsApp.AdminCategories.ToArray());
        }

        /// <summary>
        ///  Stores the SMS application and returns the package ID
        /// </summary>
        private string Store(Application application, bool isFeatured, string[] adminCategories)
        {
            ApplicationFactory factory = new ApplicationFactory();
            AppManWrapper wrapper =
                AppManWrapper.Create((ConnectionManagerBase)_connectionManager, factory) as AppManWrapper;

            // Categories are assigned only for a non-empty array, so null or empty keeps the new
            // wrapper's default.
            if (adminCategories != null && adminCategories.Length > 0)
            {
                wrapper.CategoryIds = adminCategories;
            }

            wrapper.InnerAppManObject = application;
            wrapper.Featured = (isFeatured) ? 1 : 0;
            wrapper.PutWithRetry();
            // Get re-reads the stored row so that PackageID, assigned by the server during the
            // put, can be read.
            wrapper.InnerResultObject.Get();
            return wrapper.InnerResultObject.PropertyList["PackageID"];
        }

        /// <summary>
        /// Replaces the exit codes of the first deployment type's script installer and saves, but
        /// only when ReturnCodesChanged reports a difference; otherwise nothing is written.
        /// </summary>
        public void UpdateReturnCodes(string packageId, List<ReturnCodeEntry> returnCodes)
        {
            var wrapper = GetApplicationFromPackageId(packageId);
            Application application = (Application)wrapper.InnerAppManObject;
            ScriptInstaller scriptInstaller =
                (ScriptInstaller)application.DeploymentTypes.First().Installer;

            IList<ExitCode> currentAppExitCodes = scriptInstaller.ExitCodes;

            #region Return Codes

            if (ReturnCodesChanged(returnCodes, currentAppExitCodes))
            {
                _logger.LogInformation("Updating return codes…");

                foreach (var returnCode in returnCodes)
                {
                    _logger.LogInformation($"Setting return code: {returnCode.Code.Value} - Type: {returnCode.Type.GetDescription()}");
                }

                // The list is rebuilt, not merged: each entry's code becomes an exit code, its
                // Type maps through ResolveExitCodeClass, and the description is "Customer
                // defined" for customer entries and the other fixed label otherwise.
                scriptInstaller.ExitCodes = returnCodes.ConvertAll(rc => new ExitCode
                {
                    Code = rc.Code.Value,
                    Class = ResolveExitCodeClass(rc.Type),
                    Description = (rc.IsCustomerDefined ? "Customer" : "RallaTix") + " defined",
                })
                    .ToArray();

                // The application is set back on the wrapper so the edited installer is part of
                // the save.
                wrapper.InnerAppManObject = application;
                wrapper.PutWithRetry();

                _logger.LogInformation("Return codes updated");
            }
            #endregion
        }


    }
}
