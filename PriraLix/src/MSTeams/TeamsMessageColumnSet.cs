/*
 * Column set for card bodies: sets the ColumnSet type tag and carries its columns and an optional
 * container style written as an enum name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams
{
    public class TeamsMessageColumnSet : TeamsMessageSetContainer
    {
        public TeamsMessageColumnSet()
        {
            Type = "ColumnSet";
        }

        [JsonProperty(PropertyName = "columns", NullValueHandling = NullValueHandling.Ignore)]
        public Column[] Columns { get; set; }

        [JsonProperty(PropertyName = "style", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ContainerStyle? ElementStyle { get; set; }
    }
}
