using PelbeFen;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
    /// <summary>
    /// Equality covers every detection field plus the odata type; check32BitOn64System is compared
    /// twice.
    /// </summary>
    public class RegistryDetectionRule : DetectionRule
    {
        public RegistryDetectionRule()
        {
            this.odatatype = "#microsoft.graph.win32LobAppRegistryDetection";
        }
        /// <summary>
        /// Include makes sure default enum values and false are still written instead of being left
        /// out.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Enums.Win32LobAppDetectionOperator @operator { get; set; }
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public bool check32BitOn64System { get; set; }
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Enums.Win32LobAppRegistryDetectionType detectionType { get; set; }
        /// <summary>
        /// The detection value is kept as a string whatever the detectionType is.
        /// </summary>
        public string detectionValue { get; set; }
        public string keyPath { get; set; }
        public string valueName { get; set; }


        // override object.Equals
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            RegistryDetectionRule p = obj as RegistryDetectionRule;
            if ((object)p == null)
            {
                return false;
            }

            // Return true if the fields match:
            return (this.check32BitOn64System == p.check32BitOn64System)
                && (this.detectionValue == p.detectionValue)
                && (this.odatatype == p.odatatype)
                && (this.keyPath == p.keyPath)
                && (this.valueName == p.valueName)
                && (this.check32BitOn64System == p.check32BitOn64System)
                && (this.detectionType == p.detectionType)
                && (this.@operator == p.@operator);
        }

        /// <summary>
        /// This hash comes from the base type, not from the fields used in Equals.
        /// </summary>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
