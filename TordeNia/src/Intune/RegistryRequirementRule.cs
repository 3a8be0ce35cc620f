/*
 * Registry requirement for a Win32 app. It sets the registry requirement type name and adds key
 * path, value name, a 32-bit view flag and a detection type to the base operator and detection
 * value.
 */
namespace TordeNia.Intune
{
    public class RegistryRequirementRule : RequirementRule
    {
        public RegistryRequirementRule()
        {
            odatatype = "#microsoft.graph.win32LobAppRegistryRequirement";
        }

        /// <summary>
        /// Include writes the flag even when false, overriding any serializer-wide setting that
        /// drops defaults.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Include)]
        public bool check32BitOn64System { get; set; }

        [Newtonsoft.Json.JsonProperty(DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Include)]
        public PelbeFen.Enums.Win32LobAppRegistryDetectionType detectionType { get; set; }

        public string keyPath { get; set; }

        public string valueName { get; set; }

        /// <summary>
        /// Anything not a RegistryRequirementRule compares unequal, including a plain
        /// RequirementRule with the same base fields. Because odatatype is part of the match, two
        /// rules differing only in type name are also unequal.
        /// </summary>
        public override bool Equals(System.Object obj)
        {
            // If parameter is null return false.
            if (obj == null)
            {
                return false;
            }

            // If parameter cannot be cast to RegistryRequirementRule return false.
            if (!(obj is RegistryRequirementRule p))
            {
                return false;
            }

            // Return true if the fields match:
            return (check32BitOn64System == p.check32BitOn64System) && (detectionValue == p.detectionValue) && (odatatype == p.odatatype) && (keyPath == p.keyPath) && (valueName == p.valueName) && (check32BitOn64System == p.check32BitOn64System) && (detectionType == p.detectionType) && (@operator == p.@operator);
        }

        public override int GetHashCode() => base.GetHashCode();
    }
}
