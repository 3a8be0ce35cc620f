using System;

namespace AlroRex.Cloud.Api.Settings
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public partial class CreateIntuneDeploymentDto 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("architecture", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RequirementArchitecture Architecture { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("assignments", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<IntuneAssignment> Assignments { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("cabFileId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CabFileId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("categories", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> Categories { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customDescription", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CustomDescription { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customIcon", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CustomIcon { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CustomName { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("espProfiles", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> EspProfiles { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("installationContext", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallationBehavior InstallationContext { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("installerType", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallerType InstallerType { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("language", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Language { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("mstFileId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MstFileId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("name", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Name { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("productId", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid ProductId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("productName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ProductName { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("vendorId", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid VendorId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPreInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPreUnInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPreUnInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPostInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customPostUnInstallScript", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomScriptDto CustomPostUnInstallScript { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("additionalArgument", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string AdditionalArgument { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("installLoggingPath", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string InstallLoggingPath { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("scopeTags", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> ScopeTags { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("source", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BinarySource Source { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("builtInUpdate", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BuiltInUpdate BuiltInUpdate { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("version", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Version { get; set; }
    }
}
