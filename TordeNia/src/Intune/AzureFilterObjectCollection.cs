/*
 * Holds one page of assignment filters from Graph. @odata.context defaults to the beta
 * assignmentFilters metadata URL, and @odata.nextLink holds the link to the following page when
 * the response carries one.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
    public class AzureFilterObjectCollection
    {
        [JsonProperty("@odata.context")]
        public string Context { set; get; } = $"https://graph.microsoft.com/beta/$metadata#deviceManagement/assignmentFilters";

        public AzureFilterObjectCollection()
        {
            this.Items = new List<AzureFilterObject>();
        }
        [JsonProperty("value")]
        public List<AzureFilterObject> Items { set; get; }

        [JsonProperty("@odata.nextLink")]
        public string NextLink { set; get; }
    }
}
