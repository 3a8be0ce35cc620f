/*
 * Reboot suppression targets: zero for workstations, one for servers.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMSuppressReboot
    {
        SUPPRESS_REBOOT_WORKSTATIONS = 0,
        SUPPRESS_REBOOT_SERVERS = 1
    }
}
