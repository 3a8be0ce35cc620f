using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace CyraTia
{
    /// <summary>
    /// A dependency relationship of an Intune app (Graph mobileApps/{id}/relationships).
    /// targetType tells whether the target is a child (the app depends on it) or a parent.
    /// </summary>
    public class MobileAppDependency
    {
        [JsonConverter(typeof(StringEnumConverter))]
        public enum targetTypeEnum
        {
            [EnumMember(Value = "child")]
            ChildOf,

            [EnumMember(Value = "parent")]
            ParentOf
        }

        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; } = "#microsoft.graph.mobileAppDependency";

        public string id { get; set; }

        public string targetId { get; set; }

        public string targetDisplayName { get; set; }

        public string targetDisplayVersion { get; set; }

        public string targetPublisher { get; set; }

        public targetTypeEnum targetType { get; set; }

        public string dependencyType { get; set; }

        public int dependentAppCount { get; set; }

        public int dependsOnAppCount { get; set; }
    }

    public class MobileAppDependencyCollection
    {
        [JsonProperty("value")]
        public List<MobileAppDependency> Items { get; set; } = new List<MobileAppDependency>();

        public List<MobileAppDependency> ListByTargetType(MobileAppDependency.targetTypeEnum targetType)
        {
            return Items.Where(item => item.targetType == targetType).ToList();
        }
    }
}
