/*
 * Uninstall content choices; zero means the same content as the install.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMUninstallContentSetting
    {
        SameAsInstall = 0,
        NoneRequired = 1,
        Different = 2
    }
}
