/*
 * Holds the fields every batch response item shares: its request id, its HTTP status, and the
 * OData version and content type headers.
 */
using Newtonsoft.Json;

namespace TordeNia.Intune;
public class GraphResponseBase
{
    public int id { get; set; }
    public int status { get; set; }
    public headersType? headers { get; set; }

    public class headersType
    {
        [JsonProperty(PropertyName = "OData-Version")]
        public string version { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "Content-Type")]
        public string contentType { get; set; } = string.Empty;
    }
}
