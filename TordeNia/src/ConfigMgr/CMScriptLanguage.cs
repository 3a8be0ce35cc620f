/*
 * Script languages numbered implicitly from zero, with PowerShell as the default.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMScriptLanguage
    {
        PowerShell,
        VBScript,
        JavaScript
    }
}
