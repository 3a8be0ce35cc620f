/*
 * Pairs a content type with raw bytes, which Json.NET writes as a base64 string.
 */
using Newtonsoft.Json.Converters;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
    public class MimeContent
    {
        public string type { get; set; }
        public byte[] value { get; set; }
    }
}
