namespace AlroRex.Cloud.Api.Settings
{

    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class CheckCustomerMspLicensesDto
    {
        [Newtonsoft.Json.JsonProperty("customerIds", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> CustomerIds { get; set; }
    }
}
