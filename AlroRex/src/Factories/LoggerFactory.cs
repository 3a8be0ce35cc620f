/*
 * Hands out named VelverenLogger instances by looking up a Func<string, VelverenLogger> in the
 * service provider given to the constructor. The constructor passes the factory to four static
 * components through ConfigureLogger, then fills six static library log hooks with five delegates
 * each. At log time, a library call on a hook runs its delegate, which calls CreateInstance with
 * the hook's name, asks _serviceProvider for the registered Func, and forwards the message to the
 * matching Log method of the logger it returns. The static hooks are the state shared with library
 * code, and no message reaches a logger until the Func is registered.
 */
using AlroRex.Certificate;
using AlroRex.Crypto;
using velveren.Logger;
using System;
using velveren.Logger.Extensions;

namespace AlroRex.Factories
{
    /// <summary>
    /// Creating this factory also installs it as the logger source for several static components,
    /// so it must be built before they log.
    /// </summary>
    public class LoggerFactory : ParameterizedFactory<VelverenLogger, string>, ILoggerFactory {
        /// <summary>
        /// C# runs the base constructor before this body, so serviceProvider has already reached
        /// the base when this instance is passed out below.
        /// </summary>
        public LoggerFactory(IServiceProvider serviceProvider) : base(serviceProvider) {
            // The same instance, typed as ILoggerFactory, goes to four separate components; each
            // ConfigureLogger call is independent of the others.
            Settings.CoreSettings.ConfigureLogger(this);
            CertManager.ConfigureLogger(this);
            FileSigner.ConfigureLogger(this);
            VelverenSecurity.ConfigureLogger(this);
            // Routes each library's static log hooks to a logger named after that hook class, e.g.
            // "SqlLog".
            ConfigureAmbientLogs();
        }

        private void ConfigureAmbientLogs()
        {
            // Each tuple holds five setters, for exception, debug, information, warning and error,
            // in the order WireAmbient expects them.
            var models = ((System.Action<System.Action<string, System.Exception>>)(d => TordeNia.ModelsLog.Exception = d), (System.Action<System.Action<string>>)(d => TordeNia.ModelsLog.Debug = d), (System.Action<System.Action<string>>)(d => TordeNia.ModelsLog.Information = d), (System.Action<System.Action<string>>)(d => TordeNia.ModelsLog.Warning = d), (System.Action<System.Action<string>>)(d => TordeNia.ModelsLog.Error = d));
                // The name string becomes the param of CreateInstance, so a ModelsLog debug
                // message ends up as func("ModelsLog") followed by LogDebug on the result.
                WireAmbient("ModelsLog", models.Item1, models.Item2, models.Item3, models.Item4, models.Item5);

            var fileSystem = ((System.Action<System.Action<string, System.Exception>>)(d => CylaTra.FileSystemLog.Exception = d), (System.Action<System.Action<string>>)(d => CylaTra.FileSystemLog.Debug = d), (System.Action<System.Action<string>>)(d => CylaTra.FileSystemLog.Information = d), (System.Action<System.Action<string>>)(d => CylaTra.FileSystemLog.Warning = d), (System.Action<System.Action<string>>)(d => CylaTra.FileSystemLog.Error = d));
                WireAmbient("FileSystemLog", fileSystem.Item1, fileSystem.Item2, fileSystem.Item3, fileSystem.Item4, fileSystem.Item5);

            var sql = ((System.Action<System.Action<string, System.Exception>>)(d => TorvaDex.SqlLog.Exception = d), (System.Action<System.Action<string>>)(d => TorvaDex.SqlLog.Debug = d), (System.Action<System.Action<string>>)(d => TorvaDex.SqlLog.Information = d), (System.Action<System.Action<string>>)(d => TorvaDex.SqlLog.Warning = d), (System.Action<System.Action<string>>)(d => TorvaDex.SqlLog.Error = d));
                WireAmbient("SqlLog", sql.Item1, sql.Item2, sql.Item3, sql.Item4, sql.Item5);

            var msiReader = ((System.Action<System.Action<string, System.Exception>>)(d => MsiReader.MsiReaderLog.Exception = d), (System.Action<System.Action<string>>)(d => MsiReader.MsiReaderLog.Debug = d), (System.Action<System.Action<string>>)(d => MsiReader.MsiReaderLog.Information = d), (System.Action<System.Action<string>>)(d => MsiReader.MsiReaderLog.Warning = d), (System.Action<System.Action<string>>)(d => MsiReader.MsiReaderLog.Error = d));
                WireAmbient("MsiReaderLog", msiReader.Item1, msiReader.Item2, msiReader.Item3, msiReader.Item4, msiReader.Item5);

            var depProviders = ((System.Action<System.Action<string, System.Exception>>)(d => TallaLin.DependencyProvidersLog.Exception = d), (System.Action<System.Action<string>>)(d => TallaLin.DependencyProvidersLog.Debug = d), (System.Action<System.Action<string>>)(d => TallaLin.DependencyProvidersLog.Information = d), (System.Action<System.Action<string>>)(d => TallaLin.DependencyProvidersLog.Warning = d), (System.Action<System.Action<string>>)(d => TallaLin.DependencyProvidersLog.Error = d));
                WireAmbient("DependencyProvidersLog", depProviders.Item1, depProviders.Item2, depProviders.Item3, depProviders.Item4, depProviders.Item5);

            var controls = ((System.Action<System.Action<string, System.Exception>>)(d => SoltaTo.ControlsLog.Exception = d), (System.Action<System.Action<string>>)(d => SoltaTo.ControlsLog.Debug = d), (System.Action<System.Action<string>>)(d => SoltaTo.ControlsLog.Information = d), (System.Action<System.Action<string>>)(d => SoltaTo.ControlsLog.Warning = d), (System.Action<System.Action<string>>)(d => SoltaTo.ControlsLog.Error = d));
                // The last of six hooks; a new hook needs its own five-setter tuple and a
                // WireAmbient call whose name matches the logger it should reach.
                WireAmbient("ControlsLog", controls.Item1, controls.Item2, controls.Item3, controls.Item4, controls.Item5);
        }

