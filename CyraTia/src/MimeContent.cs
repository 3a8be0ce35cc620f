/*
 * Pairs a MIME type string with raw bytes, which Json.NET writes as base64.
 */
namespace CyraTia
{
    public class MimeContent
    {
        public string type { get; set; }
        public byte[] value { get; set; }//byte[] --> convert.tobase64(bytearray)
    }
}
