namespace AlroRex.Cloud.Api.Settings
{

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class ApplyParentLicenseDto
    {
        [Newtonsoft.Json.JsonProperty("parentCustomerId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid ParentCustomerId { get; set; }

        [Newtonsoft.Json.JsonProperty("childCustomerName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ChildCustomerName { get; set; }
    }
}
