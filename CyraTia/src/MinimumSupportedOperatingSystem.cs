using Newtonsoft.Json;

namespace CyraTia
{
    /// <summary>
    /// https://graph.microsoft.io/en-us/docs/api-reference/beta/resources/mobileapp
    /// Minimum Supported Operating System. Contains properties for the minimum operating system required for the mobile app.
    /// </summary>

        public class MinimumSupportedOperatingSystem
        {
            /// <summary>
            /// Every version flag starts false, so a caller must set at least one to state a
            /// minimum.
            /// </summary>
            public MinimumSupportedOperatingSystem()
            {
                odatatype = "#microsoft.graph.windowsMinimumOperatingSystem";
            }

            [JsonProperty(PropertyName = "@odata.type")]
            public string odatatype { get; set; } // "microsoft.graph.windowsMinimumOperatingSystem"
            /// <summary>
            /// Each flag names one Windows release; the JSON key equals the property name.
            /// </summary>
            public bool v8_0 { get; set; }
            public bool v8_1 { get; set; }
            public bool v10_0 { get; set; }
            public bool v10_1607 { get; set; }
            public bool v10_1703 { get; set; }
            public bool v10_1709 { get; set; }
            public bool v10_1803 { get; set; }
            public bool v10_1809 { get; set; }
            public bool v10_1903 { get; set; }
        }
}
