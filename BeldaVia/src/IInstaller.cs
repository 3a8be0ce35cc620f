using static evlaDex.Shared.Enums.ScriptRunnerEnums;
using evlaDex.Shared.Models;

namespace BeldaVia
{
    /// <summary>
    /// Returns an int result; isSystem marks a run as LocalSystem.
    /// </summary>
    internal interface IInstaller
    {
        /// <summary>
        /// Installs the application using the Install* tags.
        /// </summary>
        int Install(EngineMode workMode, AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment);
    }
}
