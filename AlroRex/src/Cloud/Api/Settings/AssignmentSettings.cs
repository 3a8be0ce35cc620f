namespace AlroRex.Cloud.Api.Settings
{

    /// <summary>The configuration for assigning Win32LobApp.</summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class AssignmentSettings
    {

        [Newtonsoft.Json.JsonProperty("deliveryOptimizationPriority", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public Win32LobAppDeliveryOptimizationPriority DeliveryOptimizationPriority { get; set; }

        [Newtonsoft.Json.JsonProperty("notifications", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public Win32LobAppNotification Notifications { get; set; }

        [Newtonsoft.Json.JsonProperty("restartSettings", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RestartSettings RestartSettings { get; set; }

        [Newtonsoft.Json.JsonProperty("installTimeSettings", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public InstallTimeSettings InstallTimeSettings { get; set; }
    }
}
