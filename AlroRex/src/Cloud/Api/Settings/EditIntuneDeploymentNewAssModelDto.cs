using System;
using System.Collections.Generic;

using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains data to update a deployment initially created with new assignments
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class EditIntuneDeploymentNewAssModelDto
    {
        /// <summary>
        /// Gets or sets name of product
        /// </summary>
        [JsonProperty("productName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string ProductName { get; set; }
        /// <summary>
        /// Gets or sets vendor id
        /// </summary>
        [JsonProperty("vendorId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid VendorId { get; set; }
        /// <summary>
        /// Gets ot sets assigned scope tags
        /// </summary>
        [JsonProperty("scopeTags", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> ScopeTags { get; set; }

        /// <summary>
        /// Gets or sets the binary source
        /// </summary>
        [JsonProperty("source", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public BinarySource Source { get; set; }

        /// <summary>
        /// Gets or sets the required architecture
        /// </summary>
        [JsonProperty("architecture", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public RequirementArchitecture Architecture { get; set; }
        /// <summary>
        /// Empty list or list of architectures that should be disabled
        /// </summary>
        [JsonProperty("disableArchitectures", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ApplicableArchitecture> DisableArchitectures { get; set; }

        /// <summary>
        /// Gets or sets the installer type
        /// </summary>
        [JsonProperty("installerType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public InstallerType InstallerType { get; set; }
        /// <summary>
        /// Gets a boolean indicating if MSI should be considered a LoB
        /// </summary>
        [JsonProperty("isLoB", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Nullable<bool> IsLoB { set; get; }
        /// <summary>
        /// Gets a boolean indicating an install as managed required for LOB MSI aps
        /// </summary>
        [JsonProperty("lobInstallAsManaged", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Nullable<bool> LobInstallAsManaged { set; get; }
        /// <summary>
        /// Gets or sets the selected language
        /// </summary>
        [JsonProperty("language", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Language { get; set; }
        /// <summary>
        /// Gets or sets deployment app name
        /// </summary>
        [JsonProperty("name", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Name { get; set; }
        /// <summary>
        /// Gets or sets product id
        /// </summary>
        [JsonProperty("productId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid ProductId { get; set; }
        /// <summary>
        /// Gets or sets custom powershell deplyoment script
        /// </summary>
        [JsonProperty("customPreInstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreInstallScript { get; set; }
        /// <summary>
        /// Gets or sets custom powershell uninstall deployment script
        /// </summary>
        [JsonProperty("customPreUnInstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreUnInstallScript { get; set; }
        /// <summary>
        /// Gets or sets custom post install script
        /// </summary>
        [JsonProperty("customPostInstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostInstallScript { get; set; }
        /// <summary>
        /// Gets or sets custom post uninstall script
        /// </summary>
        [JsonProperty("customPostUnInstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostUnInstallScript { get; set; }
        /// <summary>
        /// Gets or sets the PSADT content version
        /// </summary>
        [JsonProperty("psadtVersion", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public PsadtContentVersion PsadtVersion { get; set; }
        /// <summary>
        /// Gets or sets recommended VELVEREN end-user notifications of pre-installation script.
        /// </summary>
        [JsonProperty("recommendedPreInstallScriptConfig", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public VelverenScriptConfigDto RecommendedPreInstallScriptConfig { get; set; }
        /// <summary>
        /// Gets or sets recommended VELVEREN end-user notifications of post-installation script.
        /// </summary>
        [JsonProperty("recommendedPostInstallScriptConfig", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public VelverenScriptConfigDto RecommendedPostInstallScriptConfig { get; set; }
        /// <summary>
        /// Gets or sets additional argument
        /// </summary>
        [JsonProperty("additionalArgument", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string AdditionalArgument { get; set; }
        /// <summary>
        /// Gets or sets install logging path 
        /// </summary>
        [JsonProperty("installLoggingPath", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string InstallLoggingPath { get; set; }
        /// <summary>
        /// Gets or sets the built-in update behavior
        /// </summary>
        [JsonProperty("builtInUpdate", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public BuiltInUpdate BuiltInUpdate { get; set; }
        /// <summary>
        /// Gets or sets version of deployment app
        /// </summary>
        [JsonProperty("version", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Version { get; set; }
        /// <summary>
        /// Gets or sets user removed conflicting process list
        /// </summary>
        [JsonProperty("userDeletedConflictingProcesses", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> UserDeletedConflictingProcesses { get; set; }
        /// <summary>
        /// Gets or sets user added conflicting process list
        /// </summary>
        [JsonProperty("userAddedConflictingProcesses", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> UserAddedConflictingProcesses { get; set; }
        /// <summary>
        /// Gets or sets blocking process management policy
        /// </summary>
        [JsonProperty("blockingProcessManagementPolicy", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public BlockingProcessManagementPolicyDto BlockingProcessManagementPolicy { get; set; }
        /// <summary>
        /// Indicates if desktop shortcuts should be removed or not
        /// </summary>
        [JsonProperty("removeDesktopShortcuts", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool RemoveDesktopShortcuts { get; set; }
        /// <summary>
        /// Gets or sets cab file Id
        /// </summary>
        [JsonProperty("cabFileId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CabFileId { get; set; }
        /// <summary>
        /// Gets or sets the category assigned to the deployed app.  This should only be used for apps if category management is enabled.
        /// </summary>
        [JsonProperty("categoryIds", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> CategoryIds { get; set; }
        /// <summary>
        /// Gets or sets the description displayed in Intune
        /// </summary>
        [JsonProperty("customDescription", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomDescription { get; set; }
        /// <summary>
        /// Gets or sets the custom Icon displayed in Intune, the value must be a URL of web accessible image
        /// </summary>
        [JsonProperty("customIcon", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomIcon { get; set; }
        /// <summary>
        /// Gets or sets the custom Name displayed in Intune
        /// </summary>
        [JsonProperty("customName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomName { get; set; }
        /// <summary>
        /// Gets or sets the ID of the Enrollment Status Page profile that is used for this app deployment.
        /// </summary>
        [JsonProperty("espProfiles", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> EspProfiles { get; set; }

        /// <summary>
        /// Gets or sets the installation context
        /// </summary>
        [JsonProperty("installationContext", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Nullable<InstallationBehavior> InstallationContext { get; set; }
        /// <summary>
        /// Gets or sets the mst file ID
        /// </summary>
        [JsonProperty("mstFileId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string MstFileId { get; set; }
        /// <summary>
        /// Gets or sets the update ID
        /// </summary>
        [JsonProperty("updateId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Nullable<System.Guid> UpdateId { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether to expose the uninstall option directly in Company Portal or Store.
        /// </summary>
        [JsonProperty("allowAvailableUninstall", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool AllowAvailableUninstall { get; set; }
        /// <summary>
        /// Gets or sets the ID of category
        /// </summary>
        [JsonProperty("categoryId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Nullable<System.Guid> CategoryId { get; set; }
        /// <summary>
        /// Gets or sets additional files array
        /// </summary>
        [JsonProperty("additionalFiles", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<DeploymentFileDto> AdditionalFiles { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether new assignments are copied from old assignments
        /// </summary>
        [JsonProperty("copyForwardAssignments", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool CopyForwardAssignments { get; set; }
        /// <summary>
        /// Gets or sets role scopes ids
        /// </summary>
        [JsonProperty("roleScopeTagIds", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> RoleScopeTagIds { get; set; }
        /// <summary>
        /// Gets or sets parent deployments
        /// </summary>
        [JsonProperty("parentDeploymentIds", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ParentDeploymentIds { get; set; }
        /// <summary>
        /// Gets or sets app set Id
        /// </summary>
        [JsonProperty("appSetId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string AppSetId { get; set; }
        /// <summary>
        /// Gets or sets migration Id
        /// </summary>
        [JsonProperty("migrationId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string MigrationId { get; set; }
        /// <summary>
        /// Gets or sets user email
        /// </summary>
        [JsonProperty("userEmail", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string UserEmail { get; set; }
        /// <summary>
        /// Gets or sets esp profile Ids
        /// </summary>
        [JsonProperty("espProfileIds", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> EspProfileIds { get; set; }
        /// <summary>
        /// Gets or sets return codes
        /// </summary>
        [JsonProperty("returnCodes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ReturnCode> ReturnCodes { get; set; }
        /// <summary>
        /// Gets or sets how many versions should be kept
        /// </summary>
        [JsonProperty("appVersionsRetention", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public int AppVersionsRetention { get; set; }
        /// <summary>
        /// Gets or sets custom vendor information in Intune
        /// </summary>
        [JsonProperty("customVendor", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomVendor { get; set; }
        /// <summary>
        /// Gets or sets custom developer information in Intune
        /// </summary>
        [JsonProperty("customDeveloper", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomDeveloper { get; set; }
        /// <summary>
        /// Gets or sets custom owner information in Intune
        /// </summary>
        [JsonProperty("customOwner", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomOwner { get; set; }
        /// <summary>
        /// Gets or sets custom notes information in Intune
        /// </summary>
        [JsonProperty("customNotes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomNotes { get; set; }
        /// <summary>
        /// Gets or sets custom information URL in Intune
        /// </summary>
        [JsonProperty("customInformationUrl", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomInformationUrl { get; set; }
        /// <summary>
        /// Gets or sets privacy URL in Intune
        /// </summary>
        [JsonProperty("customPrivacyUrl", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string CustomPrivacyUrl { get; set; }
        /// <summary>
        /// Gets or sets is deployment featured
        /// </summary>
        [JsonProperty("isFeatured", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool IsFeatured { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether if rings are enabled
        /// </summary>
        [JsonProperty("ringsEnabled", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool RingsEnabled { get; set; }
        /// <summary>
        /// Gets or sets an empty collection if no assignments are made
        /// </summary>
        [JsonProperty("assignments", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<AssignmentBaseDto> Assignments { get; set; }
        /// <summary>
        /// Gets or sets rings
        /// </summary>
        [JsonProperty("rings", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<DeploymentRingNewAssignmentModelDto> Rings { get; set; }
    }
}
