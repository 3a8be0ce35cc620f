/*
 * Creates PowerShell script runners. They are either plain runners after the factory is
 * initialized, or PSADT runners built from a content version and session settings.
 */
using static evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace BeldaVia
{
    public interface IPowerShellScriptRunnerFactory
    {
        void InitializeFactory(PsadtContentVersion psadtVersion, AdtSessionSettings adtSessionSettings);
        IPowerShellScriptRunner GetInstance();
        IPowerShellScriptRunner GetPsadtInstance(PsadtContentVersion psadtVersion, AdtSessionSettings adtSessionSettings);
    }
}
