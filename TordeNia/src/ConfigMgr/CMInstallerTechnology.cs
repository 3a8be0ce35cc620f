/*
 * Installer technologies; MSI is zero and therefore the default value.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMInstallerTechnology
    {
        MSI = 0,
        Script = 1
    }
}
