using System;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
    #pragma warning disable // Disable all warnings

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class VerifyWinGetInstallerRequest
    {
        [Newtonsoft.Json.JsonProperty("packageName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string PackageName { get; set; }

        [Newtonsoft.Json.JsonProperty("vendorName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string VendorName { get; set; }

        [Newtonsoft.Json.JsonProperty("architecture", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public Architecture Architecture { get; set; }

        [Newtonsoft.Json.JsonProperty("scope", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public Scope Scope { get; set; }

        [Newtonsoft.Json.JsonProperty("installerLocale", Required = Newtonsoft.Json.Required.AllowNull)]
        public string InstallerLocale { get; set; }

        [Newtonsoft.Json.JsonProperty("installerSha256", Required = Newtonsoft.Json.Required.AllowNull)]
        public string InstallerSha256 { get; set; }

        [Newtonsoft.Json.JsonProperty("installerType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public WinGetInstallerType InstallerType { get; set; }

    }

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class VerifyWinGetInstallerResponseV2
    {
        [Newtonsoft.Json.JsonProperty("installerSha256", Required = Newtonsoft.Json.Required.AllowNull)]
        public string InstallerSha256 { get; set; }

        [Newtonsoft.Json.JsonProperty("installerType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public WinGetInstallerType InstallerType { get; set; }

        [Newtonsoft.Json.JsonProperty("productId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? ProductId { get; set; }

        [Newtonsoft.Json.JsonProperty("categoryId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? CategoryId { get; set; }

        [Newtonsoft.Json.JsonProperty("updateId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? UpdateId { get; set; }

    }
}
