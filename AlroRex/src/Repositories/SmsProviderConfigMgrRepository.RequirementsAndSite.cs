/*
 * Edits the return codes and requirement rules of applications held by a Configuration Manager
 * site, and reads site identity and WSUS component settings through WQL queries and provider
 * calls. UpdateReturnCodes compares the wanted codes with the first deployment type's exit codes,
 * using ReturnCodesChanged and ResolveExitCodeClass, and writes the application back only when
 * they differ. AddOsRequirements and CopyNonOsRequirements build a new deployment type's
 * requirements: OS rules come from supported-platform queries filtered by architecture prefix, and
 * the older deployment type's non-OS rules are carried over. The remaining methods read site
 * fields and query single component instances, and most of them log failures and return a default
 * rather than throw.
 */
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.DesiredConfigurationManagement;
using Microsoft.ConfigurationManagement.DesiredConfigurationManagement.ExpressionOperators;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Expressions;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules;
using AlroRex.ConfigMgr;
using AlroRex.Repositories.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ConfigMgr;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace AlroRex.Repositories
{
    public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository
    {
        /// <summary>
        /// Replaces the exit code list of the application's first deployment type with the given
        /// entries, mapping each entry's type to an exit code class. The installer must be a
        /// ScriptInstaller or the cast throws, and each entry must have a Code value, because
        /// reading Code.Value on an empty nullable throws.
        /// </summary>
        public void UpdateReturnCodes(string packageId, List<ReturnCodeEntry> returnCodes)
        {
            AppManWrapper appManWrapper = GetApplicationFromPackageId(packageId);
            Application app = (Application)appManWrapper.InnerAppManObject;
            ScriptInstaller deploymentInstaller = (ScriptInstaller)app.DeploymentTypes.First().Installer;
            var currentExitCodes = deploymentInstaller.ExitCodes;

            // Skipping the save when nothing differs avoids a write to the provider on every call.
            if (ReturnCodesChanged(returnCodes, currentExitCodes))
            {
                _logger.LogInformation("Updating return codes…");
                foreach (var returnCode in returnCodes)
                {
                    _logger.LogInformation($"Setting return code: {returnCode.Code.Value} - Type: {returnCode.Type.GetDescription()}");
                }

                // The whole list is replaced, not merged, so codes already on the installer that
                // are not in returnCodes are dropped.
                deploymentInstaller.ExitCodes = returnCodes.ConvertAll(rc => new ExitCode()
                {
                    Code = rc.Code.Value,
                    Class = ResolveExitCodeClass(rc.Type),
                    Description = $"{(rc.IsCustomerDefined ? "Customer" : "RallaTix")} defined"
                }).ToArray<ExitCode>();

                // The edited Application is assigned back to the wrapper before PutWithRetry,
                // which is the call that saves the change.
                appManWrapper.InnerAppManObject = app;
                appManWrapper.PutWithRetry();

                _logger.LogInformation("Return codes updated");
            }
        }

        /// <summary>
        /// Returns at most one fixed exit code, chosen by case-insensitive prefix matches on both
        /// manufacturer and title, and the first matching branch wins. Any exception, such as a
        /// null manufacturer or title, is swallowed, so the result is then an empty list.
        /// </summary>
        private List<ExitCode> GetVelverenDefinedExitCodes(SmsApplication smsApp)
        {
            var exitCodes = new List<ExitCode>();

            var mfr = smsApp.Manufacturer;
            var appTitle = smsApp.Title;

            try
            {
                // Adobe Digital Editions
                if (mfr.ToLower().StartsWith("adobe systems") && appTitle.ToLower().StartsWith("adobe digital editions"))
                {
                    exitCodes.Add(new ExitCode()
                    {
                        Class = ExitCodeClass.SoftReboot,
                        Code = 1223,
                        Description = $"VELVEREN Defined"
                    });
                }

                // Evernote
                else if (mfr.ToLower().StartsWith("evernote") && appTitle.ToLower().StartsWith("evernote"))
                {
                    exitCodes.Add(new ExitCode()
                    {
                        Class = ExitCodeClass.SoftReboot,
                        Code = -1073741819,
                        Description = $"VELVEREN Defined"
                    });
                }
            }
            catch { }

            return exitCodes;
        }

        /// <summary>
        /// Builds exit codes from the application's own return codes and returns an empty list when
        /// ReturnCodes is null or empty.
        /// </summary>
        private List<ExitCode> GetCustomerDefinedExitCodes(SmsApplication smsApp)
        {
            var exitCodes = new List<ExitCode>();

            // Get global custom return codes
            if (smsApp.ReturnCodes != null && smsApp.ReturnCodes.Any())
            {
                foreach (var customerReturnCode in smsApp.ReturnCodes)
                {
                    // Only the first entry for a given code is kept. For example, entries 3010
                    // SoftReboot and 3010 Failed give a single 3010 SoftReboot exit code.
                    if (!exitCodes.Any(ec => ec.Code == customerReturnCode.Code))
                    {
                        exitCodes.Add(new ExitCode()
                        {
                            Class = ResolveExitCodeClass(customerReturnCode.Type),
                            Code = customerReturnCode.Code.Value,
                            Description = $"{(customerReturnCode.IsCustomerDefined ? "Customer" : "RallaTix")} defined"
                        });
                    }
                }
            }

            return exitCodes;
        }

        /// <summary>
        /// Maps the return code type to an exit code class. Retry becomes FastRetry, and Success,
        /// along with any value not listed, falls back to Success.
        /// </summary>
        private ExitCodeClass ResolveExitCodeClass(ReturnCodeType returnCodyType)
        {
            switch (returnCodyType)
            {
                case ReturnCodeType.Failed:
                    return ExitCodeClass.Failure;
                case ReturnCodeType.SoftReboot:
                    return ExitCodeClass.SoftReboot;
                case ReturnCodeType.HardReboot:
                    return ExitCodeClass.HardReboot;
                case ReturnCodeType.Retry:
                    return ExitCodeClass.FastRetry;
                case ReturnCodeType.Success:
                default:
                    return ExitCodeClass.Success;
            }
        }

        /// <summary>
        /// Reports a change when the counts differ, or when some wanted entry has no exit code with
        /// the same code and resolved class. Order and descriptions are ignored. For example,
        /// wanted {0 Success, 3010 SoftReboot} against current {3010 Success, 0 Success} has equal
        /// counts, but 3010 SoftReboot has no match, so the result is true.
        /// </summary>
        private bool ReturnCodesChanged(IList<ReturnCodeEntry> returnCodes, IList<ExitCode> exitCodes)
        {
            var changed = false;

            // Changed Count
            if (returnCodes.Count != exitCodes.Count)
            {
                changed = true;
            }
            else
            {
                foreach (var returnCode in returnCodes)
                {
                    // SingleOrDefault throws if more than one current exit code matches the same
                    // code and class.
                    var match = exitCodes.SingleOrDefault(rc => rc.Code == returnCode.Code.Value && rc.Class == ResolveExitCodeClass(returnCode.Type));

                    // Return code missing
                    if (match == null)
                    {
                        changed = true;
                        break;
                    }
                }
            }

            return changed;
        }

        /// <summary>
        /// Adds the old deployment type's requirements whose expression is not exactly an
        /// OperatingSystemExpression to the new one, which leaves OS rules to be built separately.
        /// Any exception is logged and swallowed, so requirements added before the failure remain.
        /// </summary>
        private void CopyNonOsRequirements(DeploymentType oldDeploymentType, DeploymentType newDeploymentType, bool clearExisting = false)
        {
            try
            {
                // With clearExisting set, every existing requirement on the new type, OS rules
                // included, is removed before copying.
                if (clearExisting)
                {
                    newDeploymentType.Requirements.Clear();
                }

                // Copy existing requirements
                int requirementsCarriedOver = 0;
                foreach (var existingRequirement in oldDeploymentType.Requirements)
                {
                    // The exact type comparison means a subclass of OperatingSystemExpression
                    // would still be copied. The Contains check stops a requirement already
                    // present from being added twice.
                    if (existingRequirement.Expression.GetType() != typeof(OperatingSystemExpression) && !newDeploymentType.Requirements.Contains(existingRequirement))
                    {
                        _logger.LogDebug("Identified requirement to copy: " + existingRequirement.Annotation.DisplayName.Text);

                        newDeploymentType.Requirements.Add(existingRequirement);
                        requirementsCarriedOver++;
                    }
                }

                if (requirementsCarriedOver > 0)
                {
                    // Builds the correct singular or plural wording, for example "1 requirement
                    // has been" and "3 requirements have been".
                    _logger.LogDebug($"{requirementsCarriedOver} requirement{(requirementsCarriedOver > 1 ? "s have" : " has")} been carried from the previous deployment type.");
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while preserving the requirements from the previous deployment type", ex);
            }
        }

        /// <summary>
        /// Adds one OneOf OS rule covering every supported platform of each architecture the
        /// application targets, and then a separate NoneOf rule when Windows 10 exclusion is
        /// required. Query failures from GetWindowsSupportedPlatforms are not caught here and reach
        /// the caller.
        /// </summary>
        private void AddOsRequirements(SmsApplication smsApp, DeploymentType newDeploymentType)
        {
            var x64 = smsApp.ApplicableArchitectures.SupportsX64;
            var x86 = smsApp.ApplicableArchitectures.SupportsX86;
            var arm64 = smsApp.ApplicableArchitectures.SupportsARM64;
            // When set, Windows 10 and later platforms are left out of the OneOf lists below, and
            // the exclusion rule is appended at the end.
            var win10Exclusion = smsApp.RequireWindows10Exclusion();

            // OS requirements
            OSRequirement osRequirement = smsApp.ApplicableArchitectures.OSRequirement;
            // Collects the platform unique IDs from every selected architecture into one
            // expression list, so a single rule covers them all.
            var osExpressions = new CustomCollection<RuleExpression>();
            if (x64)
            {
                foreach (OSDetails os in GetWindowsSupportedPlatforms("x64", osRequirement, win10Exclusion))
                {
                    // The query already filters by platform, and this prefix check keeps only the
                    // IDs whose form matches the architecture.
                    if (GetPlatformFromArchitecture(os.UniqueID, ApplicationRequirementArchitecture.x64))
                    {
                        osExpressions.Add(new RuleExpression(os.UniqueID, Array.Empty<string>()));
                    }
                }
            }

            if (x86)
            {
                foreach (OSDetails os in GetWindowsSupportedPlatforms("I386", osRequirement, win10Exclusion))
                {
                    if (GetPlatformFromArchitecture(os.UniqueID, ApplicationRequirementArchitecture.x86))
                    {
                        osExpressions.Add(new RuleExpression(os.UniqueID, Array.Empty<string>()));
                    }
                }
            }

            if (arm64)
            {
                // osRequirement is not applied to ARM64; passing Workstations means server
                // platforms are always excluded for this architecture.
                foreach (OSDetails os in GetWindowsSupportedPlatforms("ARM64", OSRequirement.Workstations, win10Exclusion))
                {
                    if (GetPlatformFromArchitecture(os.UniqueID, ApplicationRequirementArchitecture.ARM64))
                    {
                        osExpressions.Add(new RuleExpression(os.UniqueID, Array.Empty<string>()));
                    }
                }
            }

            // Adds OS requirements if targeting at least one architecture
            if (osExpressions.Count > 0)
            {
                List<string> archList = new List<string>();
                if (x64)
                {
                    archList.Add("All x64");
                }
                if (x86)
                {
                    archList.Add("All x86");
                }
                if (arm64)
                {
                    archList.Add("All ARM64");
                }
                string arch = string.Join(", ", archList);
                // The enum name is appended after the architectures only when it is not None.
                string osReqString = osRequirement != OSRequirement.None ? $" {osRequirement}" : "";
                // Example: x64 and x86 with Servers give "Operating System One of {All x64, All
                // x86 Servers}"; with None the suffix is omitted.
                string annotationString = $"Operating System One of {{{arch}{osReqString}}}";
                OperatingSystemExpression osExpression = new OperatingSystemExpression(ExpressionOperator.OneOf, osExpressions);
                // Each rule gets a fresh GUID-based name, so repeated calls add distinct rules
                // rather than replacing earlier ones.
                Rule opSysRequirement = new Rule(string.Format("Rule_{0:D}", Guid.NewGuid()), NoncomplianceSeverity.None, new Annotation(annotationString, (string)null, (string)null, (string)null), (ExpressionBase)osExpression);
                newDeploymentType.Requirements.Add(opSysRequirement);
            }

            if (win10Exclusion)
            {
                newDeploymentType.Requirements.Add(GetWindows10ExclusionRule());
            }
        }

        /// <summary>
        /// Tests the platform ID's prefix, ignoring case, for the given architecture. x64 also
        /// accepts the multisession enterprise IDs, and any other architecture returns false.
        /// </summary>
        private bool GetPlatformFromArchitecture(string id, ApplicationRequirementArchitecture architecture)
        {
            switch (architecture)
            {
                case ApplicationRequirementArchitecture.x64:
                    return id.StartsWith("windows/all_x64", StringComparison.OrdinalIgnoreCase) || id.StartsWith("windows/all_multisession_enterprise_windows_10_higher", StringComparison.OrdinalIgnoreCase) || id.StartsWith("windows/all_multisession_enterprise_windows_11_higher", StringComparison.OrdinalIgnoreCase);
                case ApplicationRequirementArchitecture.x86:
                    return id.StartsWith("windows/all_x86", StringComparison.OrdinalIgnoreCase);
                case ApplicationRequirementArchitecture.ARM64:
                    return id.StartsWith("windows/all_arm64", StringComparison.OrdinalIgnoreCase);
                default:
                    return false;
            }
        }

        /// <summary>
        /// Queries supported NT platforms for one architecture, applies the server filter from
        /// osRequirement, and optionally drops Windows 10 and later entries. Per-row failures are
        /// swallowed, while a query failure is logged and rethrown.
        /// </summary>
        public List<OSDetails> GetWindowsSupportedPlatforms(string architecture, OSRequirement osRequirement, bool excludeWindows10)
        {
            var supportedOS = new List<OSDetails>();

            try
            {
                // Backslashes are doubled before single quotes are escaped, so the backslashes
                // added for the quotes are not doubled again. A null or blank architecture adds no
                // platform filter.
                string platform = !string.IsNullOrWhiteSpace(architecture) ? $" AND OSPlatform='{architecture.Replace("\\", "\\\\").Replace("'", "\\'")}'" : "";
                // Servers keeps only display texts containing Server, None adds no filter, and
                // Workstations excludes server platforms.
                string serverExclusion = osRequirement switch
                {
                    OSRequirement.Servers => " AND DisplayText LIKE '%Server%'",
                    OSRequirement.None => "",
                    _ => " AND DisplayText NOT LIKE '%Server%'"
                };

                // The server filter is applied in WQL through DisplayText, although DisplayText is
                // not one of the selected columns.
                string query = $"SELECT OSMaxVersion, OSMinVersion, OSName, OSPlatform, CI_UniqueID FROM SMS_SupportedPlatforms WHERE (OSName='Win NT'{platform}{serverExclusion} AND IsSupported='True')";
                WqlQueryResultsObject results = ExecuteQuery(query);
                foreach (WqlResultObject result in results)
                {
                    try
                    {
                        // Rows without a unique ID are skipped with a warning; a failure while
                        // reading a row drops only that row, while a failure of the query itself
                        // is logged and thrown.
                        string ciUniqueId = result["CI_UniqueID"]?.StringValue;
                        if (string.IsNullOrEmpty(ciUniqueId))
                        {
                            _logger.LogWarning($"Found a supported platform with an empty unique ID, skipping this entry. MinVersion: {result["OSMinVersion"].StringValue} MaxVersion: {result["OSMaxVersion"].StringValue}");
                            continue;
                        }

                        var supported = new OSDetails
                        {
                            MaxVersion = result["OSMaxVersion"].StringValue,
                            MinVersion = result["OSMinVersion"].StringValue,
                            Name = result["OSName"].StringValue,
                            Platform = result["OSPlatform"].StringValue,
                            UniqueID = result["CI_UniqueID"].StringValue
                        };

                        // When excludeWindows10 is false, every row with a unique ID is kept. When
                        // it is true, only rows that are not Windows 10 or higher are kept.
                        if (!excludeWindows10 || !supported.IsWindows10OrHigher())
                        {
                            supportedOS.Add(supported);
                        }
                    }
                    catch { }
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting Windows supported platforms", ex);
                throw;
            }

            return supportedOS;
        }

        /// <summary>
        /// Builds a NoneOf rule over the unique IDs of every Windows 10 and later platform. If the
        /// query returns none, the rule is built over an empty expression list.
        /// </summary>
        private Rule GetWindows10ExclusionRule()
        {
            var exclude10Expressions = new CustomCollection<RuleExpression>();
            foreach (OSDetails os in GetWindows10Platforms())
            {
                exclude10Expressions.Add(new RuleExpression(os.UniqueID, Array.Empty<string>()));
            }

            OperatingSystemExpression exclude10Expression = new OperatingSystemExpression(ExpressionOperator.NoneOf, exclude10Expressions);
            Rule exclude10Requirement = new Rule(
                "Rule_" + Guid.NewGuid().ToString("D"),
                NoncomplianceSeverity.None,
                new Annotation("Operating System None of {Windows 10}", (string)null, (string)null, (string)null),
                (ExpressionBase)exclude10Expression
                );

            return exclude10Requirement;
        }

        /// <summary>
        /// Unlike GetWindowsSupportedPlatforms, this query has no architecture or server filter, so
        /// the list spans all architectures; a row that fails is dropped and a failed query throws.
        /// </summary>
        public List<OSDetails> GetWindows10Platforms()
        {
            var supportedOS = new List<OSDetails>();

            try
            {
                string query = $"SELECT OSMaxVersion, OSMinVersion, OSName, OSPlatform, CI_UniqueID FROM SMS_SupportedPlatforms WHERE (OSName='Win NT' AND IsSupported='True')";
                WqlQueryResultsObject results = ExecuteQuery(query);
                foreach (WqlResultObject result in results)
                {
                    try
                    {
                        var supported = new OSDetails
                        {
                            MaxVersion = result["OSMaxVersion"].StringValue,
                            MinVersion = result["OSMinVersion"].StringValue,
                            Name = result["OSName"].StringValue,
                            Platform = result["OSPlatform"].StringValue,
                            UniqueID = result["CI_UniqueID"].StringValue
                        };

                        // Only Windows 10 or later rows are kept. Rows that throw while being
                        // read, for example because a column is missing, are dropped by the empty
                        // catch below.
                        if (supported.IsWindows10OrHigher())
                        {
                            supportedOS.Add(supported);
                        }
                    }
                    catch { }
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting Windows supported platforms", ex);
                throw;
            }

            return supportedOS;
        }

        /// <summary>
        /// Returns a new object built from the site's stored console version, site code and site
        /// version, without querying the site.
        /// </summary>
        public ConfigMgrSite GetConfigMgrSiteInfo()
        {
            return new ConfigMgrSite()
            {
                ConsoleVersion = consoleVersion,
                SiteCode = siteCode,
                SiteVersion = siteVersion
            };
        }

        /// <summary>
        /// Calls GetSiteId on SMS_Identification and turns the returned GUID into a scope ID. Any
        /// failure, such as a null or empty result, an unparsable ID or an exception, is logged and
        /// yields an empty string, so callers must check for empty.
        /// </summary>
        public string GetSiteScopeId()
        {
            _logger.LogInformation("Getting ConfigMgr scope id");
            WqlArrayItems result = this.ExecuteMethod("SMS_Identification", "GetSiteId", null);
            if (result != null && result.Count > 0)
            {
                try
                {
                    var siteId = result.PropertyList["SiteID"];
                    if (!Guid.TryParse(siteId, out var parsed))
                    {
                        _logger.LogError($"SiteId is not valid: {siteId}");
                        return string.Empty;
                    }
                    // Guid.ToString() gives the hyphenated D form in lower case, which is then
                    // upper-cased. For example, 0a1b…-… becomes ScopeID_0A1B…-….
                    var scopeId = "ScopeID_" + parsed.ToString().ToUpperInvariant();
                    _logger.LogInformation($"ScopeId found: {scopeId}");
                    return scopeId;
                }
                catch (Exception ex)
                {
                    _logger.LogException("while trying to get ScopeId", ex);
                    return string.Empty;
                }
            }

            _logger.LogError("Unable to retrieve ScopeId");
            return string.Empty;
        }

        public string GetConfigMgrSupportId()
        {
            // Reads the SupportID entry from the connection's named values and returns it as a
            // string.
            return _connectionManager.NamedValueDictionary["SupportID"].ToString();
        }

        /// <summary>
        /// Returns true when at least one SMS_Site instance can be read. Any exception is logged
        /// and returns false instead of propagating.
        /// </summary>
        private bool CanGetSite()
        {
            try
            {
                return _connectionManager.GetClassObject("SMS_Site").Count > 0;
            }
            catch (Exception ex)
            {
                _logger.LogException("while checking if we can get an instance of SMS_Site", ex);
                return false;
            }
        }

        /// <summary>
        /// Reads the EnableThirdPartyUpdates value of the WSUS sync manager component as an
        /// integer, defaulting to 0.
        /// </summary>
        public int GetSupCertManagementValue()
        {
            var result = 0;

            try
            {
                var wsusSyncManager = GetFilteredInstances("SMS_SCI_Component ", "FileType=2 AND ComponentName='SMS_WSUS_SYNC_MANAGER' AND ItemType='Component'", "*");
                foreach (WqlResultObject instance in wsusSyncManager)
                {
                    // Each instance overwrites result, so the last one wins. A failed parse also
                    // sets result to 0, because TryParse assigns its out value either way.
                    int.TryParse(GetEmbeddedPropertyValue(instance, "EnableThirdPartyUpdates", "Value"), out result);
                }

                return result;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting SUP certificate management value in ConfigMgr", ex);
                return result;
            }
        }

        /// <summary>
        /// Reads three cleanup-related values of the WSUS configuration manager component as raw
        /// strings.
        /// </summary>
        public CmWsusConfigurationManagerConfig GetWsusConfigurationManagerConfig()
        {
            CmWsusConfigurationManagerConfig result = new CmWsusConfigurationManagerConfig();
            try
            {
                var wsusConfigurationServices = GetFilteredInstances("SMS_SCI_Component", "FileType=2 AND ComponentName='SMS_WSUS_CONFIGURATION_MANAGER' AND ItemType='Component'", "*");
                // If several instances match, the last one's values win. If none match, the fields
                // keep their defaults, and an exception partway through returns the partly filled
                // object.
                foreach (WqlResultObject user in wsusConfigurationServices)
                {
                    result.CallWsusCleanup = GetEmbeddedPropertyValue(user, "Call WSUS Cleanup", "Value");
                    result.CallWsusIndexing = GetEmbeddedPropertyValue(user, "Call WSUS Indexing", "Value");
                    result.CallWsusDeleteObsoleteUpdates = GetEmbeddedPropertyValue(user, "Call WSUS Delete Obselete Updates", "Value");
                }
                return result;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting SMS_WSUS_CONFIGURATION_MANAGER properties in ConfigMgr", ex);
                return result;
            }
        }

        /// <summary>
        /// Reads the WSUS sync manager component's settings as raw strings. When there are several
        /// instances the last one wins, and on an exception the partly filled object is returned
        /// after logging.
        /// </summary>
        public CmWsusSyncManagerConfig GetWsusSyncManagerConfig()
        {
            CmWsusSyncManagerConfig result = new CmWsusSyncManagerConfig();
            try
            {
                var wsusSyncManager = GetFilteredInstances("SMS_SCI_Component", "FileType=2 AND ComponentName='SMS_WSUS_SYNC_MANAGER' AND ItemType='Component'", "*");
                foreach (WqlResultObject user in wsusSyncManager)
                {
                    result.SyncSchedule = GetEmbeddedPropertyValue(user, "Sync Schedule", "Value");
                    result.SyncRetryInterval = GetEmbeddedPropertyValue(user, "Sync Retry Interval", "Value");
                    result.SyncRetryCount = GetEmbeddedPropertyValue(user, "Sync Retry Count", "Value");
                    result.UpdatesCleanupAge = GetEmbeddedPropertyValue(user, "Updates Cleanup Age", "Value");
                    result.ContentCleanupAgeDays = GetEmbeddedPropertyValue(user, "Content Cleanup Age (days)", "Value");
                    result.FullSyncIntervalDays = GetEmbeddedPropertyValue(user, "Full Sync Interval (days)", "Value");
                    result.SyncNow = GetEmbeddedPropertyValue(user, "Sync Now", "Value");
                    result.MaxInstallTimeUpdate = GetEmbeddedPropertyValue(user, "MaxInstallTime-Update", "Value");
                    result.MaxInstallTimeServicePack = GetEmbeddedPropertyValue(user, "MaxInstallTime-ServicePack", "Value");
                    result.MaxInstallTimeWindows = GetEmbeddedPropertyValue(user, "MaxInstallTime-Windows", "Value");
                    result.SyncExpressFiles = GetEmbeddedPropertyValue(user, "Sync ExpressFiles", "Value");
                    result.EnableThirdPartyUpdates = GetEmbeddedPropertyValue(user, "EnableThirdPartyUpdates", "Value");
                }
                return result;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting SMS_WSUS_SYNC_MANAGER properties in ConfigMgr", ex);
                return result;
            }
        }

        /// <summary>
        /// Runs GetConsoleFolderId synchronously on the caller's thread and wraps its result in an
        /// already-completed task.
        /// </summary>
        public Task<int> CreateNewFolder(string folderPath)
        {
            return Task.FromResult(GetConsoleFolderId(folderPath));
        }
    }
}
