using evlaDex.Shared.Enums;
using System;

namespace BeldaVia
{
    /// <summary>
    /// Factory class for creating instances of <see cref="IPowerShellScriptRunner"/>.
    /// </summary>
    /// <remarks>
    /// The instances returned by <see cref="GetInstance"/> will internally depend on the PSADT content version set in <see cref="InitializeFactory"/>.
    /// </remarks>
    /// <seealso cref="IPowerShellScriptRunner"/>
    internal class PowerShellScriptRunnerFactory : IPowerShellScriptRunnerFactory
    {
        private AdtSessionSettings _adtSessionSettings;
        private ScriptRunnerEnums.PsadtContentVersion _psadtVersion;

        /// <inheritdoc />
        public IPowerShellScriptRunner GetInstance()
        {
            // Checks the value of _psadtVersion to determine the type of instance to create and return.
            switch (_psadtVersion)
            {
                case ScriptRunnerEnums.PsadtContentVersion.None:
                    return new ClassicPsScriptRunner();

                case ScriptRunnerEnums.PsadtContentVersion.PsadtV3:
                case ScriptRunnerEnums.PsadtContentVersion.PsadtV4:

                    // Falls back to the ClassicPsScriptRunner instance when the PSADT module is missing.
                    if (!PsadtHelper.IsPsadtModulePresent())
                    {
                        Logger.Write("PSADT module requested but not found. Switching to classic PS ScriptRunner.", Logger.Severity.Warning);
                        return new ClassicPsScriptRunner();
                    }
                    else
                    {
                        // Returns PsadtScriptRunner using the specified PSADT version
                        return new PsadtScriptRunner(_psadtVersion, _adtSessionSettings);
                    }

                default:
                    // Any other content version value is rejected.
                    throw new ArgumentException($"Unsupported PSADT version: {_psadtVersion}", nameof(_psadtVersion));
            }
        }

        /// <inheritdoc />
        public IPowerShellScriptRunner GetPsadtInstance(ScriptRunnerEnums.PsadtContentVersion psadtVersion, AdtSessionSettings adtSessionSettings)
        {
            // Skips the module check and ignores the settings stored by InitializeFactory.
            return new PsadtScriptRunner(psadtVersion, adtSessionSettings);
        }

        /// <inheritdoc />
        public void InitializeFactory(ScriptRunnerEnums.PsadtContentVersion psadtVersion, AdtSessionSettings adtSessionSettings)
        {
            _psadtVersion = psadtVersion;
            _adtSessionSettings = adtSessionSettings;
        }
    }
}
