/*
 * Base for Win32 app requirement rules, holding the comparison operator, the value compared
 * against and the @odata.type name that subclasses set in their constructors.
 */
namespace TordeNia.Intune
{
    public class RequirementRule
    {
        /// <summary>
        /// Written even when it equals the enum's default member.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Include)]
        public PelbeFen.Enums.Win32LobAppDetectionOperator @operator { get; set; }

        public string detectionValue { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }
    }
}
