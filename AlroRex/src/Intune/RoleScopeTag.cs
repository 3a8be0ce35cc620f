using System.Collections.Generic;
using Newtonsoft.Json;

namespace CyraTia
{
    /// <summary>
    /// An Intune role scope tag (Graph deviceManagement/roleScopeTags).
    /// </summary>
    public class RoleScopeTag
    {
        public string id { get; set; }

        public string displayName { get; set; }

        public string description { get; set; }

        public bool isBuiltIn { get; set; }

        public override string ToString()
        {
            return displayName;
        }
    }

    /// <summary>
    /// A page of role scope tags; NextLink is null on the last page.
    /// </summary>
    public class RoleScopeTagCollection
    {
        [JsonProperty("value")]
        public List<RoleScopeTag> Items { get; set; } = new List<RoleScopeTag>();

        [JsonProperty("@odata.nextLink")]
        public string NextLink { get; set; }
    }
}
