/*
 * Defines an installer that runs one install pass from the engine mode, settings, arguments and
 * the system and Intune flags, returning an integer.
 */
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using BeldaVia.Services.Implementations.FileLauncher;

namespace BeldaVia
{
    internal interface IInstaller
    {
        int Install(ScriptRunnerEnums.EngineMode workMode, AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment);
    }
}
