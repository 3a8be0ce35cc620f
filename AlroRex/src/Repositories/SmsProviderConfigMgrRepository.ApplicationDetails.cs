/*
 * Reads and edits ConfigMgr applications through the SMS provider. It lists security scopes and
 * compares an object's scope memberships with a wanted set. It rewrites the script deployment
 * types of an application (detection script, execution context, logon and interaction flags),
 * gathers retention data, and builds Software Center display data. The edits follow one order: set
 * the authoring scope on the static NamedObject.DefaultScope, load the application wrapper by
 * package ID or model name, cast its inner object to Application, change it, then save with
 * PutWithRetry. Several methods log read failures and return an empty or partial result instead of
 * throwing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Newtonsoft.Json;
using AlroRex.ConfigMgr;
using AlroRex.Helpers;
using velveren.Logger.Extensions;
using AlroRex.Repositories.Interfaces;
using CylaTra;
using TordeNia.ConfigMgr;
using velveren.Logger;
using PelbeFen;
using Enums = PelbeFen.Enums;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System.Management;
using InstallationBehavior = evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior;
using AppSettings = evlaDex.Shared.Models.AppSettings;

namespace AlroRex.Repositories
{
    public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository
    {
        #region ConfigMgr Security Scopes
        /// <summary>
        /// Lists every security scope except the built-in default one; a failure in the query or in
        /// reading a property is logged and the scopes read so far are returned, so callers get an
        /// empty or partial list instead of an exception.
        /// </summary>
        public List<SmsSecuredCategory> GetSecurityScopes()
        {
            var result = new List<SmsSecuredCategory>();

            try
            {
                //ignore Default security scope
                var wmiQuery = "CategoryID !='SMS00ALL'";
                // The third argument limits the properties fetched to the five read below, so
                // reading a further property means adding it to this list too.
                var scopes = GetFilteredInstances("SMS_SecuredCategory", wmiQuery,
                    "CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects");
                foreach (var scope in scopes)
                {
                    var securedCategory = new SmsSecuredCategory
                    {
                        CategoryId = scope["CategoryID"].StringValue,
                        CategoryName = scope["CategoryName"].StringValue,
                        CategoryDescription = scope["CategoryDescription"].StringValue,
                        NumberOfAdmins = scope["NumberOfAdmins"].IntegerValue,
                        NumberOfObjects = scope["NumberOfObjects"].IntegerValue
                    };
                    result.Add(securedCategory);
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting all security scopes", ex);
            }

            return result;
        }
        /// <summary>
        /// Same query and mapping as GetSecurityScopes, but there is no try/catch here, so an
        /// exception from GetFilteredInstancesAsync or from the projection reaches the caller.
        /// </summary>
        public async System.Threading.Tasks.Task<List<SmsSecuredCategory>> GetSecurityScopesAsync()
        {
            var wmiQuery = "CategoryID !='SMS00ALL'";
            var result = await GetFilteredInstancesAsync(
                SmsSecuredCategory.ClassName,
                wmiQuery,
                cat => new SmsSecuredCategory
                {
                    CategoryId = cat["CategoryID"].StringValue,
                    CategoryName = cat["CategoryName"].StringValue,
                    CategoryDescription = cat["CategoryDescription"].StringValue,
                    NumberOfAdmins = cat["NumberOfAdmins"].IntegerValue,
                    NumberOfObjects = cat["NumberOfObjects"].IntegerValue
                },
                "CategoryID, CategoryDescription, CategoryName, NumberOfAdmins, NumberOfObjects",
                true)
                .ConfigureAwait(false);
            return result;
        }
        /// <summary>
        /// Memberships the object has that are not in scopesToProcess, compared with
        /// SmsSecuredCategory's equality; Except also drops duplicates. Example: memberships {A, B,
        /// C} and scopesToProcess {B} give {A, C}.
        /// </summary>
        private List<SmsSecuredCategory> GetExtraScopes(string modelName, Enums.ConfigMgrObjectType objectType, IEnumerable<SmsSecuredCategory> scopesToProcess)
        {
            var scopes = GetSecurityScopeMemberships(modelName, objectType);
            return scopes.Except(scopesToProcess).ToList();
        }
        /// <summary>
        /// The reverse of GetExtraScopes: wanted scopes the object lacks. Example: scopesToProcess
        /// {B, D} and memberships {A, B} give {D}.
        /// </summary>
        private List<SmsSecuredCategory> GetMissingScopes(string objectKey, Enums.ConfigMgrObjectType objectType, IEnumerable<SmsSecuredCategory> scopesToProcess)
        {
            var scopes = GetSecurityScopeMemberships(objectKey, objectType);
            return scopesToProcess.Except(scopes).ToList();
        }
        public void UpdateDetectionMethod(SmsApplication smsApplication)
        {
            // The authoring scope is set on the static NamedObject.DefaultScope before the
            // application is loaded; this is process-wide state that the other editing methods
            // here set in the same way.
            Microsoft.ConfigurationManagement.ApplicationManagement.NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);
            var appMan = GetApplicationFromPackageId(smsApplication.PackageID);
            var app = (Microsoft.ConfigurationManagement.ApplicationManagement.Application)appMan.InnerAppManObject;

            foreach (var dep in app.DeploymentTypes)
            {
                // The detection script is replaced on every script deployment type of the
                // application; a deployment type of another kind has none and is passed over.
                var scriptInstaller = dep.Installer as ScriptInstaller;
                if (scriptInstaller == null) continue;

                scriptInstaller.DetectionScript = new Script()
                {
                    Text = smsApplication.PowerShellDetectionScript,
                    Language = Microsoft.ConfigurationManagement.ApplicationManagement.ScriptLanguage.PowerShell.ToString()
                };

            }

            // Saved once after the loop, whether or not any script deployment type was changed.
            appMan.PutWithRetry();
        }
        /// <summary>
        /// Returns the execution context of the first script deployment type, converted to
        /// InstallationBehavior; null when the application cannot be resolved or has no script
        /// deployment type.
        /// </summary>
        public InstallationBehavior? GetPublishedInstallationBehavior(string packageId)
        {
            // The timer is disposed when the method leaves the using block, so it covers the early
            // returns as well.
            using (_logger.StartPerfTimer(
                $"Reading the published install context for [PackageID: {packageId}]",
                0, true, true, true))
            {
                Microsoft.ConfigurationManagement.ApplicationManagement.NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);
                var appMan = GetApplicationFromPackageId(packageId);
                if (appMan?.InnerAppManObject == null)
                    return null;
                var app = (Microsoft.ConfigurationManagement.ApplicationManagement.Application)appMan.InnerAppManObject;

                foreach (var dep in app.DeploymentTypes)
                {
                    var scriptInstaller = dep.Installer as ScriptInstaller;
                    if (scriptInstaller != null)
                    {
                        // Converts by enum name, e.g. an execution context named System becomes
                        // InstallationBehavior.System; Enum.Parse throws if the name has no match
                        // in InstallationBehavior.
                        return (InstallationBehavior)System.Enum.Parse(typeof(InstallationBehavior), scriptInstaller.ExecutionContext.ToString());
                    }
                }
                return null;
            }
        }
        /// <summary>
        /// Applies the install settings of smsApplication to every script deployment type and
        /// saves; an unresolved application is logged as a warning and left unchanged.
        /// </summary>
        public void UpdateInstallContext(SmsApplication smsApplication)
        {
            Microsoft.ConfigurationManagement.ApplicationManagement.NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);
            var appMan = GetApplicationFromPackageId(smsApplication.PackageID);
            if (appMan?.InnerAppManObject == null)
            {
                _logger.LogWarning($"Skipped the install context correction for [PackageID: {smsApplication.PackageID}] because its ConfigMgr application could not be resolved.");
                return;
            }
            var app = (Microsoft.ConfigurationManagement.ApplicationManagement.Application)appMan.InnerAppManObject;

            // AutoInstall is true only when both conditions hold; for example AllowAppTaskSequence
            // true with InstallationBehavior.User gives false.
            app.AutoInstall = smsApplication.AllowAppTaskSequence && smsApplication.InstallationBehavior == InstallationBehavior.System;

            foreach (var dep in app.DeploymentTypes)
            {
                var scriptInstaller = dep.Installer as ScriptInstaller;
                if (scriptInstaller == null) continue;

                // The opposite name conversion to GetPublishedInstallationBehavior: the
                // InstallationBehavior name is parsed as an ExecutionContext. An undefined value
                // gives a null name from Enum.GetName, and Enum.Parse then throws.
                scriptInstaller.ExecutionContext = (Microsoft.ConfigurationManagement.ApplicationManagement.ExecutionContext)System.Enum.Parse(
                    typeof(Microsoft.ConfigurationManagement.ApplicationManagement.ExecutionContext),
                    System.Enum.GetName(typeof(InstallationBehavior), smsApplication.InstallationBehavior));

                // Maps the logon requirement to a nullable flag, where null leaves logon state
                // unrestricted.
                scriptInstaller.RequiresLogOn = GetLogonRequirement(smsApplication.LogonRequirement);
                scriptInstaller.RequiresUserInteraction = smsApplication.AllowUserInteraction;

                // The detection script is replaced here as well, so this method also does what
                // UpdateDetectionMethod does for each script deployment type.
                scriptInstaller.DetectionScript = new Script()
                {
                    Text = smsApplication.PowerShellDetectionScript,
                    Language = Microsoft.ConfigurationManagement.ApplicationManagement.ScriptLanguage.PowerShell.ToString()
                };

            }

            appMan.PutWithRetry();
        }
        /// <summary>
        /// Resolves the package ID to a model name, loads that application, and combines its WQL
        /// properties with the content folder data.
        /// </summary>
        public RetainedAppInfo GetRetainedAppInfo(ConfigMgrAppContent appContent)
        {
            var modelName = GetApplicationModelNameFromPackageId(
                appContent.PackageId);
            var appMan = GetApplicationFromModelName(modelName);
            var app = (Microsoft.ConfigurationManagement.ApplicationManagement.Application)appMan.InnerAppManObject;
            var wqlApp = appMan.InnerResultObject;

            var dateCreated = DateTime.MinValue;
            try
            {
                // Reading DateCreated may throw; the catch leaves DateTime.MinValue, which
                // ResolveRetentionDate treats as missing.
                dateCreated = wqlApp["DateCreated"].DateTimeValue;
            }
            catch (Exception ex)
            {
                _logger.LogDebug($"Unable to read DateCreated for {modelName}, falling back to ReleaseDate: {ex.Message}");
            }

            // The int.Parse calls throw on a non-numeric value, so unlike the date read, a bad
            // count ends the method with an exception.
            return new RetainedAppInfo
            {
                CreationDate = ResolveRetentionDate(dateCreated, app.ReleaseDate),
                ModelId = wqlApp["ModelID"].IntegerValue,
                ModelName = modelName,
                PackageID = appContent.PackageId,
                Path = appContent.PackageDirectory.FullName,
                NumberOfDependentTaskSequences = int.Parse(wqlApp.PropertyList["NumberOfDependentTS"]),
                NumberOfDeployments = int.Parse(wqlApp.PropertyList["NumberOfDeployments"]),
                SupersedenceIndex = appContent.SupersedenceIndex
            };
        }
        internal static DateTime ResolveRetentionDate(DateTime dateCreated, string releaseDate)
        {
            // Prefer the object's creation timestamp; fall back to the catalog release date when the
            // timestamp is unavailable.
            if (dateCreated > DateTime.MinValue)
                return dateCreated;

            // A result equal to DateTime.MinValue is treated as an unparsable release date.
            var catalogDate = Helpers.DateTimeHelper.ParseReleaseDate(releaseDate, null);
            if (catalogDate == DateTime.MinValue)
                throw new FormatException($"Neither DateCreated nor ReleaseDate ('{releaseDate}') is usable for the application.");

            return catalogDate;
        }
        /// <summary>
        /// Resolve fills AppContents first; only superseded entries with a package ID are
        /// processed, and each matching application gets its software version appended to the
        /// title.
        /// </summary>
        public void PutbackVersionNumber(ConfigMgrProductContentResolver contentResolver)
        {
            contentResolver.Resolve();
            foreach (var packageFile in contentResolver.AppContents
                .Where(app => app.Superseded && !string.IsNullOrEmpty(app.PackageId)))
            {
                // The try wraps one package: a failure is logged and the loop moves on to the next
                // package, but the remaining applications of the failed package are skipped.
                try
                {
                    // Put back the software version number.
                    // GetLatestContentForApplication can also return multiple apps because there can be multiple deployment types and multiple ConfigMgr apps
                    var apps = GetLatestContentForApplications(packageFile.PackageDirectory.FullName);
                    _logger.LogDebug(string.Format("Found a superseded application: {0}", packageFile.PackageDirectory));
                    // Set before the applications are loaded by model name, as in the other
                    // editing methods.
                    Microsoft.ConfigurationManagement.ApplicationManagement.NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);
                    foreach (var smsApp in apps)
                    {
                        var appMan = GetApplicationFromModelName(smsApp.SecurityKey);
                        var app = (Microsoft.ConfigurationManagement.ApplicationManagement.Application)appMan.InnerAppManObject;

                        //Skip if the version is already present
                        if (app.Title.Contains(app.SoftwareVersion))
                        {
                            _logger.LogDebug($"No need to append the software version to {app.Title}");
                            continue;
                        }

                        _logger.LogInformation($"Appending software version {app.SoftwareVersion} to {app.Title}");

                        // Example: Title "Tool" with SoftwareVersion "2.1" becomes "Tool [v2.1]".
                        // On a later run the title already contains "2.1" and is skipped, which
                        // keeps the suffix from being appended twice; a title such as "Tool 2.1"
                        // is also left as it is.
                        var newTitle = app.Title + " [v" + app.SoftwareVersion + "]";
                        app.Title = newTitle;
                        // The changed object is assigned back to the wrapper before the save.
                        appMan.InnerAppManObject = (Microsoft.ConfigurationManagement.ApplicationManagement.NamedObject)app;
                        appMan.PutWithRetry();
                        _logger.LogDebug("New application name: " + newTitle);
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogException("while putting back the software version into the App name", ex);
                }
            }
        }

        /// <summary>
        /// Gets the logon requirements based on the PowerShell script's logon requirement
        /// </summary>
        public bool? GetLogonRequirement(Enums.LogonRequirement logonRequirement)
        {
            // Starting at null means any value the switch does not match also returns null, the
            // same as LoggedOnOrOff.
            bool? requiresUserLogon = null;

            switch (logonRequirement)
            {
                // LoggedOnOrOff gives null, OnlyLoggedOn gives true, NoUserLoggedOn gives false.
                case Enums.LogonRequirement.LoggedOnOrOff:
                    requiresUserLogon = null;
                    break;
                case Enums.LogonRequirement.OnlyLoggedOn:
                    requiresUserLogon = true;
                    break;
                case Enums.LogonRequirement.NoUserLoggedOn:
                    requiresUserLogon = false;
                    break;
            }

            return requiresUserLogon;
        }
        /// <summary>
        /// Adds each '|'-separated executable to the installer's list of processes to close before
        /// install; it does nothing but log a warning when the site or console is below the version
        /// that supports install behavior.
        /// </summary>
        private void FillProcessList(string processList, ScriptInstaller installer)
        {
            if (!supportsInstallBehavior)
            {
                _logger.LogWarning($"ConfigMgr installation behavior will not process. The feature requires at least a site version of {_min_site_version_for_install_behavior} and an installed console version of {_min_console_version_for_install_behavior}");
                return;
            }

            try
            {
                // The inner try lets one bad entry be logged and skipped while the rest are still
                // added; the outer try covers the split itself.
                foreach (var s in SplitStringByChar(processList, '|'))
                {
                    try
                    {
                        _logger.LogDebug("Adding an executable file to close before installation: " + s);
                        // Example: "setup.exe" gives DisplayName "setup" and Name "setup.exe".
                        // Replace is case-sensitive and removes every occurrence, so "SETUP.EXE"
                        // keeps its extension in the display name.
                        var name = new Microsoft.ConfigurationManagement.ApplicationManagement.ProcessDisplayName()
                        {
                            DisplayName = s.Replace(".exe", string.Empty),
                            Language = "En"
                        };
                        var info = new Microsoft.ConfigurationManagement.ApplicationManagement.ProcessInformation()
                        {
                            Name = s
                        };
                        info.DisplayInfo.Add(name);
                        installer.InstallProcessDetection.ProcessList.Add(info);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogException("while adding an executable file to close.", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while adding an executable file to close.", ex);
            }
        }

        /// <summary>
        /// Builds the Software Center display data from smsApp; a custom localized name replaces
        /// the catalog title, and optional fields that fail to parse are left unset.
        /// </summary>
        private AppDisplayInfo GetDisplayInfo(SmsApplication smsApp)
        {
            //This is the localized title that is shown in Software Center
            var displayInfo = new AppDisplayInfo();
            var version = smsApp.Version;
            // The release date shown is today's local date in the current culture's short format,
            // not a catalog date.
            var releaseDate = DateTime.Now.ToShortDateString();
            displayInfo.Description = smsApp.Description;
            //by default, use the catalog title
            //if the user enters a custom name, use this instead
            displayInfo.Title = !string.IsNullOrEmpty(smsApp.CustomLocalizedName) ? smsApp.CustomLocalizedName : RemoveVersionFromTitle(smsApp.Title, smsApp.Version);
            displayInfo.ReleaseDate = releaseDate;
            displayInfo.Version = version;
            displayInfo.Publisher = smsApp.Manufacturer;

            if (!string.IsNullOrEmpty(smsApp.PrivacyUrl))
            {
                try
                {
                    // The Uri constructor throws on a relative or malformed string, and the catch
                    // then leaves PrivacyUrl unset.
                    displayInfo.PrivacyUrl = new Uri(smsApp.PrivacyUrl);
                }
                catch
                {
                    //Do Nothing, Privacy url will just not be used
                }
            }

            if (!string.IsNullOrEmpty(smsApp.Keywords))
            {
                try
                {
                    // Empty entries are dropped, e.g. "a||b|" gives the tags "a" and "b".
                    var keyword = smsApp.Keywords.Split(new char[] { '|' }, StringSplitOptions.RemoveEmptyEntries);

                    foreach (var itm in keyword)
                    {
                        displayInfo.Tags.Add(itm);
                    }

                }
                catch
                {
                    //Do Nothing, tags will just not be used
                }
            }

            if (!string.IsNullOrEmpty(smsApp.Documentation))
            {
                try
                {
                    displayInfo.InfoUrl = new Uri(smsApp.Documentation);
                }
                catch
                {
                    //Do Nothing, info url will just not be used
                }
            }

            if (smsApp.Icon != null)
            {
                displayInfo.Icon = (Microsoft.ConfigurationManagement.ApplicationManagement.Icon)(System.Drawing.Image)smsApp.Icon;
            }

            if (smsApp.UserCategories != null && smsApp.UserCategories.Count > 0)
            {
                // Only a non-empty category list is assigned; null or empty leaves the default of
                // AppDisplayInfo.
                displayInfo.UserCategories = smsApp.UserCategories;
            }

            displayInfo.Language = smsApp.Language;

            return displayInfo;
        }
        /// <summary>
        /// Copies the existing icon into the new display info only when the new info exists, has no
        /// icon of its own and an existing icon is given; returns true only when it copied.
        /// </summary>
        internal static bool PreserveExistingIcon(AppDisplayInfo newDisplayInfo, Microsoft.ConfigurationManagement.ApplicationManagement.Icon existingIcon)
        {
            if (newDisplayInfo == null || newDisplayInfo.Icon != null || existingIcon == null)
            {
                return false;
            }

            newDisplayInfo.Icon = existingIcon;
            return true;
        }
        /// <summary>
        /// Chains two lookups: package ID to application model name, then that model name to a
        /// deployment type model name.
        /// </summary>
        public string GetAppDeploymentTypeID(AppSettings packageFile)
        {
            var appModelName = GetApplicationModelNameFromPackageId(packageFile.PackageID);
            return GetAppDeploymentTypeModelNameFromAppModelName(appModelName);
        }
        public string GetAppDeploymentTypeModelNameFromAppModelName(string appModelName)
        {
            // Null and empty both throw ArgumentNullException, outside the try, so this reaches
            // the caller.
            if (string.IsNullOrEmpty(appModelName))
            {
                throw new ArgumentNullException(nameof(appModelName));
            }

            try
            {
                _logger.LogDebug("Searching for application deployment types from app model name: " + appModelName);
                // Backslashes are doubled before quotes are escaped so that the backslashes added
                // for quotes are not doubled again; for example Tool's\App becomes Tool\'s\\App
                // inside the WQL string.
                var escapedAppModelName = appModelName.Replace("\\", "\\\\").Replace("'", "\\'");
                var querySmsApplication = "SELECT ModelName FROM SMS_DeploymentType WHERE AppModelName='" + escapedAppModelName + "' AND IsExpired = 'False' AND IsLatest = 'True'";
                var wqlResults = ExecuteQuery(querySmsApplication);
                // Returns the model name from the first row only; with no matching row, or after a
                // logged failure, string.Empty is returned.
                foreach (WqlResultObject application in wqlResults)
                {
                    var modelName = application["ModelName"].StringValue;
                    _logger.LogDebug("Model name is " + modelName);
                    return modelName;
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while retrieving ConfigMgr Application deployment type [AppModelName: " + appModelName + "]", ex);
            }

            return string.Empty;
        }
        #endregion
    }
}
