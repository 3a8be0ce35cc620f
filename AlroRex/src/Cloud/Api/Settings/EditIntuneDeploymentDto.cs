namespace AlroRex.Cloud.Api.Settings
{
    using System = global::System;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class EditIntuneDeploymentDto
    {
        [Newtonsoft.Json.JsonPropertyAttribute("productName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ProductName { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("vendorId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid VendorId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("scopeTags", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> ScopeTags { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("source", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BinarySource Source { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("architecture", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RequirementArchitecture Architecture { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("installerType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallerType InstallerType { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("isLoB", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool? IsLoB { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("language", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Language { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("name", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Name { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("productId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid ProductId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPreInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPreUnInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreUnInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPostInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPostUnInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostUnInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("recommendedPreInstallScriptConfig", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public VelverenScriptConfigDto RecommendedPreInstallScriptConfig { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("recommendedPostInstallScriptConfig", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public VelverenScriptConfigDto RecommendedPostInstallScriptConfig { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("additionalArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string AdditionalArgument { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("installLoggingPath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string InstallLoggingPath { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("builtInUpdate", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BuiltInUpdate BuiltInUpdate { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("version", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Version { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("userDeletedConflictingProcesses", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> UserDeletedConflictingProcesses { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("userAddedConflictingProcesses", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> UserAddedConflictingProcesses { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("blockingProcessManagementPolicy", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BlockingProcessManagementPolicyDto BlockingProcessManagementPolicy { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("removeDesktopShortcuts", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool RemoveDesktopShortcuts { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("cabFileId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CabFileId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("categoryIds", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> CategoryIds { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CustomDescription { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customIcon", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CustomIcon { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CustomName { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("espProfiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> EspProfiles { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("installationContext", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallationBehavior? InstallationContext { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("mstFileId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MstFileId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("updateId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? UpdateId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("allowAvailableUninstall", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool AllowAvailableUninstall { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("categoryId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? CategoryId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("additionalFiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<DeploymentFileDto> AdditionalFiles { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("copyForwardAssignments", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CopyForwardAssignments { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("roleScopeTagIds", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> RoleScopeTagIds { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("parentDeploymentIds", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ParentDeploymentIds { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("appSetId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string AppSetId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("migrationId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MigrationId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("userEmail", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UserEmail { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("espProfileIds", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> EspProfileIds { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("returnCodes", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<ReturnCode> ReturnCodes { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("appVersionsRetention", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int AppVersionsRetention { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("assignments", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<IntuneAssignment> Assignments { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("ringsEnabled", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool RingsEnabled { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("rings", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<DeploymentRingDto> Rings { get; set; }
    }
}
