/*
 * Represents an Intune Win32 line-of-business app in the Graph JSON shape, with lower-case
 * property names matching the wire names, and adds helpers for building and inspecting it.
 * GetDefaultReturnCodes supplies a return-code table for a new app. GetCustomRequirementRules
 * filters requirementRules down to those not recognised as belonging to a given product, and
 * HasCustomRequirements reports whether any remain.
 */
using System;
using CyraTia;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using PelbeFen;
using evlaDex.Shared.Models;

namespace TordeNia.Intune
{
    public class Win32LoBApp : Model<Win32LoBApp>
    {
        public Win32LoBApp()
        {
            // Sets the type tag that is serialized as @odata.type, so each new instance carries
            // the win32LobApp type without callers setting it.
            this.odatatype = "#microsoft.graph.win32LobApp";
        }
        public bool allowAvailableUninstall { get; set; }
        public Enums.ApplicationRequirementArchitecture applicableArchitectures { get; set; }
        public Enums.ApplicationRequirementArchitecture allowedArchitectures { get; set; }
        public string committedContentVersion { get; set; }
        public DateTime createdDateTime { get; set; }
        public int dependentAppCount { get; set; }
        public string description { get; set; }
        /// <summary>
        /// Detection rules and requirement rules are arrays of a base type, written and read
        /// through their own converters instead of Json.NET's default handling.
        /// </summary>
        [JsonConverter(typeof(IntuneDetectionJsonConverter))]
        public DetectionRule[] detectionRules { get; set; }
        public string developer { get; set; }
        public string displayName { get; set; }
        public string displayVersion { get; set; }
        public string fileName { get; set; }
        public string id { get; set; }
        public string informationUrl { get; set; }
        public string installCommandLine { get; set; }
        public InstallExperience installExperience { get; set; }
        public bool isAssigned { get; set; }
        public bool isFeatured { get; set; }
        public MimeContent largeIcon { get; set; }
        public DateTime lastModifiedDateTime { get; set; }
        public int minimumCpuSpeedInMHz { get; set; }
        public int minimumFreeDiskSpaceInMB { get; set; }
        public int minimumMemoryInMB { get; set; }
        public int minimumNumberOfProcessors { get; set; }
        public MinimumSupportedOperatingSystem minimumSupportedOperatingSystem { get; set; }
        public string minimumSupportedWindowsRelease { get; set; }
        public Win32LobAppMsiInformation msiInformation { get; set; }
        public string notes { get; set; }
        public string odatacontext { get; set; }
        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }
        public string owner { get; set; }
        public string privacyInformationUrl { get; set; }
        public string publisher { get; set; }
        public MobileAppPublishingState publishingState { get; set; }
        [JsonConverter(typeof(IntuneRequirementJsonConverter))]
        public RequirementRule[] requirementRules { get; set; }
        public Win32LobAppReturnCode[] returnCodes { get; set; }
        public ICollection<string> roleScopeTagIds { get; set; }
        public string setupFilePath { get; set; }
        public long size { get; set; }
        public string uninstallCommandLine { get; set; }
        public MobileAppContentFile.mobileAppContentFileUploadState uploadState { get; set; }

        /// <summary>
        /// StringEnumConverter makes the state serialize by name, for example Published rather than
        /// 2.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum MobileAppPublishingState
        {
            NotPublished,
            Processing,
            Published
        }

        /// <summary>
        /// Builds a new array on every call, so callers may change it freely: 0 and 1707 map to
        /// success, 3010 to softReboot, 1641 to hardReboot and 1618 to retry.
        /// </summary>
        public static Win32LobAppReturnCode[] GetDefaultReturnCodes()
        {
            return new Win32LobAppReturnCode[]
            {
                new Win32LobAppReturnCode(){
                    returnCode = 0,
                    type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.success
                },
                new Win32LobAppReturnCode(){
                    returnCode = 1707,
                    type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.success
                },
                new Win32LobAppReturnCode(){
                    returnCode = 3010,
                    type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.softReboot
                },
                new Win32LobAppReturnCode(){
                    returnCode = 1641,
                    type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.hardReboot
                },
                new Win32LobAppReturnCode(){
                    returnCode = 1618,
                    type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.retry
                },
            };
        }

        /// <summary>
        /// Keeps every rule that is not a PowerShell script requirement. It also keeps any
        /// PowerShell rule whose display name neither contains productId nor, once the prefix is
        /// removed, matches the include and exclude patterns. Returns null when requirementRules is
        /// null.
        /// </summary>
        public RequirementRule[] GetCustomRequirementRules(string includePattern, string excludePattern, string productId)
        {
            // Both tests are case-insensitive through ToLower. Example: displayName PowerShell
            // requirement script for Foo App with productId bar does not contain bar, so foo app
            // is passed to SearchPattern.IsMatch and the rule is kept when that returns false.
            return this.requirementRules?.Where(r => r.odatatype != "#microsoft.graph.win32LobAppPowerShellScriptRequirement" || ((PowershellScriptRequirementRule)r).displayName.ToLower().Contains(productId.ToLower()) == false && SearchPattern.IsMatch(((PowershellScriptRequirementRule)r).displayName.ToLower().Replace("powershell requirement script for", string.Empty).Trim(), includePattern, excludePattern) == false)?.ToArray();
        }

        public bool HasCustomRequirements(string includePattern, string excludePattern, string productId)
        {
            // True only for a non-null, non-empty result; a null requirementRules gives false.
            RequirementRule[] reqs = this.GetCustomRequirementRules(includePattern, excludePattern, productId);
            return (reqs != null && reqs.Any());
        }

    }
}
