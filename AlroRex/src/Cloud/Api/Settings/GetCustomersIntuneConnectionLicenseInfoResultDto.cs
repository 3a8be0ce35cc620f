namespace AlroRex.Cloud.Api.Settings
{
    using System = global::System;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class GetCustomersIntuneConnectionLicenseInfoResultDto
    {
        [Newtonsoft.Json.JsonPropertyAttribute("customersConnectionAndLicenseInfo", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Collections.Generic.IDictionary<string, System.Collections.Generic.ICollection<ConnectionLicenseInfo>> CustomersConnectionAndLicenseInfo { get; set; }
    }
}
