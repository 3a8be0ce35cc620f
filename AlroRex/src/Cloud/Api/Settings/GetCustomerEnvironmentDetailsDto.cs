namespace AlroRex.Cloud.Api.Settings
{
    using System = global::System;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class GetCustomerEnvironmentDetailsDto
    {
        [Newtonsoft.Json.JsonPropertyAttribute("displayName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string DisplayName { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("environmentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid EnvironmentId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("connectionId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ConnectionId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("connectionType", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public ConnectionType? ConnectionType { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("devicesCount", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        [System.Obsolete]
        public long? DevicesCount { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("usersCount", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public long? UsersCount { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("licenseId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        [System.Obsolete]
        public string LicenseId { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("licenseExpirationDate", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        [System.Obsolete]
        public System.DateTimeOffset? LicenseExpirationDate { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("licenseSubscriptionLevel", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        [System.Obsolete]
        public CustomerLicense? LicenseSubscriptionLevel { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("license", Required = Newtonsoft.Json.Required.AllowNull)]
        public License License { get; set; }

        [Newtonsoft.Json.JsonPropertyAttribute("deviceCountPerOs", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public DeviceCountPerOs DeviceCountPerOs { get; set; }
    }
}
