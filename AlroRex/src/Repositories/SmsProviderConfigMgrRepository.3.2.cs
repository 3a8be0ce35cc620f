/*
 * Builds ConfigMgr deployment-type settings and reads site and WSUS component data through WQL
 * queries and the connection manager. Exit codes come from two sources: fixed vendor entries and
 * the application's own return codes, mapped by ResolveExitCodeClass. ReturnCodesChanged compares
 * the application's return codes with an existing exit-code list using that same mapping.
 * AddOsRequirements queries supported platforms per architecture through
 * GetWindowsSupportedPlatforms and keeps IDs that pass GetPlatformFromArchitecture. It joins them
 * into one "One of" rule and can add a "None of" rule built from GetWindows10Platforms. Console
 * folders are read as flat rows and handed to BuildConsoleFolderTree.
 */
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.DesiredConfigurationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Expressions;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Repositories.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ConfigMgr;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace AlroRex.Repositories
{
    public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository
    {
        /// <summary>
        /// Returns extra exit codes for two vendor/title pairs, matched by case-insensitive
        /// prefixes of Manufacturer and Title. Any other application gets an empty list. Only the
        /// first matching branch adds an entry, so the list holds at most one code.
        /// </summary>
        private List<ExitCode> GetVelverenDefinedExitCodes(SmsApplication smsApp)
        {
            List<ExitCode> exitCodeToReturn = new List<ExitCode>();

            string manufacturer = smsApp.Manufacturer;
            string title = smsApp.Title;

            // An exception while lowering or testing the strings (for example a null Manufacturer)
            // is swallowed. The list is returned as built so far, which is empty because the Add
            // is the last step of each branch.
            try
            {
                if (manufacturer.ToLower().StartsWith("adobe systems") && title.ToLower().StartsWith("adobe digital editions"))
                {
                    exitCodeToReturn.Add(new ExitCode
                    {
                        Class = ExitCodeClass.SoftReboot,
                        Code = 1223,
                        Description = "VELVEREN Defined"
                    });
                }
                else if (manufacturer.ToLower().StartsWith("evernote") && title.ToLower().StartsWith("evernote"))
                {
                    exitCodeToReturn.Add(new ExitCode
                    {
                        Class = ExitCodeClass.SoftReboot,
                        Code = -1073741819,
                        Description = "VELVEREN Defined"
                    });
                }
            }
            catch
            {

            }

            return exitCodeToReturn;
        }
        /// <summary>
        /// Converts the application's return codes into ExitCode entries, mapping each type through
        /// ResolveExitCodeClass. The description reads "Customer defined" or "RallaTix defined"
        /// depending on IsCustomerDefined. A null or empty ReturnCodes collection yields an empty
        /// list.
        /// </summary>
        private List<ExitCode> GetCustomerDefinedExitCodes(SmsApplication smsApp)
        {
            List<ExitCode> exitCodeToReturn = new List<ExitCode>();

            if (smsApp.ReturnCodes != null && smsApp.ReturnCodes.Any())
            {
                foreach (var customerReturnCode in smsApp.ReturnCodes)
                {
                    // Codes are deduplicated by numeric value. When two return codes share a code,
                    // the first one in ReturnCodes decides the class and description, and later
                    // ones are dropped.
                    if (!exitCodeToReturn.Any(ec => ec.Code == customerReturnCode.Code))
                    {
                        exitCodeToReturn.Add(new ExitCode
                        {
                            Class = ResolveExitCodeClass(customerReturnCode.Type),
                            Code = customerReturnCode.Code.Value,
                            Description = $"{(customerReturnCode.IsCustomerDefined ? "Customer" : "RallaTix")} defined"
                        });
                    }
                }
            }

            return exitCodeToReturn;
        }
        /// <summary>
        /// Maps a return-code type onto an exit-code class. RebootRequired becomes SoftReboot,
        /// RebootForce becomes HardReboot and InstallInProgress becomes FastRetry. RebootInitiated
        /// and any unlisted type both fall to Failure.
        /// </summary>
        private ExitCodeClass ResolveExitCodeClass(PelbeFen.Enums.ReturnCodeType returnCodyType)
        {
            switch (returnCodyType)
            {
                case ReturnCodeType.Success:
                    return ExitCodeClass.Success;
                case ReturnCodeType.RebootRequired:
                    return ExitCodeClass.SoftReboot;
                case ReturnCodeType.RebootForce:
                    return ExitCodeClass.HardReboot;
                case ReturnCodeType.InstallInProgress:
                    return ExitCodeClass.FastRetry;
                case ReturnCodeType.RebootInitiated:
                    return ExitCodeClass.Failure;
                default:
                    return ExitCodeClass.Failure;
            }
        }
        /// <summary>
        /// Reports whether the application's return codes differ from an existing exit-code list.
        /// Descriptions are ignored; only code and mapped class count. Example: returnCodes {0
        /// Success, 3010 RebootRequired} against exitCodes {0 Success, 3010 SoftReboot} gives
        /// false, but 3010 as HardReboot gives true.
        /// </summary>
        private bool ReturnCodesChanged(IList<ReturnCodeEntry> returnCodes, IList<ExitCode> exitCodes)
        {
            bool returnCodesChanged = false;

            // A different count settles the answer without comparing entries, so an added or
            // removed code is caught here.
            if (returnCodes.Count != exitCodes.Count)
            {
                returnCodesChanged = true;
            }
            else
            {
                foreach (var returnCode in returnCodes)
                {
                    // SingleOrDefault throws if exitCodes holds two entries with the same code and
                    // class, so the exit-code list is expected to be unique on that pair.
                    var existingcode = exitCodes
                                       .SingleOrDefault(rc => rc.Code == returnCode.Code.Value &&
                                                              rc.Class == ResolveExitCodeClass(returnCode.Type));

                    if (existingcode == null)
                    {
                        returnCodesChanged = true;
                        break;
                    }
                }
            }

            return returnCodesChanged;
        }
        /// <summary>
        /// Carries every requirement from the old deployment type to the new one except
        /// operating-system rules, which AddOsRequirements rebuilds separately. With clearExisting
        /// set, the new type's requirements are emptied first, so only copied rules remain.
        /// </summary>
        private void CopyNonOsRequirements(DeploymentType oldDeploymentType, DeploymentType newDeploymentType, bool clearExisting = false)
        {
            try
            {
                if (clearExisting)
                {
                    newDeploymentType.Requirements.Clear();
                }

                int copiedRequirements = 0;

                foreach (Rule requirement in oldDeploymentType.Requirements)
                {
                    // The check compares the exact runtime type, so only expressions whose type is
                    // exactly OperatingSystemExpression are skipped. Rules the new type already
                    // contains, judged by the collection's Contains, are not added twice.
                    if (requirement.Expression.GetType() != typeof(OperatingSystemExpression) && !newDeploymentType.Requirements.Contains(requirement))
                    {
                        _logger.LogDebug("Identified requirement to copy: " + requirement.Annotation.DisplayName.Text);
                        newDeploymentType.Requirements.Add(requirement);
                        copiedRequirements++;
                    }
                }

                // Logs only when something was copied. One rule gives "1 requirement has been
                // carried"; three give "3 requirements have been carried".
                if (copiedRequirements > 0)
                    _logger.LogDebug($"{copiedRequirements} requirement{(copiedRequirements > 1 ? "s have" : " has")} been carried from the previous deployment type.");
            }
            catch (Exception ex)
            {
                _logger.LogException("while preserving the requirements from the previous deployment type", ex);
            }
        }
        /// <summary>
        /// Adds an operating-system requirement to the new deployment type from the application's
        /// architectures and OS requirement. Each supported architecture contributes platform IDs
        /// whose prefix matches that architecture. They all go into one "One of" rule, followed by
        /// an optional rule that excludes Windows 10 and later.
        /// </summary>
        private void AddOsRequirements(SmsApplication smsApp, DeploymentType newDeploymentType)
        {
            bool supportsX64 = smsApp.ApplicableArchitectures.SupportsX64;
            bool supportsX86 = smsApp.ApplicableArchitectures.SupportsX86;
            bool supportsARM64 = smsApp.ApplicableArchitectures.SupportsARM64;
            bool requireW10Exclusion = smsApp.RequireWindows10Exclusion();
            OSRequirement osRequirement = smsApp.ApplicableArchitectures.OSRequirement;
            CustomCollection<RuleExpression> operands = new CustomCollection<RuleExpression>();

            if (supportsX64)
            {
                foreach (var os in GetWindowsSupportedPlatforms("x64", osRequirement, requireW10Exclusion))
                {
                    if (GetPlatformFromArchitecture(os.UniqueID, ApplicationRequirementArchitecture.x64))
                    {
                        operands.Add(new RuleExpression(os.UniqueID));
                    }
                }
            }
            if (supportsX86)
            {
                foreach (var os in GetWindowsSupportedPlatforms("I386", osRequirement, requireW10Exclusion))
                {
                    if (GetPlatformFromArchitecture(os.UniqueID, ApplicationRequirementArchitecture.x86))
                    {
                        operands.Add(new RuleExpression(os.UniqueID));
                    }
                }

            }
            if (supportsARM64)
            {
                // ARM64 platforms are always queried with the Client filter, whatever
                // osRequirement the application carries.
                foreach (var os in GetWindowsSupportedPlatforms("ARM64", OSRequirement.Client, requireW10Exclusion))
                {
                    if (GetPlatformFromArchitecture(os.UniqueID, ApplicationRequirementArchitecture.ARM64))
                    {
                        operands.Add(new RuleExpression(os.UniqueID));
                    }
                }
            }
            // The rule is added only when at least one platform ID matched. If no architecture
            // produced an ID, no OS rule is written, though the Windows 10 exclusion below can
            // still be added.
            if (operands.Count > 0)
            {
                List<string> architectureNames = new List<string>();

                // Labels follow the architecture flags, not the matches, so an architecture that
                // contributed no IDs is still named as long as another one did.
                if (supportsX64)
                {
                    architectureNames.Add("All x64");
                }

                if (supportsX86)
                {
                    architectureNames.Add("All x86");
                }

                if (supportsARM64)
                {
                    architectureNames.Add("All ARM64");
                }

                string architectureNamesString = string.Join(", ", architectureNames);
                // The OS requirement is appended only when it is not Both. Example: x64 and x86
                // with Client give "Operating System One of {All x64, All x86 Client}"; with Both
                // the text ends at "All x86}".
                string osRequirementsString = osRequirement != OSRequirement.Both ? string.Format(" {0}", osRequirement) : "";                
                string requirementText = "Operating System One of {" + architectureNamesString + osRequirementsString + "}";

                // The rule ID is "Rule_" followed by a new GUID in hyphenated "D" format, so every
                // call creates a distinct rule.
                Rule osRule = new Rule(string.Format("Rule_{0:D}", Guid.NewGuid()),
                                      NoncomplianceSeverity.None,
                                      new Annotation(requirementText, null),
                                      new OperatingSystemExpression(Microsoft.ConfigurationManagement.DesiredConfigurationManagement.ExpressionOperators.ExpressionOperator.OneOf, operands));
                newDeploymentType.Requirements.Add(osRule);
            }
            // This rule is added independently of the OS rule above and always after it.
            if (requireW10Exclusion)
            {
                newDeploymentType.Requirements.Add(GetWindows10ExclusionRule());
            }
        }
        /// <summary>
        /// Despite the name, returns whether a platform unique ID belongs to the given
        /// architecture, using case-insensitive prefix matches. For x64, the Windows 10 and Windows
        /// 11 multisession enterprise IDs also count. Unknown architectures return false.
        /// </summary>
        private bool GetPlatformFromArchitecture(string id, ApplicationRequirementArchitecture architecture)
        {
            switch (architecture)
            {
                case ApplicationRequirementArchitecture.x64:
                    return id.StartsWith("windows/all_x64", StringComparison.OrdinalIgnoreCase) ||
                           id.StartsWith("windows/all_multisession_enterprise_windows_10_higher", StringComparison.OrdinalIgnoreCase) ||
                           id.StartsWith("windows/all_multisession_enterprise_windows_11_higher", StringComparison.OrdinalIgnoreCase);
                case ApplicationRequirementArchitecture.x86:
                    return id.StartsWith("windows/all_x86", StringComparison.OrdinalIgnoreCase);
                case ApplicationRequirementArchitecture.ARM64:
                    return id.StartsWith("windows/all_arm64", StringComparison.OrdinalIgnoreCase);
                default:
                    return false;
            }
        }
        /// <summary>
        /// Queries SMS_SupportedPlatforms for supported "Win NT" platforms of one architecture and
        /// server/client kind, and returns them as OSDetails. A null or blank architecture drops
        /// the platform filter. When excludeWindows10 is true, entries reported as Windows 10 or
        /// higher are left out.
        /// </summary>
        public List<OSDetails> GetWindowsSupportedPlatforms(string architecture, OSRequirement osRequirement, Boolean excludeWindows10)
        {
            List<OSDetails> osDetails = new List<OSDetails>();

            try
            {
                string requirementFilter;

                // Server keeps display texts containing "Server", Both adds no filter, and every
                // other value, including Client, excludes them.
                switch (osRequirement)
                {
                    case OSRequirement.Server:
                        requirementFilter = " AND DisplayText LIKE '%Server%'";
                        break;
                    case OSRequirement.Both:
                        requirementFilter = "";
                        break;
                    default:
                        requirementFilter = " AND DisplayText NOT LIKE '%Server%'";
                        break;
                }

                // Backslashes are escaped before quotes, so the backslash added in front of a
                // quote is not doubled again. Example: "I386" becomes " AND OSPlatform='I386'".
                string architectureFilter = !String.IsNullOrWhiteSpace(architecture) ? " AND OSPlatform='" + architecture.Replace("\\", "\\\\").Replace("'", "\\'") + "'" : "";
                string wql = "SELECT OSMaxVersion, OSMinVersion, OSName, OSPlatform, CI_UniqueID FROM SMS_SupportedPlatforms WHERE (OSName='Win NT'" + architectureFilter + requirementFilter + " AND IsSupported='True')";

                WqlQueryResultsObject wqres = ExecuteQuery(wql);
                foreach (WqlResultObject wmiObject in wqres)
                {
                    try
                    {
                        // Rows without a unique ID cannot be used as rule operands, so they are
                        // logged and skipped.
                        var id = wmiObject["CI_UniqueID"]?.StringValue;

                        if (string.IsNullOrEmpty(id))
                        {
                            _logger.LogWarning($"Found a supported platform with an empty unique ID, skipping this entry. MinVersion: {wmiObject["OSMinVersion"].StringValue} MaxVersion: {wmiObject["OSMaxVersion"].StringValue}");
                            continue;
                        }

                        var os = new OSDetails
                        {
                            MaxVersion = wmiObject["OSMaxVersion"].StringValue,
                            MinVersion = wmiObject["OSMinVersion"].StringValue,
                            Name = wmiObject["OSName"].StringValue,
                            Platform = wmiObject["OSPlatform"].StringValue,
                            UniqueID = wmiObject["CI_UniqueID"].StringValue,
                        };

                        if (!excludeWindows10 || !os.IsWindows10OrHigher())
                        {
                            osDetails.Add(os);
                        }
                    } 
                    catch { }                    
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting Windows supported platforms", ex);
                // Query-level failures are logged and rethrown, unlike row failures. Callers such
                // as AddOsRequirements then see the exception.
                throw;
            }
            return osDetails;
        }
        /// <summary>
        /// Builds a "None of" operating-system rule from every supported platform reported as
        /// Windows 10 or higher, across all architectures. If the query returns no such platform,
        /// the rule is still built, with an empty operand list.
        /// </summary>
        private Rule GetWindows10ExclusionRule()
        {
            CustomCollection<RuleExpression> operands = new CustomCollection<RuleExpression>();

            foreach (var os in GetWindows10Platforms())
            {
                operands.Add(new RuleExpression(os.UniqueID));
            }

            // Create an operating system expression
            OperatingSystemExpression oExpression = new OperatingSystemExpression(Microsoft.ConfigurationManagement.DesiredConfigurationManagement.ExpressionOperators.ExpressionOperator.NoneOf, operands);

            // Create a rule
            Rule rule = new Rule($"Rule_{Guid.NewGuid().ToString("D")}", Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules.NoncomplianceSeverity.None, new Annotation("Operating System None of {Windows 10}"), oExpression);

            return rule;
        }
        /// <summary>
        /// Runs the same supported-platform query as GetWindowsSupportedPlatforms without
        /// architecture or server filters. It keeps only entries reported as Windows 10 or higher.
        /// There is no empty-ID check here, so an entry with an empty unique ID can be returned.
        /// </summary>
        public List<OSDetails> GetWindows10Platforms()
        {
            List<OSDetails> osDetails = new List<OSDetails>();

            try
            {
                string wql = "SELECT OSMaxVersion, OSMinVersion, OSName, OSPlatform, CI_UniqueID FROM SMS_SupportedPlatforms WHERE (OSName='Win NT' AND IsSupported='True')";

                WqlQueryResultsObject wqres = ExecuteQuery(wql);
                foreach (WqlResultObject wmiObject in wqres)
                {
                    try
                    {
                        var os = new OSDetails
                        {
                            MaxVersion = wmiObject["OSMaxVersion"].StringValue,
                            MinVersion = wmiObject["OSMinVersion"].StringValue,
                            Name = wmiObject["OSName"].StringValue,
                            Platform = wmiObject["OSPlatform"].StringValue,
                            UniqueID = wmiObject["CI_UniqueID"].StringValue,
                        };

                        if (os.IsWindows10OrHigher())
                        {
                            osDetails.Add(os);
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
            return osDetails;
        }
        /// <summary>
        /// Returns a new object built from the console version, site code and site version held in
        /// this repository's fields. Its values depend on whatever set those fields beforehand.
        /// </summary>
        public ConfigMgrSite GetConfigMgrSiteInfo()
        {
            return new ConfigMgrSite()
            {
                ConsoleVersion = this.consoleVersion,
                SiteCode = this.siteCode,
                SiteVersion = this.siteVersion
            };
        }
        /// <summary>
        /// Calls GetSiteId on SMS_Identification and turns the returned SiteID into "ScopeID_" plus
        /// the upper-case hyphenated GUID. Example: "abcdef01-2345-6789-abcd-ef0123456789" becomes
        /// "ScopeID_ABCDEF01-2345-6789-ABCD-EF0123456789". Every failure path returns an empty
        /// string rather than throwing, so callers must treat empty as not found.
        /// </summary>
        public string GetSiteScopeId()
        {
            _logger.LogInformation($"Getting ConfigMgr scope id");

            WqlArrayItems wqlResults = ExecuteMethod("SMS_Identification", "GetSiteId", null);

            if (wqlResults != null && wqlResults.Count > 0)
            {
                try
                {
                    string siteID = wqlResults.PropertyList["SiteID"];

                    // A SiteID that is not a GUID is rejected here instead of being formatted.
                    if (!System.Guid.TryParse(siteID, out Guid guidSiteID))
                    {
                        _logger.LogError($"SiteId is not valid: {siteID}");
                        return string.Empty;
                    }

                    string scopeId = $"ScopeID_{guidSiteID.ToString().ToUpperInvariant()}";

                    _logger.LogInformation($"ScopeId found: {scopeId}");

                    return scopeId;
                }
                catch (Exception ex)
                {
                    _logger.LogException("while trying to get ScopeId", ex);

                    return string.Empty;
                }
            }
            else
            {
                _logger.LogError($"Unable to retrieve ScopeId");
                return string.Empty;
            }
        }
        public string GetConfigMgrSupportId()
        {
            return _connectionManager.NamedValueDictionary["SupportID"].ToString();
        }
        /// <summary>
        /// Returns true only when querying SMS_Site yields at least one instance. Any exception is
        /// logged and reported as false.
        /// </summary>
        private bool CanGetSite()
        {
            try
            {
                return _connectionManager.GetClassObject("SMS_Site").Count > 0;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while checking if we can get an instance of SMS_Site", ex);

                return false;
            }
        }
        /// <summary>
        /// Reads the EnableThirdPartyUpdates value of the WSUS sync manager component as an
        /// integer. It defaults to 0 when no instance matches.
        /// </summary>
        public int GetSupCertManagementValue()
        {
            int returnValue = 0;

            try
            {
                List<WqlResultObject> wmiObjects = GetFilteredInstances("SMS_SCI_Component ", $"FileType=2 AND ComponentName='SMS_WSUS_SYNC_MANAGER' AND ItemType='Component'");

                foreach (WqlResultObject wmiObject in wmiObjects)
                {
                    // Every matching instance overwrites the result, so the last one wins. A value
                    // that fails to parse sets returnValue to 0 through TryParse.
                    int.TryParse(GetEmbeddedPropertyValue(wmiObject, "EnableThirdPartyUpdates", "Value"), out returnValue);
                }

                return returnValue;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting SUP certificate management value in ConfigMgr", ex);
                return returnValue;
            }
        }
        /// <summary>
        /// Fills the WSUS configuration manager settings from the matching site-control component,
        /// passing the property names as they stand. With several instances, the last one's values
        /// remain. On failure the exception is logged and a partly filled object is returned.
        /// </summary>
        public CmWsusConfigurationManagerConfig GetWsusConfigurationManagerConfig()
        {
            CmWsusConfigurationManagerConfig results = new CmWsusConfigurationManagerConfig();

            try
            {
                List<WqlResultObject> wmiObjects = GetFilteredInstances("SMS_SCI_Component", $"FileType=2 AND ComponentName='SMS_WSUS_CONFIGURATION_MANAGER' AND ItemType='Component'");

                foreach (WqlResultObject wmiObject in wmiObjects)
                {
                    results.CallWsusCleanup = GetEmbeddedPropertyValue(wmiObject, "Call WSUS Cleanup", "Value");
                    results.CallWsusIndexing = GetEmbeddedPropertyValue(wmiObject, "Call WSUS Indexing", "Value");
                    results.CallWsusDeleteObsoleteUpdates = GetEmbeddedPropertyValue(wmiObject, "Call WSUS Delete Obselete Updates", "Value");
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting SMS_WSUS_CONFIGURATION_MANAGER properties in ConfigMgr", ex);
            }

            return results;
        }
        /// <summary>
        /// Reads the WSUS sync manager component's embedded properties into one object. With
        /// several instances, each field keeps the last instance's value. On failure the exception
        /// is logged and whatever fields were already set are returned.
        /// </summary>
        public CmWsusSyncManagerConfig GetWsusSyncManagerConfig()
        {
            CmWsusSyncManagerConfig results = new CmWsusSyncManagerConfig();

            try
            {
                List<WqlResultObject> wmiObjects = GetFilteredInstances("SMS_SCI_Component", $"FileType=2 AND ComponentName='SMS_WSUS_SYNC_MANAGER' AND ItemType='Component'");

                foreach (WqlResultObject wmiObject in wmiObjects)
                {
                    results.SyncSchedule = GetEmbeddedPropertyValue(wmiObject, "Sync Schedule", "Value");
                    results.SyncRetryInterval = GetEmbeddedPropertyValue(wmiObject, "Sync Retry Interval", "Value");
                    results.SyncRetryCount = GetEmbeddedPropertyValue(wmiObject, "Sync Retry Count", "Value");
                    results.UpdatesCleanupAge = GetEmbeddedPropertyValue(wmiObject, "Updates Cleanup Age", "Value");
                    results.ContentCleanupAgeDays = GetEmbeddedPropertyValue(wmiObject, "Content Cleanup Age (days)", "Value");
                    results.FullSyncIntervalDays = GetEmbeddedPropertyValue(wmiObject, "Full Sync Interval (days)", "Value");
                    results.SyncNow = GetEmbeddedPropertyValue(wmiObject, "Sync Now", "Value");
                    results.MaxInstallTimeUpdate = GetEmbeddedPropertyValue(wmiObject, "MaxInstallTime-Update", "Value");
                    results.MaxInstallTimeServicePack = GetEmbeddedPropertyValue(wmiObject, "MaxInstallTime-ServicePack", "Value");
                    results.MaxInstallTimeWindows = GetEmbeddedPropertyValue(wmiObject, "MaxInstallTime-Windows", "Value");
                    results.SyncExpressFiles = GetEmbeddedPropertyValue(wmiObject, "Sync ExpressFiles", "Value");
                    results.EnableThirdPartyUpdates = GetEmbeddedPropertyValue(wmiObject, "EnableThirdPartyUpdates", "Value");
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting SMS_WSUS_SYNC_MANAGER properties in ConfigMgr", ex);
            }

            return results;
        }

        /// <summary>
        /// Delegates to GetConsoleFolderId and wraps its result in an already completed task. The
        /// work happens synchronously before the task is returned.
        /// </summary>
        public Task<int> CreateNewFolder(string folderPath)
        {
            int createdFolderId = GetConsoleFolderId(folderPath);

            return Task.FromResult(createdFolderId);
        }
        /// <summary>
        /// Loads every console folder row with ObjectType 6000 as a folder plus its parent ID.
        /// BuildConsoleFolderTree then arranges them under rootFolderId, which defaults to 0. A
        /// null query result passes an empty list to the builder, and any exception yields an empty
        /// list.
        /// </summary>
        public List<SmsConsoleFolder> GetConsoleFolderStructure(int rootFolderId = 0)
        {
            try
            {
                string wql = $"SELECT Name, ContainerNodeID, ParentContainerNodeID FROM SMS_ObjectContainerNode WHERE ObjectType=6000";

                WqlQueryResultsObject wqres = ExecuteQuery(wql);
                List<(SmsConsoleFolder folder, int parentFolder)> folders = new List<(SmsConsoleFolder folder, int parentFolder)>();
                if (wqres != null)
                {
                    foreach (WqlResultObject wmiObject in wqres)
                    {
                        folders.Add((new SmsConsoleFolder(wmiObject["Name"].StringValue, wmiObject["ContainerNodeID"].IntegerValue), wmiObject["ParentContainerNodeID"].IntegerValue));
                    }
                }
                return BuildConsoleFolderTree(folders, rootFolderId);
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting ConfigMgr console folder structure", ex);
            }
            return new List<SmsConsoleFolder>();
        }
    }
}