        /// <summary>
        /// Each installed delegate resolves a logger on every call instead of capturing one, so it
        /// follows whatever the container provides at that moment.
        /// </summary>
        private void WireAmbient(string name, Action<Action<string, Exception>> setException,
                                 Action<Action<string>> setDebug, Action<Action<string>> setInformation,
                                 Action<Action<string>> setWarning, Action<Action<string>> setError)
        {
            // The exception setter gets the only two-argument delegate, which passes both the text
            // and the exception object on to LogException.
            setException(delegate (string text, Exception ex)
                {
                    // A trace: a SqlLog exception hook called with ("query failed", ex) runs
                    // CreateInstance("SqlLog"), then LogException("query failed", ex) on the
                    // returned logger.
                    VelverenLogger velverenLogger = CreateInstance(name);
                    // With no logger registered, the message is dropped silently rather than
                    // throwing inside library code.
                    if (velverenLogger == null) {
                    return;
                    }

                        velverenLogger.LogException(text, ex);
                });

            // The debug, information, warning and error delegates share one shape and differ only
            // in which Log method they call.
            setDebug(delegate (string msg)
            {
                    // The name is captured from the enclosing WireAmbient call, so each of the six
                    // hooks keeps its own name across all five of its delegates.
                    VelverenLogger velverenLogger = CreateInstance(name);
                    if (velverenLogger == null) {
                    return;
                    }

                        velverenLogger.LogDebug(msg);
                });

            setInformation(delegate (string msg)
            {
                    VelverenLogger velverenLogger = CreateInstance(name);
                    if (velverenLogger == null) {
                    return;
                    }

                        velverenLogger.LogInformation(msg);
                });

            setWarning(delegate (string msg)
            {
                    VelverenLogger velverenLogger = CreateInstance(name);
                    if (velverenLogger == null) {
                    return;
                    }

                        velverenLogger.LogWarning(msg);
                });

            setError(delegate (string msg)
            {
                    VelverenLogger velverenLogger = CreateInstance(name);
                    if (velverenLogger == null) {
                    return;
                    }

                        velverenLogger.LogError(msg);
                });
        }

        /// <summary>
        /// Returns null when no Func&lt;string, VelverenLogger&gt; is registered, so callers must
        /// handle a null logger.
        /// </summary>
        public override VelverenLogger CreateInstance(string param) {
            // The is-pattern fails both when GetService returns null and when the service it
            // returns is not exactly this delegate type; either case falls through to the null
            // return.
            if (_serviceProvider.GetService(typeof(Func<string, VelverenLogger>)) is Func<string, VelverenLogger> func) {
                // The registered Func may itself return null, which every ambient delegate also
                // handles by returning without logging.
                return func(param);
            }

            // Every ambient delegate checks for this null before logging.
            return null;
        }
    }
}
