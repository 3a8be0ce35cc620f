namespace AlroRex.Cloud.Api.Settings
{

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class ApplyTrialSubLicenseDto 
    {
        [Newtonsoft.Json.JsonProperty("environmentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid EnvironmentId { get; set; }

        [Newtonsoft.Json.JsonProperty("licenseSubType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        
        public EnvironmentLicenseSubType LicenseSubType { get; set; }
        
        [Newtonsoft.Json.JsonProperty("devicesCount", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DevicesCount { get; set; }

    }
}
