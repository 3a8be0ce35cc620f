/*
 * Models a service principal directory object with app name, app id, publisher and principal type.
 * ToString prefixes the display name with Service:, and @odata.type defaults to
 * #microsoft.graph.servicePrincipal.
 */
using Newtonsoft.Json;

namespace TordeNia.Intune
{
    public class AzureServiceAccount : AzureDirectoryObject
    {
        public bool? accountEnabled { get; set; }
        public string appDisplayName { get; set; }
        public string appId { get; set; }
        public string publisherName { get; set; }
        public string servicePrincipalType { get; set; }

        public override string ToString()
        {
            return "Service:" + this.displayName;
        }

        [JsonProperty("@odata.type")]
        public string odatatype { get; set; } = "#microsoft.graph.servicePrincipal";
    }
}
