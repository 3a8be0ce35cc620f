using System.Net.Http;

namespace AlroRex.Cloud.Api.Users
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public partial class CustomerDTO 
    {
        [Newtonsoft.Json.JsonPropertyAttribute("approvedEmailDomain", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ApprovedEmailDomain { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("billingInfo", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public BillingInfo BillingInfo { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customerLicense", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomerLicense CustomerLicense { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customerName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CustomerName { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("customerType", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CustomerType CustomerType { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("licenseId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string LicenseId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("recordId", Required = Newtonsoft.Json.Required.Always, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int RecordId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("tzIdentifier", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string TzIdentifier { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("countryCode", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string CountryCode { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("allowCustomerSupport", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool? AllowCustomerSupport { get; set; }
    }
}
