/*
 * Builds operating-system requirements for ConfigMgr deployment types, carries non-OS requirements
 * between deployment types, reads site settings, and finds or creates console folders, all through
 * WQL queries against the SMS Provider. AddOsRequirements picks one rule builder. Each builder
 * pulls rows from SMS_SupportedPlatforms through GetWindowsSupportedPlatforms or
 * GetWindows10Platforms, keeps UniqueIDs that match a prefix, and wraps them in a OneOf or NoneOf
 * OperatingSystemExpression inside a Rule with a new GUID ID. Folder paths are resolved one
 * segment at a time from node 0, and any missing segment is created through CreateConsoleFolder.
 * Many members catch and log errors and then return a fallback such as 0, an empty string or
 * false; the two platform queries log and then rethrow.
 */
#region

using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ApplicationManagement.MsiInstaller;
using Microsoft.ConfigurationManagement.ApplicationManagement.UserFiltering;
using Microsoft.ConfigurationManagement.DesiredConfigurationManagement.CustomValues;
using Microsoft.ConfigurationManagement.DesiredConfigurationManagement.ExpressionOperators;
using Microsoft.ConfigurationManagement.DesiredConfigurationManagement.Validation;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.SystemsManagementServer.AppModel;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Expressions;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules;
using Microsoft.UpdateServices.Administration;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using PelbeFen;
using TorriLor;
using VellaRix;
using TordeNia;
using TordeNia.ConfigMgr;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using static PelbeFen.Enums;
using App = Microsoft.ConfigurationManagement.ApplicationManagement.Application;
using CatalogSource = Microsoft.UpdateServices.Administration.CatalogSource;
using WqlResultObject = Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine.WqlResultObject;

#endregion

namespace AlroRex.ConfigMgr
{
    public partial class ConfigMgrSmsProviderHelper
    {
        /// <summary>
        /// Compares the return codes of the supplied from the application with those attached to the deployment type in a ConfigMgr app
        /// </summary>
        /// <param name="returnCodes">The return codes from the published application</param>
        /// <param name="exitCodes">The exit codes attached to the deployment type in ConfigMgr</param>
        /// <returns>True if the return codes differ from the exit codes</returns>
        private bool ReturnCodesChanged(IList<ReturnCodeEntry> returnCodes, IList<ExitCode> exitCodes)
        {
            // Starts false, so two empty lists count as unchanged: their counts are equal and the
            // loop has nothing to check.
            var changed = false;

            // A different count is enough to report a change without matching anything. For
            // example, 3 return codes against 2 exit codes gives true at once.
            if (returnCodes.Count != exitCodes.Count)
            {
                changed = true;
            }
            else
            {
                // With equal counts, every return code must find an exit code with the same
                // numeric code and the class that ResolveExitCodeClass maps its type to.
                // SingleOrDefault throws if two exit codes match, and Code.Value throws if Code is
                // null. Neither is caught here, so both reach the caller.
                foreach (var returnCode in returnCodes)
                {
                    if (
                        exitCodes.SingleOrDefault(
                            rc => rc.Code == returnCode.Code.Value && rc.Class == ResolveExitCodeClass(returnCode.Type)) == null)
                    {
                        // One unmatched return code decides the result, so the loop stops.
                        changed = true;
                        break;
                    }
                }
            }

            return changed;
        }

