/*
 * Builds and maintains ConfigMgr applications through the SMS provider. CreateDeploymentType turns
 * an SmsApplication into a script-installer deployment type, with its commands, merged exit codes,
 * content, runtimes, run modes and processes to close, and GetDisplayInfo builds the matching
 * catalog entry. The remaining methods query the provider through ExecuteQuery, always passing
 * caller strings through EscapeWqlValue, to count or delete deployments, find applications that
 * depend on another one, rewrite their dependency operands to a new deployment type, add
 * supersedence, and append the version to superseded application titles. Changes are saved by
 * putting the AppManWrapper with PutWithRetry. GetDependentAppIdList returns the CI_ID strings
 * that UpdateDependencies takes as its list.
 */
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Expressions;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules;
using PelbeFen;
using VellaRix;
using TordeNia;
using TordeNia.ConfigMgr;
using System;
using System.Collections.Generic;
using System.Linq;

namespace AlroRex.ConfigMgr
{
    public partial class ConfigMgrSmsProviderHelper
    {
        /// <summary>
        /// For each superseded application that has a package ID, loads its latest provider objects
        /// and appends the software version to each title that lacks it. For example, Title "Tool"
        /// with SoftwareVersion "2.1" becomes "Tool [v2.1]". Because the title is only changed when
        /// it does not already contain the version, running the method again leaves such titles as
        /// they are.
        /// </summary>
        public void PutbackVersionNumber(ConfigMgrProductContentResolver contentResolver)
        {
            // Resolve must run first, because AppContents and the Superseded and PackageId values
            // used in the filter come from it.
            contentResolver.Resolve();
            foreach (var app in contentResolver.AppContents.Where(app => app.Superseded == true &&
                string.IsNullOrEmpty(app.PackageId) == false))
            {
                // The try sits inside the loop, so a failure on one application is logged and the
                // loop moves on to the next.
                try
                {
                    var smsAppList = GetLatestContentForApplications(app.PackageDirectory.FullName);
                    Logger.Write($"Found a superseded application: {app.PackageDirectory}", Logger.Severity.Debug);
                    // DefaultScope is set to the site's authoring scope before any application
                    // object is loaded or changed in the inner loop.
                    Microsoft.ConfigurationManagement.ApplicationManagement.NamedObject.DefaultScope = Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation.ApplicationFactory.GetAuthoringScope(_connectionManager);
                    foreach (var smsApp in smsAppList)
                    {
                        var appWrapper = GetApplicationFromModelName(smsApp.SecurityKey);
                        var application = (Microsoft.ConfigurationManagement.ApplicationManagement.Application)appWrapper.InnerAppManObject;
                        // An empty SoftwareVersion counts as contained in any title, so that case
                        // takes the else branch and the title is left unchanged.
                        if (!application.Title.Contains(application.SoftwareVersion))
                        {
                            Logger.Write("Appending software version " + application.SoftwareVersion + " to " + application.Title, Logger.Severity.Information);

                            var newTitle = application.Title + " [v" + application.SoftwareVersion + "]";
                            application.Title = newTitle;
                            // The changed application is assigned back to the wrapper before
                            // PutWithRetry, so the put sends the new title.
                            appWrapper.InnerAppManObject = application;
                            appWrapper.PutWithRetry();
                            Logger.Write("New application name: " + newTitle, Logger.Severity.Debug);
                        }
                        else
                            Logger.Write("No need to append the software version to " + application.Title, Logger.Severity.Debug);
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteException("while putting back the software version into the App name", ex);
                }
            }
        }
        /// <summary>
        /// Maps the logon requirement to RequiresLogOn: NoUserLoggedOn gives false,
        /// OnlyLoggedOn gives true, and LoggedOnOrOff gives null. Any other
        /// value also returns null.
        /// </summary>
        public bool? GetLogonRequirement(Enums.LogonRequirement logonRequirement)
        {
            bool? requiresLogon = null;

            switch (logonRequirement)
            {
                case Enums.LogonRequirement.NoUserLoggedOn:
                    requiresLogon = false;
                    break;
                case Enums.LogonRequirement.LoggedOnOrOff:
                    requiresLogon = null;
                    break;
                case Enums.LogonRequirement.OnlyLoggedOn:
                    requiresLogon = true;
                    break;
            }

            return requiresLogon;
        }

        /// <summary>
        /// Adds each name from a '|' separated list to the installer's list of processes that must
        /// be closed before installation. Each entry gets a display name built from the process
        /// name. Nothing is added when the site or console lacks install-behavior support. In that
        /// case a warning naming both minimum versions is logged.
        /// </summary>
        private void FillProcessList(string processList, Microsoft.ConfigurationManagement.ApplicationManagement.ScriptInstaller installer)
        {
            if (SupportsInstallBehavior == false)
            {
                Logger.Write(string.Format("ConfigMgr installation behavior will not process. The feature requires at least a site version of {0} and an installed console version of {1}", _min_site_version_for_install_behavior, _min_console_version_for_install_behavior), Logger.Severity.Warning);
                return;
            }

            try
            {
                var processArray = SplitStringByChar(processList, '|');
                foreach (string process in processArray)
                {
                    // The per-entry try lets the remaining processes still be added when one entry
                    // fails.
                    try
                    {
                        Logger.Write("Adding an executable file to close before installation: " + process, Logger.Severity.Debug);
                        // The display name is the process name with ".exe" removed, for example
                        // "setup.exe" becomes "setup". Replace is case-sensitive, so "SETUP.EXE"
                        // keeps its extension.
                        var processDisplayInfo = new Microsoft.ConfigurationManagement.ApplicationManagement.ProcessDisplayName { DisplayName = process.Replace(".exe", string.Empty), Language = "En" };
                        var processInfo = new Microsoft.ConfigurationManagement.ApplicationManagement.ProcessInformation() { Name = process };
                        processInfo.DisplayInfo.Add(processDisplayInfo);
                        installer.InstallProcessDetection.ProcessList.Add(processInfo);
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteException("while adding an executable file to close.", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while adding an executable file to close.", ex);
            }
        }
        /// <summary>
        /// Builds the catalog display info from the SmsApplication. Optional fields are set only
        /// when the source has a value, and a value that cannot be used is skipped without failing
        /// the whole object.
        /// </summary>
        private Microsoft.ConfigurationManagement.ApplicationManagement.AppDisplayInfo GetDisplayInfo(SmsApplication smsApp)
        {
            // The title uses CustomLocalizedName when it is set. Otherwise it uses the title with
            // the version removed by RemoveVersionFromTitle. ReleaseDate is the current local date
            // as a short date string in the current culture's format.
            var displayInfo = new Microsoft.ConfigurationManagement.ApplicationManagement.AppDisplayInfo()
            {
                Description = smsApp.Description,
                Title = !string.IsNullOrEmpty(smsApp.CustomLocalizedName) ? smsApp.CustomLocalizedName : RemoveVersionFromTitle(smsApp.Title, smsApp.Version),
                ReleaseDate = DateTime.Now.ToShortDateString(),
                Version = smsApp.Version,
                Publisher = smsApp.Manufacturer
            };

            if (string.IsNullOrEmpty(smsApp.PrivacyUrl) == false)
            {
                try
                {
                    // A value that is not a valid absolute URI makes the Uri constructor throw.
                    // The empty catch then leaves PrivacyUrl unset, and the same holds for InfoUrl
                    // below.
                    displayInfo.PrivacyUrl = new Uri(smsApp.PrivacyUrl);
                }
                catch { }
            }
            if (string.IsNullOrEmpty(smsApp.Keywords) == false)
            {
                try
                {
                    // Keywords are '|' separated, and empty entries are dropped, so "a||b|" gives
                    // the two tags "a" and "b".
                    string[] keywordList = smsApp.Keywords.Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (string keyword in keywordList)
                    {
                        displayInfo.Tags.Add(keyword);
                    }
                }
                catch { }
            }
            if (string.IsNullOrEmpty(smsApp.Documentation) == false)
            {
                try
                {
                    displayInfo.InfoUrl = new Uri(smsApp.Documentation);
                }
                catch { }
            }
            if (smsApp.Icon != null)
            {
                displayInfo.Icon = smsApp.Icon;
            }
            // Categories are assigned only when the list has at least one entry, so a null or
            // empty list leaves the display info's own value in place.
            if (smsApp.UserCategories != null && smsApp.UserCategories.Count > 0)
            {
                displayInfo.UserCategories = smsApp.UserCategories;
            }

            displayInfo.Language = smsApp.Language;

            return displayInfo;
        }
        /// <summary>
        /// Looks up the application model name for the package ID, then returns the model name of
        /// that application's current deployment type. The result is an empty string when none is
        /// found.
        /// </summary>
        public string GetAppDeploymentTypeID(AppSettings packageFile)
        {
            var appModelName = GetApplicationModelNameFromPackageId(packageFile.PackageID);
            return GetAppDeploymentTypeModelNameFromAppModelName(appModelName);
        }
        /// <summary>
        /// Throws ArgumentNullException for a null or empty name before the try, so that error
        /// reaches the caller. Query failures are logged and give an empty string.
        /// </summary>
        public string GetAppDeploymentTypeModelNameFromAppModelName(string appModelName)
        {
            if (string.IsNullOrEmpty(appModelName))
                throw new ArgumentNullException(nameof(appModelName));
            try
            {
                Logger.Write("Searching for application deployment types from app model name: " + appModelName, Logger.Severity.Debug);

                // The query keeps only deployment types that are the latest revision and not
                // expired. Only the first returned row is read, and its ModelName is returned at
                // once.
                var query = "SELECT ModelName FROM SMS_DeploymentType WHERE AppModelName='" + EscapeWqlValue(appModelName) + "' AND IsExpired = 'False' AND IsLatest = 'True'";

                foreach (WqlResultObject o in ExecuteQuery(query))
                {
                    var modelName = o["ModelName"].StringValue;
                    Logger.Write("Model name is " + modelName, Logger.Severity.Debug);
                    return modelName;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while retrieving ConfigMgr Application deployment type [AppModelName: " + appModelName + "]", ex);
            }
            return string.Empty;
        }
        /// <summary>
        /// Builds a script-installer deployment type from the SmsApplication. It sets the install,
        /// repair and uninstall commands and a PowerShell detection script, merges exit codes,
        /// attaches content from the source folder, clamps the runtimes, maps the run options and
        /// adds the processes to close. The deployment type is titled after the application and
        /// gets its OS requirements from AddOsRequirements.
        /// </summary>
        internal Microsoft.ConfigurationManagement.ApplicationManagement.DeploymentType CreateDeploymentType(SmsApplication smsApp)
        {
            var msiInstaller = new Microsoft.ConfigurationManagement.ApplicationManagement.ScriptInstaller();
            msiInstaller.InstallCommandLine = "RallaTix-ScriptRunner.exe /InstallPackage";
            if (string.IsNullOrEmpty(smsApp.MsiProductCode) == false)
            {
                try
                {
                    // A repair command is set only when an MSI product code exists, and it runs
                    // msiexec /f quietly against that product code.
                    msiInstaller.RepairCommandLine = "msiexec.exe /f " + smsApp.MsiProductCode + " /q";
                }
                catch { }
            }
            // An uninstall command is set when there is an MSI product code or when the
            // application is marked as one that can be uninstalled.
            if (string.IsNullOrEmpty(smsApp.MsiProductCode) == false || smsApp.CanBeUninstalled == true)
            {
                try
                {
                    msiInstaller.UninstallCommandLine = "RallaTix-ScriptRunner.exe /UninstallPackage";
                }
                catch { }
            }
            msiInstaller.RedirectCommandLine = smsApp.RunAs32On64;
            msiInstaller.DetectionScript = new Microsoft.ConfigurationManagement.ApplicationManagement.Script() { Text = smsApp.PowerShellDetectionScript, Language = Microsoft.ConfigurationManagement.ApplicationManagement.ScriptLanguage.PowerShell.ToString() };

            var velverenDefinedExitCodes = GetVelverenDefinedExitCodes(smsApp);
            var customerDefinedExitCodes = GetCustomerDefinedExitCodes(smsApp);
            // When the customer defines any exit codes, the installer's existing codes are cleared
            // first. The customer's codes then form the base list in their given order.
            if (customerDefinedExitCodes.Any())
            {
                // First clear the exit codes in the MSI Installer.
                msiInstaller.ExitCodes.Clear();

                // Then add each customer defined exit code in order.
                foreach (var customerDefinedExitCode in customerDefinedExitCodes)
                {
                    Logger.Write($"{customerDefinedExitCode.Description} exit code [Code: {customerDefinedExitCode.Code}] [Type: {customerDefinedExitCode.Class}]", Logger.Severity.Information);
                    msiInstaller.ExitCodes.Add(customerDefinedExitCode);
                }
            }

            // Predefined codes are added only for values not already in the list, so a customer
            // entry wins on a clash. For example, if the customer defined code 5 as a failure, the
            // predefined code 5 is skipped and the rest are still added.
            foreach (var exitCode in velverenDefinedExitCodes)
            {
                if (!msiInstaller.ExitCodes.Any(ec => ec.Code == exitCode.Code))
                {
                    // Only add predefined exit codes whose code
                    // the customer has not already defined.
                    Logger.Write($"RallaTix defined exit code [Code: {exitCode.Code}] [Type: {exitCode.Class}]", Logger.Severity.Information);
                    msiInstaller.ExitCodes.Add(exitCode);
                }
            }
            Microsoft.ConfigurationManagement.ApplicationManagement.Content content = Microsoft.ConfigurationManagement.ApplicationManagement.ContentImporter.CreateContentFromFolder(smsApp.SourcePath);
            // When no content is created from the source path, the runtime, interaction, restart,
            // execution-context and logon settings below keep their installer defaults.
            if (content != null)
            {
                // With this option set, clients on a slow network download the content rather than
                // skip it, and they may fall back to unprotected distribution points.
                if (smsApp.AllowDPFromSiteDefaultBoundary)
                {
                    content.OnSlowNetwork = Microsoft.ConfigurationManagement.ApplicationManagement.ContentHandlingMode.Download;
                    content.FallbackToUnprotectedDP = true;
                }
                msiInstaller.Contents.Add(content);
                msiInstaller.InstallContent = new Microsoft.ConfigurationManagement.ApplicationManagement.ContentRef(content);
                // EstimatedRuntime is clamped to 0..32767 and MaxRuntime to 15..720. For example,
                // an estimate of 40000 becomes 32767, and a maximum of 5 becomes 15 while 1000
                // becomes 720.
                msiInstaller.ExecuteTime = Math.Max(Math.Min(smsApp.EstimatedRuntime, 32767), 0);
                msiInstaller.MaxExecuteTime = Math.Max(Math.Min(smsApp.MaxRuntime, 720), 15);
                // Each of the three mappings converts by member name. The local enum value's name
                // is parsed as the SDK enum, so both enums must share member names. A name missing
                // from the SDK enum, or an undefined local value, makes Enum.Parse throw, and that
                // exception leaves this method.
                msiInstaller.UserInteractionMode = (Microsoft.ConfigurationManagement.ApplicationManagement.UserInteractionMode)(Enum.Parse(typeof(Microsoft.ConfigurationManagement.ApplicationManagement.UserInteractionMode), Enum.GetName(typeof(Enums.ProgramVisibility), smsApp.ProgramVisibility)));
                msiInstaller.PostInstallBehavior = (Microsoft.ConfigurationManagement.ApplicationManagement.PostExecutionBehavior)(Enum.Parse(typeof(Microsoft.ConfigurationManagement.ApplicationManagement.PostExecutionBehavior), Enum.GetName(typeof(Enums.RestartBehavior), smsApp.RestartBehavior)));
                msiInstaller.ExecutionContext = (Microsoft.ConfigurationManagement.ApplicationManagement.ExecutionContext)(Enum.Parse(typeof(Microsoft.ConfigurationManagement.ApplicationManagement.ExecutionContext), Enum.GetName(typeof(evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior), smsApp.InstallationBehavior)));
                msiInstaller.RequiresLogOn = GetLogonRequirement(smsApp.LogonRequirement);
                msiInstaller.RequiresUserInteraction = smsApp.AllowUserInteraction;
            }
            // FillProcessList checks SupportsInstallBehavior itself as well. Here the extra check
            // means it is only called when support exists and a process list is given.
            if (SupportsInstallBehavior && string.IsNullOrEmpty(smsApp.KillProcess) == false)
            {
                FillProcessList(smsApp.KillProcess, msiInstaller);
            }
            // The installer is wrapped in a deployment type with the technology "Script" and the
            // host type "Native".
            var deploymentType = new Microsoft.ConfigurationManagement.ApplicationManagement.DeploymentType(msiInstaller, "Script", "Native");
            deploymentType.Title = smsApp.Title;

            AddOsRequirements(smsApp, deploymentType);

            return deploymentType;
        }

        /// <summary>
        /// Counts the assignments whose AssignedCI_UniqueID starts with "scopeId/nameId/". That
        /// prefix selects every revision of the application. The count is read from the first row's
        /// Count property, and 0 is returned when no row comes back.
        /// </summary>
        public int GetDeploymentCount(string scopeId, string nameId)
        {
            var query = "SELECT COUNT(AssignmentID) FROM SMS_ApplicationAssignment WHERE AssignedCI_UniqueID LIKE '" + EscapeWqlValue(scopeId) + "/" + EscapeWqlValue(nameId) + "/%'";

            foreach (WqlResultObject wro in ExecuteQuery(query))
            {
                return Convert.ToInt32(wro.PropertyList["Count"]);
            }
            return 0;
        }
        /// <summary>
        /// Deletes every assignment of the application that GetDeploymentCount finds and returns
        /// the number actually deleted. A deployment that fails to delete is logged and not
        /// counted, so the result can be lower than the count found.
        /// </summary>
        public int DeleteDeployments(string scopeId, string nameId)
        {
            var appName = GetApplicationTitleFromModelName(scopeId, nameId);

            Logger.Write("Deleting deployments for: " + appName, Logger.Severity.Information);

            var deploymentCount = GetDeploymentCount(scopeId, nameId);
            Logger.Write($"{deploymentCount} deployments found.", Logger.Severity.Information);
            var deletedDeploymentCount = 0;

            // When the count is zero, the second query is skipped entirely.
            if (deploymentCount > 0)
            {
                var query = "SELECT * FROM SMS_ApplicationAssignment WHERE AssignedCI_UniqueID LIKE '" + EscapeWqlValue(scopeId) + "/" + EscapeWqlValue(nameId) + "/%'";
                var objectList = ExecuteQuery(query);
                foreach (WqlResultObject o in objectList)
                {
                    try
                    {
                        o.Delete();
                        deletedDeploymentCount += 1;
                        try
                        {
                            // The intent and collection are read from the already loaded object
                            // after Delete. DesiredConfigType "1" is logged as Install and any
                            // other value as Uninstall. If reading them fails, a plain message is
                            // logged instead and the deletion still counts.
                            var intent = o.PropertyList["DesiredConfigType"] == "1" ? "Install" : "Uninstall";
                            var collectionName = o.PropertyList["CollectionName"];
                            Logger.Write("Deployment to: " + collectionName + " with intent: " + intent + " has been deleted.", Logger.Severity.Information);
                        }
                        catch
                        {
                            Logger.Write("Deployment deleted.", Logger.Severity.Information);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Write("An error occurred while deleting a deployment: " + ex.Message + " " + ex.GetType().FullName, Logger.Severity.Errors);
                    }
                }
            }
            return deletedDeploymentCount;
        }
        /// <summary>
        /// Sums the operands of every dependency rule across all deployment types. For example, one
        /// type with a rule of two operands and another with a rule of one gives 3. On an
        /// exception, the total counted so far is returned after logging.
        /// </summary>
        public int GetDependencyCount(Microsoft.ConfigurationManagement.ApplicationManagement.Application app)
        {
            var count = 0;
            try
            {
                var dts = app.DeploymentTypes;
                foreach (var dt in dts)
                {
                    foreach (var rule in dt.Dependencies)
                    {
                        var exp = rule.Expression as DeploymentTypeExpression;
                        count += exp.Operands.Count;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting dependency count for " + app.Name, ex);
            }
            return count;
        }
        /// <summary>
        /// Finds the latest CI_ID for the model name "scopeId/nameId", keeping only the first row.
        /// It then returns the CI_IDs of applications that have a dependency on that CI_ID. Errors
        /// are logged, and the list gathered so far is returned.
        /// </summary>
        public List<string> GetReferalApplicationIDs(string scopeId, string nameId)
        {
            var output = new List<string>();
            try
            {
                var query = "SELECT CI_ID FROM SMS_ApplicationLatest WHERE ModelName='" + EscapeWqlValue(scopeId) + "/" + EscapeWqlValue(nameId) + "'";
                var objectList = ExecuteQuery(query);
                var appCIID = "";
                foreach (WqlResultObject o in objectList)
                {
                    appCIID = o.PropertyList["CI_ID"];
                    break;
                }
                query = "SELECT FromApplicationCIID FROM SMS_AppDependenceRelation_Flat WHERE ToApplicationCIID='" + appCIID + "'";
                objectList = ExecuteQuery(query);
                foreach (WqlResultObject o in objectList)
                {
                    output.Add(o.PropertyList["FromApplicationCIID"]);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting referal application IDs", ex);
            }
            return output;
        }
        /// <summary>
        /// Loads the application with this CI_ID and points every dependency operand that names
        /// oldDTID at newDTID, then saves it. Failures are logged and not rethrown, so
        /// UpdateDependencies continues with the next application.
        /// </summary>
        private void UpdateAppDependencyReference(string appCIID, Microsoft.ConfigurationManagement.ApplicationManagement.ObjectId oldDTID, Microsoft.ConfigurationManagement.ApplicationManagement.ObjectId newDTID)
        {
            try
            {
                Logger.Write("Updating dependencies for: " + GetApplicationTitleFromCIID(appCIID), Logger.Severity.Information);
                var appMgr = GetApplicationFromCIID(appCIID);
                var app = (Microsoft.ConfigurationManagement.ApplicationManagement.Application)appMgr.InnerAppManObject;
                // Every deployment type's dependencies are rewritten.
                foreach (var deploymentType in app.DeploymentTypes)
                {
                    // Operands are changed in place on the existing rule objects. The rules are
                    // then collected, cleared from the deployment type and added back in the same
                    // order before the put.
                    var dependencyRules = new List<Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules.DeploymentTypeRule>();
                    foreach (var rule in deploymentType.Dependencies)
                    {
                        foreach (var op in (rule.Expression as DeploymentTypeExpression).Operands)
                        {
                            // The scope comparison ignores case, but the logical-name comparison
                            // is case-sensitive. An operand must match on both to be rewritten.
                            if ((String.Compare(op.DeploymentTypeAuthoringScopeId, oldDTID.Scope, true) == 0) &&
                                (String.Compare(op.DeploymentTypeLogicalName, oldDTID.Name) == 0))
                            {
                                op.DeploymentTypeAuthoringScopeId = newDTID.Scope;
                                op.DeploymentTypeLogicalName = newDTID.Name;
                            }
                        }
                        dependencyRules.Add(rule);
                    }
                    deploymentType.Dependencies.Clear();
                    foreach (var rule in dependencyRules)
                    {
                        deploymentType.Dependencies.Add(rule);
                    }
                }
                // The edited application is assigned back to the wrapper before PutWithRetry, so
                // the rewritten dependencies are what gets saved.
                appMgr.InnerAppManObject = app;
                appMgr.Featured = appMgr.Featured;
                appMgr.PutWithRetry();
            }
            catch (Exception ex)
            {
                Logger.WriteException("while updating a dependency in application " + appCIID, ex);
            }
        }

        /// <summary>
        /// Rewrites the dependency references in each listed application, given as CI_IDs, from
        /// oldDTID to newDTID. An empty list does nothing.
        /// </summary>
        internal void UpdateDependencies(List<string> dependentAppList, Microsoft.ConfigurationManagement.ApplicationManagement.ObjectId oldDTID, Microsoft.ConfigurationManagement.ApplicationManagement.ObjectId newDTID)
        {
            try
            {
                if (dependentAppList.Count > 0)
                {
                    Logger.Write($"Updating dependencies… {dependentAppList.Count} dependent applications.", Logger.Severity.Information);
                    foreach (var appCIID in dependentAppList)
                    {
                        UpdateAppDependencyReference(appCIID, oldDTID, newDTID);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while updating dependencies for an updated application", ex);
            }
        }

        /// <summary>
        /// Returns the CI_IDs of applications that depend on the application with the given CI_ID.
        /// On a query error the exception is logged, and the IDs gathered so far are returned.
        /// </summary>
        internal List<string> GetDependentAppIdList(string appId)
        {
            var appList = new List<string>();

            try
            {
                var query = "SELECT FromApplicationCIID FROM SMS_AppDependenceRelation_Flat WHERE ToApplicationCIID='" + EscapeWqlValue(appId) + "'";
                foreach (WqlResultObject o in ExecuteQuery(query))
                {
                    appList.Add(o.PropertyList["FromApplicationCIID"]);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("Can't get ID of applications dependent of " + appId, ex);
            }
            return appList;
        }
        /// <summary>
        /// Only the new application is saved, and the old one is left unchanged. Both applications
        /// must have at least one deployment type, because index 0 is read. An empty list throws,
        /// and that exception leaves this method.
        /// </summary>
        public void AddSupersedenceRelationship(Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation.AppManWrapper oldApp, Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation.AppManWrapper newApp)
        {
            var oldApplication = (Microsoft.ConfigurationManagement.ApplicationManagement.Application)oldApp.InnerAppManObject;
            var newApplication = (Microsoft.ConfigurationManagement.ApplicationManagement.Application)newApp.InnerAppManObject;
            // Names the old application by its scope and name, then the old first deployment
            // type's scope and name. The rule marks that deployment type as Prohibited and is
            // attached to the new application's first deployment type.
            var intentExpression = new DeploymentTypeIntentExpression(oldApplication.Id.Scope, oldApplication.Id.Name, 0, oldApplication.DeploymentTypes[0].Id.Scope, oldApplication.DeploymentTypes[0].Name, 0, DeploymentTypeDesiredState.Prohibited, true);
            var supersedenceRule = new Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules.DeploymentTypeRule(Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules.NoncomplianceSeverity.None, null, intentExpression);
            newApplication.DeploymentTypes[0].Supersedes.Add(supersedenceRule);
            newApp.PutWithRetry();
        }

        /// <summary>
        /// Backslashes are doubled before quotes are escaped, so the backslash added in front of a
        /// quote is not doubled again. For example, O'Brien\x becomes O\'Brien\\x. A null or empty
        /// value is returned as it is.
        /// </summary>
        private static string EscapeWqlValue(string value)
        {
            if (string.IsNullOrEmpty(value))
                return value;
            return value.Replace("\\", "\\\\").Replace("'", "\\'");
        }
    }

}
