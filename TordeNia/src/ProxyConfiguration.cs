/*
 * Holds a proxy method, address, port and credentials as plain settable values, without
 * validation.
 */
using static PelbeFen.Enums;

namespace TordeNia
{
    public class ProxyConfiguration
    {
        public ProxyMethods ProxyMethod { get; set; }
        public string ProxyUrl { get; set; }
        public int ProxyPort { get; set; }
        public string ProxyLogin { get; set; }
        public string ProxyPassword { get; set; }
    }
}