        /// <summary>
        /// Copies non-OS requirements from the old deployment type to the new deployment type
        /// </summary>
        /// <param name="oldDeploymentType"></param>
        /// <param name="newDeploymentType"></param>
        /// <param name="clearExisting">Should we clear existing requirements first?</param>
        private void CopyNonOsRequirements(DeploymentType oldDeploymentType, DeploymentType newDeploymentType, bool clearExisting = false)
        {
            // Any exception is logged at Errors and swallowed. Requirements added before the
            // failure stay on the new deployment type.
            try
            {
                // The default is false, so copied requirements are appended to whatever the new
                // deployment type already holds.
                if (clearExisting) newDeploymentType.Requirements.Clear();

                var count = 0;

                foreach (var requirement in oldDeploymentType.Requirements)
                {
                    // The exact-type check with GetType skips only expressions whose runtime type
                    // is OperatingSystemExpression. The Contains check keeps a requirement the new
                    // type already holds from being added twice.
                    if (requirement.Expression.GetType() != typeof(OperatingSystemExpression) &&
                        !newDeploymentType.Requirements.Contains(requirement))
                    {
                        Logger.Write("Identified requirement to copy: " + requirement.Annotation.DisplayName.Text);
                        newDeploymentType.Requirements.Add(requirement);
                        count++;
                    }
                }

                // Nothing is logged when no requirement was copied. A count of 1 logs "1
                // requirement has been carried…" and 3 logs "3 requirements have been carried…".
                if (count > 0)
                    Logger.Write($"{count} requirement{(count > 1 ? "s have" : " has")} been carried from the previous deployment type.");
            }
            catch (Exception ex)
            {
                Logger.WriteException("while preserving the requirements from the previous deployment type", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Adds the OS requirements to the deployment type when adding a new application version
        /// </summary>
        /// <param name="smsApp">The application being published</param>
        /// <param name="newDeploymentType">The new deployment type that was created</param>
        private void AddOsRequirements(SmsApplication smsApp, DeploymentType newDeploymentType)
        {
            // The branches are exclusive. An x64 or x86 rule already carries the client/server
            // filter and the Windows 10 exclusion. A standalone Windows 10 exclusion is only added
            // when the architecture is neither and the requirement is None.
            if (smsApp.Architecture == SmsApplication.OSArchitecture.x64)
            {
                // The Windows 10 flag goes into the builder, which drops Windows 10 and higher
                // platforms from the queried list before it builds the OneOf rule.
                newDeploymentType.Requirements.Add(
                    Get64BitOSFilteringRule(smsApp.OSRequirement, smsApp.RequireWindows10Exclusion()));
                return;
            }
            else if (smsApp.Architecture == SmsApplication.OSArchitecture.x86)
            {
                newDeploymentType.Requirements.Add(
                    Get32BitOSFilteringRule(smsApp.OSRequirement, smsApp.RequireWindows10Exclusion()));
                return;
            }
            else if (smsApp.OSRequirement != Enums.OSRequirement.None)
            {
                // With no x86 or x64 architecture but a client or server requirement, the builder
                // queries every architecture.
                newDeploymentType.Requirements.Add(GetOSFilteringRule(smsApp.OSRequirement, smsApp.RequireWindows10Exclusion()));
                return;
            }

            // If no exclusion is required here either, this method adds no OS rule to the
            // deployment type.
            if (smsApp.RequireWindows10Exclusion())
            {
                newDeploymentType.Requirements.Add(GetWindows10ExclusionRule());
            }
        }

        /// <summary>
        /// Queries x64 platforms that pass the client/server filter and the optional Windows 10
        /// exclusion. It keeps the all-x64 IDs and the two multisession enterprise IDs, then
        /// returns them as a single OneOf rule. If no row matches, the rule is built with an empty
        /// platform list.
        /// </summary>
        private Rule Get64BitOSFilteringRule(OSRequirement osRequirement, bool excludeWindows10)
        {
            var platforms = new CustomCollection<RuleExpression>();

            foreach (var supportedPlatform in GetWindowsSupportedPlatforms("x64", osRequirement, excludeWindows10))
            {
                // IDs are lowercased before the prefix test, so an ID written as
                // "Windows/All_x64…" still passes.
                if (supportedPlatform.UniqueID.ToLower().StartsWith("windows/all_x64") ||
                    supportedPlatform.UniqueID.ToLower().StartsWith(
                        "windows/all_multisession_enterprise_windows_10_higher") ||
                    supportedPlatform.UniqueID.ToLower().StartsWith(
                        "windows/all_multisession_enterprise_windows_11_higher"))
                {
                    platforms.Add(new RuleExpression(supportedPlatform.UniqueID));
                }
            }

            // OneOf means the requirement is met when the client's OS matches any platform in the
            // list.
            OperatingSystemExpression expression = new OperatingSystemExpression(ExpressionOperator.OneOf, platforms);

            // The rule ID must be unique within the deployment type, hence a fresh GUID. The
            // annotation text is only for display, for example "Operating System One of {All x64
            // Workstations}".
            var requirement = new Rule("Rule_" + Guid.NewGuid().ToString("D"), NoncomplianceSeverity.None,
                new Annotation("Operating System One of {All x64" +
                               (osRequirement != Enums.OSRequirement.None ? $" {osRequirement}" : "") + "}"),
                expression);

            return requirement;
        }

        /// <summary>
        /// Retrieves the Windows supported platforms according to the architecture and OS requirement specified
        /// </summary>
        /// <param name="architecture">64-bit or 32-bit architecture, leave blank to get all supported architectures</param>
        /// <param name="osRequirement">Client or server, leave blank to get all supported OS'</param>
        public List<OSDetails> GetWindowsSupportedPlatforms(string architecture, OSRequirement osRequirement,
            bool excludeWindows10)
        {
            List<OSDetails> supportedPlatforms = new List<OSDetails>();

            // Errors from the query are logged and rethrown. The rule builders do not catch them,
            // so they travel out through AddOsRequirements.
            try
            {
                // Client or server is inferred only from whether DisplayText contains "Server".
                // None adds no filter at all.
                var clientServerStr =
                    osRequirement == OSRequirement.Workstations ? " AND DisplayText NOT LIKE '%Server%'" : osRequirement == OSRequirement.Servers ? " AND DisplayText LIKE '%Server%'" : "";
                // The rule builders pass "x64", "I386" or an empty string. A blank value drops the
                // OSPlatform filter, and "x64" becomes " AND OSPlatform='x64'".
                var archStr = string.IsNullOrWhiteSpace(architecture) ? "" : (" AND OSPlatform='" + EscapeWqlValue(architecture) + "'");
                // For x64 workstations the final filter reads (OSName='Win NT' AND
                // OSPlatform='x64' AND DisplayText NOT LIKE '%Server%' AND IsSupported='True').
                // Only rows marked supported are returned.
                var query =
                    "SELECT OSMaxVersion, OSMinVersion, OSName, OSPlatform, CI_UniqueID FROM SMS_SupportedPlatforms WHERE (OSName='Win NT'" +
                    archStr + clientServerStr + " AND IsSupported='True')";
                foreach (WqlResultObject result in ExecuteQuery(query))
                {
                    // A row that throws while it is being read or tested is dropped without
                    // logging, and the loop moves on to the next row.
                    try
                    {
                        // Rows without a unique ID are skipped with a warning. The rule builders
                        // call ToLower on UniqueID and put that ID into each RuleExpression.
                        if (string.IsNullOrEmpty(result["CI_UniqueID"]?.StringValue))
                        {
                            VellaRix.Logger.Write(
                                "Found a supported platform with an empty unique ID, skipping this entry. MinVersion: " + result["OSMinVersion"].StringValue + " MaxVersion: " + result["OSMaxVersion"].StringValue, Logger.Severity.Warning);
                            continue;
                        }

                        var details = new OSDetails()
                        {
                            MaxVersion = result["OSMaxVersion"].StringValue,
                            MinVersion = result["OSMinVersion"].StringValue,
                            Name = result["OSName"].StringValue,
                            Platform = result["OSPlatform"].StringValue,
                            UniqueID = result["CI_UniqueID"].StringValue
                        };
                        // The Windows 10 exclusion is applied here in code through
                        // OSDetails.IsWindows10OrHigher, not in the WQL filter.
                        if (excludeWindows10 && details.IsWindows10OrHigher())
                        {
                            continue;
                        }
                        supportedPlatforms.Add(details);
                    }
                    catch
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting Windows supported platforms", ex, Logger.Severity.Errors);
                throw;
            }

            // When nothing matches, an empty list is returned, never null.
            return supportedPlatforms;
        }

        /// <summary>
        /// Works like the x64 builder but queries the "I386" platform and keeps only IDs starting
        /// with "windows/all_x86". With Servers the annotation reads "Operating System One of {All
        /// x86 Servers}"; with None it reads "{All x86}".
        /// </summary>
        private Rule Get32BitOSFilteringRule(OSRequirement osRequirement, bool excludeWindows10)
        {
            var platforms = new CustomCollection<RuleExpression>();

            foreach (var supportedPlatform in GetWindowsSupportedPlatforms("I386", osRequirement, excludeWindows10))
            {
                if (supportedPlatform.UniqueID.ToLower().StartsWith("windows/all_x86"))
                {
                    platforms.Add(new RuleExpression(supportedPlatform.UniqueID));
                }
            }

            OperatingSystemExpression expression = new OperatingSystemExpression(ExpressionOperator.OneOf, platforms);

            var requirement = new Rule("Rule_" + Guid.NewGuid().ToString("D"), NoncomplianceSeverity.None,
                new Annotation("Operating System One of {All x86" +
                               (osRequirement != Enums.OSRequirement.None ? $" {osRequirement}" : "") + "}"),
                expression);

            return requirement;
        }

        /// <summary>
        /// Creates a new OS filtering rule for the supplied platforms
        /// </summary>
        private Rule GetOSFilteringRule(OSRequirement osRequirement, bool excludeWindows10)
        {
            // Builds a rule with no architecture filter, so both x86 and x64 rows come back. The
            // client/server filter and the Windows 10 exclusion still apply.
            var platforms = new CustomCollection<RuleExpression>();

            foreach (var supportedPlatform in GetWindowsSupportedPlatforms(string.Empty, osRequirement, excludeWindows10))
            {
                // Any "windows/all_" prefix is kept, which takes in the all-platform IDs of every
                // architecture returned.
                if (supportedPlatform.UniqueID.ToLower().StartsWith("windows/all_"))
                {
                    platforms.Add(new RuleExpression(supportedPlatform.UniqueID));
                }
            }

            OperatingSystemExpression expression = new OperatingSystemExpression(ExpressionOperator.OneOf, platforms);

            // The triple braces in the interpolated string produce literal braces around the enum
            // name. Workstations gives "Operating System One of {Workstations}".
            var requirement = new Rule("Rule_" + Guid.NewGuid().ToString("D"), NoncomplianceSeverity.None,
                new Annotation($"Operating System One of {{{osRequirement}}}"), expression);

            return requirement;
        }

        /// <summary>
        /// Creates a new rule that excludes the Windows 10 and higher platforms
        /// </summary>
        private Rule GetWindows10ExclusionRule()
        {
            var platforms = new CustomCollection<RuleExpression>();

            // Every Windows 10 or higher platform is listed with no prefix filter, unlike the
            // OneOf builders.
            foreach (var supportedPlatform in GetWindows10Platforms())
            {
                platforms.Add(new RuleExpression(supportedPlatform.UniqueID));
            }

            // NoneOf means the requirement is met only when the client's OS is none of the listed
            // platforms.
            OperatingSystemExpression expression = new OperatingSystemExpression(ExpressionOperator.NoneOf, platforms);

            var requirement = new Rule("Rule_" + Guid.NewGuid().ToString("D"), NoncomplianceSeverity.None,
                new Annotation($"Operating System None of {{Windows 10}}"), expression);

            return requirement;
        }

        /// <summary>
        /// Runs the same supported-platform query with no architecture or client/server filter and
        /// keeps only Windows 10 or higher rows. Rows are not checked for an empty unique ID here.
        /// A row that throws while being read is dropped silently, and a failed query is logged and
        /// rethrown.
        /// </summary>
        public List<OSDetails> GetWindows10Platforms()
        {
            List<OSDetails> supportedPlatforms = new List<OSDetails>();

            try
            {
                var query =
                    "SELECT OSMaxVersion, OSMinVersion, OSName, OSPlatform, CI_UniqueID FROM SMS_SupportedPlatforms WHERE (OSName='Win NT' AND IsSupported='True')";
                foreach (WqlResultObject result in ExecuteQuery(query))
                {
                    try
                    {
                        var details = new OSDetails()
                        {
                            MaxVersion = result["OSMaxVersion"].StringValue,
                            MinVersion = result["OSMinVersion"].StringValue,
                            Name = result["OSName"].StringValue,
                            Platform = result["OSPlatform"].StringValue,
                            UniqueID = result["CI_UniqueID"].StringValue
                        };
                        // This is the opposite of the exclusion in GetWindowsSupportedPlatforms:
                        // only Windows 10 and higher rows are kept.
                        if (details.IsWindows10OrHigher())
                        {
                            supportedPlatforms.Add(details);
                        }
                    }
                    catch
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting Windows 10 supported platforms", ex, Logger.Severity.Errors);
                throw;
            }

            return supportedPlatforms;
        }

        public string GetConfigMgrSiteCode()
        {
            // Read from the connection's named values with no catch, so any failure in the lookup
            // or the ToString reaches the caller.
            return _connectionManager.NamedValueDictionary["ConnectedSiteCode"].ToString();
        }

        public Version GetConfigMgrServerVersion()
        {
            return new Version(_connectionManager.NamedValueDictionary["ConnectedSiteVersion"].ToString());
        }

        public string GetConfigMgrSupportId()
        {
            return _connectionManager.NamedValueDictionary["SupportID"].ToString();
        }

        private bool CanGetSite()
        {
            try
            {
                // The query runs while _queryLock is held, so it does not overlap other code that
                // holds the same lock. Returning inside the lock releases it.
                lock (_queryLock)
                {
                    // True only when at least one SMS_Site instance comes back. Any exception is
                    // logged and turned into false.
                    return _connectionManager.GetClassObject("SMS_Site").Count > 0;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while checking if we can get an instance of SMS_Site", ex, Logger.Severity.Errors);
                return false;
            }
        }

        public int GetSupCertManagementValue()
        {
            var returnVal = 0;

            try
            {
                // If several component entries match, each one overwrites returnVal, so the last
                // one wins. No match leaves 0.
                foreach (var instance in GetFilteredInstances("SMS_SCI_Component ",
                             "FileType=2 AND ComponentName='SMS_WSUS_SYNC_MANAGER' AND ItemType='Component'", "*"))
                {
                    // TryParse sets returnVal to 0 when parsing fails, so an unparsable last value
                    // gives 0 even if an earlier entry parsed. Values "1" then "x" give 0.
                    int.TryParse(GetEmbeddedPropertyValue(instance, "EnableThirdPartyUpdates", "Value"), out returnVal);
                }

                return returnVal;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting SUP certificate management value in ConfigMgr", ex, Logger.Severity.Errors);
                return returnVal;
            }
        }

        public Tuple<string, string, string> GetEnabledCleanupTasks()
        {
            var returnVal = Tuple.Create(string.Empty, string.Empty, string.Empty);

            try
            {
                // The three values are returned as raw strings, not parsed. The last matching
                // entry wins. No match, or an error, leaves three empty strings.
                foreach (var instance in GetFilteredInstances("SMS_SCI_Component ",
                             "FileType=2 AND ComponentName='SMS_WSUS_CONFIGURATION_MANAGER' AND ItemType='Component'", "*"))
                {
                    var callWsusCleanup = GetEmbeddedPropertyValue(instance, "Call WSUS Cleanup", "Value");
                    var callWsusIndexing = GetEmbeddedPropertyValue(instance, "Call WSUS Indexing", "Value");
                    var callWsusDeleteObselete = GetEmbeddedPropertyValue(instance, "Call WSUS Delete Obselete Updates", "Value");

                    returnVal = Tuple.Create(callWsusCleanup, callWsusIndexing, callWsusDeleteObselete);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting enabled WSUS cleanup tasks in ConfigMgr", ex, Logger.Severity.Errors);
            }

            return returnVal;
        }

        public int CreateNewFolder(string folderPath)
        {
            // Delegates to path resolution. An existing folder's ID is returned, and only missing
            // segments are created.
            return GetConsoleFolderId(folderPath);
        }

        public List<SmsConsoleFolder> GetConsoleFolderStructure(int rootFolderId = 0)
        {
            // Works depth-first from rootFolderId, which defaults to the top node 0. Each level
            // runs its own query for children with ObjectType=6000.
            var folders = new List<SmsConsoleFolder>();

            try
            {
                var queryConsole =
                    $"SELECT Name, ContainerNodeID FROM SMS_ObjectContainerNode WHERE ParentContainerNodeID='{rootFolderId}' AND ObjectType=6000";
                WqlQueryResultsObject resultConsole = ExecuteQuery(queryConsole);

                // A null result set leaves the list empty instead of throwing during enumeration.
                if (resultConsole != null)
                {
                    foreach (WqlResultObject consoleRes in resultConsole)
                    {
                        var folder = new SmsConsoleFolder(consoleRes["Name"].StringValue,
                            consoleRes["ContainerNodeID"].IntegerValue);

                        folders.Add(folder);

                        // The folder is added before its children are filled in. Each recursive
                        // call catches its own errors, so a failing subtree leaves that folder
                        // with no children and its siblings are still listed.
                        folder.ChildFolders.AddRange(GetConsoleFolderStructure(folder.Id));
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting ConfigMgr console folder structure", ex, Logger.Severity.Errors);
            }

            return folders;
        }

        public int GetConsoleFolderIDForApplicationByPackageID(string packageID)
        {
            try
            {
                // Only the first matching container item is used. No match and an error both
                // return 0, the same value as the top node.
                foreach (WqlResultObject result in GetFilteredInstances("SMS_ObjectContainerItem",
                             "InstanceKey='" + EscapeWqlValue(packageID) + "' AND ObjectType=31", "ContainerNodeID"))
                {
                    return result["ContainerNodeID"].IntegerValue;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting console folder ID for application by package ID", ex, Logger.Severity.Errors);
            }

            return 0;
        }

        public int GetConsoleFolderIDForApplicationByModelName(string modelName)
        {
            try
            {
                // Same lookup as the package ID version, but with the model name as InstanceKey.
                foreach (WqlResultObject result in GetFilteredInstances("SMS_ObjectContainerItem",
                             "InstanceKey='" + EscapeWqlValue(modelName) + "' AND ObjectType=31", "ContainerNodeID"))
                {
                    return result["ContainerNodeID"].IntegerValue;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting console folder ID for application by model name", ex, Logger.Severity.Errors);
            }

            return 0;
        }

        public int GetConsoleFolderId(string folderPath)
        {
            try
            {
                VellaRix.Logger.Write("Getting console folder ID for " + folderPath);

                // A leading "Applications" segment is stripped without regard to case.
                // "Applications\Vendor\App" becomes "\Vendor\App" and "applications" alone becomes
                // "". "applicationsX" is left alone because a backslash must follow.
                if (folderPath.Equals("applications", StringComparison.InvariantCultureIgnoreCase) ||
                    folderPath.StartsWith("applications\\", StringComparison.InvariantCultureIgnoreCase))
                {
                    folderPath = folderPath.Substring("applications".Length);
                }

                // RemoveEmptyEntries drops leading and doubled backslashes, so "\Vendor\\App"
                // gives ["Vendor", "App"]. An empty path gives no segments and returns 0.
                var folders = folderPath.Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
                var parentNodeId = 0; //Applications node

                foreach (var folder in folders)
                {
                    // Each segment is found or created under the previous one, so missing folders
                    // along the path are created in order. A failed segment returns 0, and then
                    // 0 is returned without resolving the rest of the path.
                    parentNodeId = GetConsoleFolderId(folder, parentNodeId);
                    if (parentNodeId == 0) return 0;
                }

                return parentNodeId;
            }
            catch (Exception ex)
            {
                // Any exception, including one from a null folderPath, is logged and ends with 0.
                VellaRix.Logger.WriteException("while getting folderId for " + folderPath, ex, Logger.Severity.Errors);
            }

            return 0;
        }

        /// <summary>
        /// Lists the children of parentNodeId and returns the first one whose name matches without
        /// regard to case, so "vendor" matches an existing "Vendor". If none matches, it creates
        /// the folder. Errors return 0, which makes the path walker stop.
        /// </summary>
        private int GetConsoleFolderId(string folderName, int parentNodeId)
        {
            try
            {
                VellaRix.Logger.Write($"Getting console folder ID for {folderName} with parentNodeId {parentNodeId}");

                foreach (WqlResultObject result in GetFilteredInstances("SMS_ObjectContainerNode",
                             $"ParentContainerNodeID='{parentNodeId}' AND ObjectType=6000",
                             "Name, ContainerNodeID"))
                {
                    if (string.Equals(result["Name"]?.StringValue ?? string.Empty, folderName, StringComparison.OrdinalIgnoreCase))
                    {
                        // A missing ID falls back to 0, which the path walker treats as a failure.
                        return result["ContainerNodeID"]?.IntegerValue ?? 0;
                    }
                }

                return CreateConsoleFolder(folderName, parentNodeId);
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting console folder ID for " + folderName, ex, Logger.Severity.Errors);
            }

            return 0;
        }

        /// <summary>
        /// Has three outcomes: the first row's ContainerNodeID, 0 when no row matches, and -1 when
        /// the query throws. Unlike the other lookups here, a failure can be told apart from "not
        /// found".
        /// </summary>
        public int GetConsoleFolderIdByInstanceKey(string instanceKey)
        {
            try
            {
                var queryConsole =
                    $"SELECT ContainerNodeID FROM SMS_ObjectContainerItem WHERE InstanceKey='{EscapeWqlValue(instanceKey)}' AND ObjectType=6000";
                var resultConsole = ExecuteQuery(queryConsole);

                foreach (WqlResultObject consoleRes in resultConsole)
                {
                    var folderId = consoleRes["ContainerNodeID"].IntegerValue;
                    VellaRix.Logger.Write($"Folder ID for application: {folderId}");
                    return folderId;
                }

                Logger.Write("Application not found in subfolder");
                return 0;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting console folder ID by instance key", ex, Logger.Severity.Errors);
            }

            return -1;
        }

        private int CreateConsoleFolder(string folderName, int parentFolderId)
        {
            try
            {
                // The new node gets ObjectType 6000, the same value that the folder queries in
                // this class filter on.
                WqlResultObject folder = CreateInstance("SMS_ObjectContainerNode");
                folder["Name"].StringValue = folderName;
                folder["ParentContainerNodeID"].IntegerValue = parentFolderId;
                folder["ObjectType"].IntegerValue = 6000;
                folder.Put();
                // Get reloads the object after Put, so ContainerNodeID is read from the stored
                // instance. A failure returns 0, which stops the path walk in GetConsoleFolderId.
                folder.Get();
                return folder["ContainerNodeID"].IntegerValue;
            }
            catch (Exception ex)
            {
                VellaRix.Logger.WriteException("while creating console folder", ex, Logger.Severity.Errors);
            }

            return 0;
        }

        public string GetFolderName(int folderId)
        {
            try
            {
                // A missing folder and a failed query both give an empty string. Only the missing
                // case logs a warning.
                var result = GetFilteredInstance($"SMS_ObjectContainerNode", $"ContainerNodeID='{folderId}'", "Name");

                if (result == null)
                {
                    Logger.Write($"ConfigMgr folder with ID {folderId} not found", Logger.Severity.Warning);
                    return string.Empty;
                }

                return result["Name"].StringValue;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting folder name", ex, Logger.Severity.Errors);
            }

            return string.Empty;
        }

        public void MoveApplicationByPackageID(string packageID, string destinationFolderPath, int sourceFolderId = 0)
        {
            try
            {
                // The package ID is turned into a model name first, then the move is delegated
                // with sourceFolderId unchanged. Failures in either step are logged and swallowed,
                // so the caller cannot tell whether the move happened.
                var appModelName = GetApplicationModelNameFromPackageId(packageID);

                MoveApplicationByModelName(appModelName, destinationFolderPath, sourceFolderId);
            }
            catch (Exception ex)
            {
                Logger.WriteException("while moving application by package ID", ex, Logger.Severity.Errors);
            }
        }
    }
}
