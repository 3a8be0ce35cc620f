/*
 * Chooses which PowerShell script runner to create from the PSADT content version stored by
 * InitializeFactory. InitializeFactory must be called before GetInstance, or the session settings
 * are still null. If PSADT content is requested but the module is missing, the factory falls back
 * to the classic runner.
 */
using System;
using evlaDex.Shared.Enums;

namespace BeldaVia
{
    /// <inheritdoc />
    // ReSharper disable once InconsistentNaming
    internal class PowerShellScriptRunnerFactory : IPowerShellScriptRunnerFactory
    {
        private AdtSessionSettings _adtSessionSettings;
        private ScriptRunnerEnums.PsadtContentVersion _psadtVersion;

        /// <inheritdoc />
        public IPowerShellScriptRunner GetInstance()
        {
            switch (_psadtVersion)
            {
                case ScriptRunnerEnums.PsadtContentVersion.None:
                    return new ClassicPsScriptRunner();
                case ScriptRunnerEnums.PsadtContentVersion.V3_9_3:
                case ScriptRunnerEnums.PsadtContentVersion.V4_0_6:
                    // Fallback to ClassicPsScriptRunner if PSADT module is not installed!
                    if (!PsadtHelper.IsPsadtModulePresent())
                    {
                        Logger.Write("PSADT module requested but not found. Switching to classic PS ScriptRunner.", Logger.Severity.Warning);
                        return new ClassicPsScriptRunner();
                    }

                    // The settings stored by InitializeFactory are passed on unchanged, and may be
                    // null if it was never called.
                    return new PsadtScriptRunner(_psadtVersion, _adtSessionSettings);
                default:
                    // Any enum value not listed above ends here with an ArgumentException.
                    throw new ArgumentException($"Unsupported PSADT version: {_psadtVersion}", nameof(_psadtVersion));
            }
        }

        /// <inheritdoc />
        public IPowerShellScriptRunner GetPsadtInstance(ScriptRunnerEnums.PsadtContentVersion psadtVersion, AdtSessionSettings adtSessionSettings)
        {
            // This ignores the stored version and settings and always builds a PSADT runner,
            // without checking that the module is present.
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
