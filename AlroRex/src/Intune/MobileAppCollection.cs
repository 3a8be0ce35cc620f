using System.Collections.Generic;
using Newtonsoft.Json;
using TordeNia.Intune;

namespace CyraTia
{
    /// <summary>
    /// A page of Intune apps (Graph deviceAppManagement/mobileApps); NextLink is null on the last page.
    /// </summary>
    public class MobileAppCollection
    {
        [JsonProperty("value")]
        public List<Win32LoBApp> Items { get; set; } = new List<Win32LoBApp>();

        [JsonProperty("@odata.nextLink")]
        public string NextLink { get; set; }
    }
}
