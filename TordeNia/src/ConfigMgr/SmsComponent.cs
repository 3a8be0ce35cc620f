/*
 * Holds one component's name, type, accepted controls and the server and site it belongs to; the
 * constructor copies each argument unchanged, and the setters allow later changes.
 */
using PelbeFen;

namespace TordeNia.ConfigMgr
{
    public class SmsComponent
    {
        public SmsComponent(string name, Enums.SmsComponentType type, uint controlsAccepted, string serverName, string siteCode)
        {
            ComponentName = name;
            ComponentType = type;
            ControlsAccepted = controlsAccepted;
            ServerName = serverName;
            SiteCode = siteCode;
        }

        public string ComponentName { get; set; }
        public Enums.SmsComponentType ComponentType { get; set; }
        public uint ControlsAccepted { get; set; }
        public string ServerName { get; set; }
        public string SiteCode { get; set; }
    }
}
