namespace AlroRex.Cloud.Api.Settings
{
    using System = global::System;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class GetDeploymentTemplateDto
    {
        [Newtonsoft.Json.JsonPropertyAttribute("deploymentTemplateId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string DeploymentTemplateId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("templateName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string TemplateName { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPreInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPreUnInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreUnInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPostInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPostUnInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostUnInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("roleScopeTags", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<RoleScopeTagDto> RoleScopeTags { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("categories", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<CategoryDto> Categories { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("removeDesktopShortcuts", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool RemoveDesktopShortcuts { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("allowAvailableUninstall", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool AllowAvailableUninstall { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("builtInUpdate", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BuiltInUpdate BuiltInUpdate { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("blockingProcessManagementPolicy", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BlockingProcessManagementPolicyDto BlockingProcessManagementPolicy { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("createWithDelay", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CreateWithDelay { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("assignments", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<DeploymentAssignmentsDto> Assignments { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("copyForwardAssignments", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CopyForwardAssignments { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("rings", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<GetDeploymentRingDto> Rings { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("ringsEnabled", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool RingsEnabled { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("osType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public OSType OsType { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("espProfiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<EspProfileDto> EspProfiles { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("isDefault", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IsDefault { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("appVersionsRetention", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int AppVersionsRetention { get; set; }
    }
}
