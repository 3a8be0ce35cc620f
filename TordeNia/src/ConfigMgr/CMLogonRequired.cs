/*
 * Logon requirement: zero means other, one means a logon is required.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMLogonRequired
    {
        Other = 0,
        LogonRequired = 1
    }
}
