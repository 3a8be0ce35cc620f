using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.ServiceProcess;
using System.Windows;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Win32;
using AlroRex;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Diagnostics;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using SelviNo;
using static PelbeFen.Enums;
using CalteVan.DI;
using CalteVan.Services;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace TalroTia
{
    /// <summary>
    /// Main entry point class for the application
    /// </summary>
    static class Program
    {
        private static System.Threading.Mutex _singleInstanceMutex;
        private static IMessageDialogService _messageDialogService;

        // File name of the local service executable. Used only to decide whether the machine has the
        // service installed (but possibly stopped) versus no service at all.
        private const string ServiceExeName = "RallaTix-Service.exe";

        // Registry sub-key under HKLM that holds an explicit remote-connection configuration, where
        // RemoteConnectionSettings keeps it for the Config API clients. IsUiOnlyMode() treats a
        // saved ConfigApiHostname under it as a remote connection, which routes every probe to
        // that endpoint.
        private const string RemoteConnectionSubKey = @"SOFTWARE\RallaTix Publishing Service\RemoteConnection";

        /// <summary>
        /// Maximum time to wait for a still-starting local service before giving up.
        /// </summary>
        internal static readonly TimeSpan LocalServiceStartupWaitCeiling = TimeSpan.FromSeconds(45);

        /// <summary>
        /// Interval between Config API probes while waiting for a local service to start.
        /// </summary>
        internal static readonly TimeSpan LocalServiceStartupPollInterval = TimeSpan.FromSeconds(1.5);

        /// <summary>
        /// Application entry point.
        /// </summary>
        [STAThread]
        static void Main()
        {
            try
            {
                System.Windows.Forms.Application.EnableVisualStyles();
                System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);

                IHost host;
                using (StartupTimer.Measure(null, "UI.BuildHost"))
                {
                    host = CreateHostBuilder().Build();
                }
                var startupLogger = StartupTimer.TryCreateLogger(host.Services.GetService<ILoggerFactory>());

                // Non-interactive headless trigger: requests an immediate sync from the service
                // via the Config API, then exits without ever showing any UI, for example:
                // RallaTix-Settings.exe syncnow
                if (HasSyncNowSwitch(Environment.GetCommandLineArgs()))
                {
                    // The host is built but never started on this path, and RunSyncNowAndExit
                    // disposes it before the exit code is returned. That code is 0 when the run is
                    // accepted and 1 otherwise.
                    Environment.Exit(RunSyncNowAndExit(host));
                    return;
                }

                // The WPF bootstrapper is initialized after the headless check, so the syncnow
                // path never touches WPF.
                var wpfBootstrapper = host.Services.GetRequiredService<IWpfBootstrapper>();

                using (StartupTimer.Measure(startupLogger, "UI.WpfBootstrapper.EnsureInitialized"))
                {
                    wpfBootstrapper.EnsureInitialized();
                }

                _messageDialogService = host.Services.GetRequiredService<IMessageDialogService>();

                // The current Application is captured after the bootstrapper has run, because it
                // is needed later for shutdown and Run.
                Application app = Application.Current;

                var subFormFactory = host.Services.GetRequiredService<ISubFormFactory>();

                // Config API probe. A local service may still be coming up at logon, so in local
                // mode the probe is retried every LocalServiceStartupPollInterval for up to
                // LocalServiceStartupWaitCeiling before giving up. UI-only mode offers the remote
                // connection settings immediately.
                var remoteUiProxyFactory = host.Services.GetService<IRemoteUiProxyFactory>();
                var probeLogger = host.Services.GetService<ILoggerFactory>()?.CreateInstance("ConfigApiProbe");

                Stopwatch configProbeStopWatch = Stopwatch.StartNew();
                // Each pass re-reads the registry through IsUiOnlyMode. A remote connection saved
                // in the dialog below is therefore picked up by the next probe, and the loop
                // repeats until a probe succeeds or the admin declines.
                while (!IsConfigApiServiceRunning(remoteUiProxyFactory, probeLogger))
                {
                    if (!IsUiOnlyMode())
                    {
                        probeLogger?.LogInformation(
                            "Config API not reachable on first probe; waiting up to "
                            + string.Format("{0:0}s for a still-starting local ", LocalServiceStartupWaitCeiling.TotalSeconds)
                            + string.Format("service (polling every {0:0.#}s).", LocalServiceStartupPollInterval.TotalSeconds));

                        // The outer condition has just failed one probe and WaitForServiceStartup
                        // probes again at once, so the first two probes run back to back. With the
                        // 45 s ceiling and 1.5 s interval there are up to 30 sleeps and 31 probes
                        // in the helper. Elapsed time counts sleeps only, and each probe may block
                        // for up to its 15 s request timeout, so wall-clock waiting can go well
                        // past 45 s.
                        if (WaitForServiceStartup(
                                () => IsConfigApiServiceRunning(remoteUiProxyFactory, probeLogger),
                                LocalServiceStartupWaitCeiling,
                                LocalServiceStartupPollInterval,
                                duration => System.Threading.Thread.Sleep(duration),
                                (attempt, elapsed) => probeLogger?.LogDebug(
                                    string.Format("Config API still not reachable after {0:0.#}s ", elapsed.TotalSeconds)
                                    + string.Format("(attempt {0}); retrying.", attempt))))
                        {
                            // The local service answered within the ceiling, so startup continues
                            // as if the first probe had succeeded.
                            break;
                        }

                        probeLogger?.LogError(
                            "Config API still not reachable after waiting "
                            + string.Format("{0:0}s; giving up.", LocalServiceStartupWaitCeiling.TotalSeconds));

                        _messageDialogService.ShowError(
                            "The RallaTix Config API service is not running or not accessible.\n\nPlease ensure the 'RallaTix Publishing Service' Windows service is started.\n\nApplication will now exit.",
                            "Config API Service Not Available");
                        Environment.Exit(1);
                        return;
                    }

                    // UI-only mode skips the startup wait. After the connection window closes, the
                    // loop probes again with whatever settings were saved.
                    if (!ShowRemoteServiceConnection(subFormFactory, false))
                    {
                        Environment.Exit(1);
                        return;
                    }
                }
                configProbeStopWatch.Stop();

                StartupTimer.Record(startupLogger, "UI.ConfigApiReachabilityProbe", configProbeStopWatch.ElapsedMilliseconds);

                using (StartupTimer.Measure(startupLogger, "UI.HostStartAsync"))
                {
                    // The host is started only after the heartbeat succeeds, so hosted services
                    // never run against an unreachable endpoint.
                    host.StartAsync().GetAwaiter().GetResult();
                }

                // Certificate pinning is configured before any authenticated Config API request.
                var certValidationManager = host.Services.GetRequiredService<ICertificateValidationManager>();

                using (StartupTimer.Measure(startupLogger, "UI.ConfigureCertPinning"))
                {
                    // This must run before TryVerifyAuthenticatedConnection issues the first
                    // authenticated request.
                    certValidationManager.ConfigureCertPinning();
                }

                // Validate an AUTHENTICATED Config API request before the first window paints, so
                // an HTTP 401 is reported as "Not Authorized" up front.
                Stopwatch authProbeStopWatch = Stopwatch.StartNew();
                bool unauthorized;
                // In UI-only mode a failure reopens the remote connection window and retries. The
                // unauthorized flag selects the dialog wording, and the loop runs until the check
                // passes or the admin declines.
                while (!TryVerifyAuthenticatedConnection(host, out unauthorized))
                {
                    if (!IsUiOnlyMode())
                    {
                        _messageDialogService.ShowError(
                            unauthorized
                                ? "The RallaTix Config API service rejected this account as unauthorized (HTTP 401).\n\nEnsure your Windows account is a member of the local administrators group or a RallaTix role group.\n\nApplication will now exit."
                                : "The RallaTix Config API service is not running or not accessible.\n\nPlease ensure the 'RallaTix Publishing Service' Windows service is started.\n\nApplication will now exit.",
                            unauthorized ? "Not Authorized" : "Config API Service Not Available");
                        Environment.Exit(1);
                        return;
                    }

                    if (!ShowRemoteServiceConnection(subFormFactory, unauthorized))
                    {
                        Environment.Exit(1);
                        return;
                    }
                }

                authProbeStopWatch.Stop();
                StartupTimer.Record(startupLogger, "UI.VerifyAuthenticatedConnection", authProbeStopWatch.ElapsedMilliseconds);

                Window mainWindow;
                try
                {
                    using (StartupTimer.Measure(startupLogger, "UI.CreateMainSettingsWindow"))
                    {
                        mainWindow = subFormFactory.CreateMainSettingsWindow();
                    }
                }
                catch (CalteVan.ViewModel.Settings.SettingsWindowAlreadyOpenException)
                {
                    // Another instance already holds the Settings window. Exit quietly with success.
                    Environment.Exit(0);
                    return;
                }
                catch (Exception ex)
                {
                    var loggerFactory = host.Services.GetService<ILoggerFactory>();
                    loggerFactory?.CreateInstance("Program")?.LogException(
                        "The settings window could not be created after the Config API connection was verified.",
                        ex);
                    _messageDialogService.ShowError(
                        "The settings window could not be opened due to an unexpected error.\n\nPlease check the log (RallaTix.log) for details.\n\nApplication will now exit.",
                        "Unable to Open Settings");
                    Environment.Exit(1);
                    return;
                }

                // Guarantee a clean, full process teardown when the Settings window closes.
                mainWindow.Closed += (s, e) => app.Shutdown();

                // Explicit lifetime: stop Application.Run() ONLY when the main Settings window closes,
                // never when the last auxiliary window closes on its own. Prevents a sub-window from
                // terminating the whole process.
                app.ShutdownMode = ShutdownMode.OnMainWindowClose;
                app.MainWindow = mainWindow;

                using (StartupTimer.Measure(startupLogger, "UI.MainWindow.Show"))
                {
                    mainWindow.Show();
                }

                StartupTimer.LogSummary(startupLogger, "Settings UI window shown");

                // This blocks until the main window closes and Shutdown is called.
                app.Run();

                // The shared token is cancelled so that background work observing it ends before
                // the host stops.
                var cts = host.Services.GetRequiredService<System.Threading.CancellationTokenSource>();

                if (!cts.IsCancellationRequested)
                {
                    cts.Cancel();
                }

                // Bounded host stop: StopAsync is asynchronous, so do NOT block on it unbounded (it
                // could hang on a stubborn hosted service). Only guard the wait, and dispose the host
                // either way.
                using (var stopCts = new System.Threading.CancellationTokenSource(TimeSpan.FromSeconds(5)))
                {
                    try
                    {
                        // Five seconds bound only the wait. After a timeout the host is still
                        // disposed below.
                        host.StopAsync(stopCts.Token).GetAwaiter().GetResult();
                    }
                    catch (OperationCanceledException)
                    {
                        // Timed out / cancelled stopping the host - fall through and dispose below.
                    }
                }

                host.Dispose();
            }
            finally
            {
                // Release the single-instance mutex ONCE, at the end of the whole process run.
                if (_singleInstanceMutex != null)
                {
                    // This runs only when a mutex was assigned, and the field is cleared
                    // afterwards so the mutex is released once.
                    _singleInstanceMutex.ReleaseMutex();
                    _singleInstanceMutex.Close();
                    _singleInstanceMutex = null;
                }
            }
        }

        /// <summary>
        /// Detects the headless <c>syncnow</c> command-line switch. Any argument may
        /// carry a leading '/' or '-'; the comparison is case-insensitive and tolerant of
        /// surrounding whitespace (e.g. <c>RallaTix-Settings.exe syncnow</c> and
        /// <c>RallaTix-Settings.exe -  SYNCNOW</c> both match).
        /// </summary>
        private static bool HasSyncNowSwitch(string[] commandLineArgs)
        {
            // A null array means no switch.
            if (commandLineArgs == null)
            {
                return false;
            }

            foreach (var arg in commandLineArgs)
            {
                if (string.IsNullOrWhiteSpace(arg))
                {
                    continue;
                }

                // Leading '/' and '-' are stripped before spaces are trimmed, so "--syncnow" and
                // "/-syncnow" also match. Index 0 is the executable path and never matches.
                var trimmed = arg.TrimStart('/', '-').Trim();
                if (trimmed.Equals("syncnow", StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Runs the headless sync trigger: asks the service for an immediate run via the
        /// <see cref="IServiceActionClient"/>, then disposes the host and returns 0 on success or
        /// 1 on failure. Never shows any UI.
        /// </summary>
        private static int RunSyncNowAndExit(IHost host)
        {
            var logger = host.Services.GetService<ILoggerFactory>()?.CreateInstance("Program");

            try
            {
                logger?.LogInformation("SyncNow switch detected. Requesting an immediate sync from the service via the Config API.");

                // Fail fast when the Config API (hosted by the service) is not running/reachable.
                if (!IsConfigApiServiceRunning(host.Services.GetService<IRemoteUiProxyFactory>(), logger))
                {
                    logger?.LogWarning("SyncNow aborted: the RallaTix Config API service is not running or not reachable. Ensure the 'RallaTix Publishing Service' is started.");
                    return 1;
                }

                var serviceActionClient = host.Services.GetRequiredService<IServiceActionClient>();
                serviceActionClient.RunAsync(false).GetAwaiter().GetResult();

                logger?.LogInformation("SyncNow: the run command was accepted by the service.");
                return 0;
            }
            catch (Exception ex)
            {
                logger?.LogException("SyncNow: failed to trigger a run via the Config API.", ex);
                return 1;
            }
            finally
            {
                // The host is disposed on every path, including the early return and the exception
                // path.
                host.Dispose();
            }
        }

        /// <summary>
        /// Polls <paramref name="probe"/> until it succeeds or <paramref name="ceiling"/> has been
        /// spent waiting. Returns true as soon as the probe succeeds.
        /// </summary>
        internal static bool WaitForServiceStartup(Func<bool> probe, TimeSpan ceiling, TimeSpan pollInterval, Action<TimeSpan> sleep, Action<int, TimeSpan> onAttemptFailed = null)
        {
            if (probe == null)
            {
                throw new ArgumentNullException(nameof(probe));
            }

            if (sleep == null)
            {
                throw new ArgumentNullException(nameof(sleep));
            }

            if (pollInterval <= TimeSpan.Zero)
            {
                throw new ArgumentOutOfRangeException(nameof(pollInterval));
            }

            if (probe())
            {
                return true;
            }

            TimeSpan elapsed = TimeSpan.Zero;
            int attempt = 0;
            // Elapsed time counts only the sleeps, never the time spent inside probe(). For a 45 s
            // ceiling and a 1.5 s interval that gives 30 iterations: attempts 1 to 30, reported
            // with elapsed 0, 1.5 … 43.5 s. A zero or negative ceiling means only the first probe
            // above runs.
            while (elapsed < ceiling)
            {
                // Attempt numbers start at 1 and are reported before the sleep that precedes the
                // next probe.
                onAttemptFailed?.Invoke(++attempt, elapsed);
                sleep(pollInterval);
                elapsed += pollInterval;
                if (probe())
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Execute local or remote depending on configuration
        /// </summary>
        private static bool IsUiOnlyMode()
        {
            return DetermineUiOnlyMode(
                IsRemoteConnectionConfigured(),
                IsServiceRegistered(),
                IsServiceExeOnDisk());
        }

        /// <summary>
        /// Pure UI-only-mode decision, factored out for testability. UI-only mode
        /// means the UI is treated as a REMOTE endpoint whose connection settings
        /// come from the RemoteConnection sub-key.
        /// </summary>
        /// <param name="remoteConnectionConfigured">
        /// True when the RemoteConnection sub-key exists with an
        /// explicitly saved ConfigApiHostname.
        /// </param>
        /// <param name="serviceRegistered">True when the Windows service is registered.</param>
        /// <param name="serviceExeOnDisk">True when the service executable is installed on disk.</param>
        internal static bool DetermineUiOnlyMode(bool remoteConnectionConfigured, bool serviceRegistered, bool serviceExeOnDisk)
        {
            // An explicitly saved remote connection always means UI-only mode.
            if (remoteConnectionConfigured)
            {
                return true;
            }

            // No remote connection configured: the UI is local exactly when a
            // local service is registered or installed; otherwise it is UI-only.
            return !(serviceRegistered || serviceExeOnDisk);
        }

        /// <summary>
        /// Detection of whether the user has explicitly configured a
        /// remote Publishing Service connection (a non-empty ConfigApiHostname
        /// under the RemoteConnection sub-key). Any registry failure is treated
        /// as "not configured".
        /// </summary>
        private static bool IsRemoteConnectionConfigured()
        {
            try
            {
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(RemoteConnectionSubKey))
                {
                    // A missing sub-key gives a null key, and a missing or blank value counts as
                    // not configured.
                    return !string.IsNullOrWhiteSpace(key?.GetValue("ConfigApiHostname")?.ToString());
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true when the Windows service is registered (installed) on the machine,
        /// even if it is currently stopped. Any exception (service not registered, access
        /// denied) is treated as "no".
        /// </summary>
        private static bool IsServiceRegistered()
        {
            try
            {
                // The Windows service name used here differs from the display name shown in the
                // error dialogs.
                using (var controller = new ServiceController("EvtaLor"))
                {
                    // Reading Status throws for a service that is not registered.
                    _ = controller.Status;
                    // Status is read only for its side effect of throwing when the service is
                    // missing.
                    return true;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Filesystem signal for "the service is installed" independent of whether it is currently
        /// registered or running.
        /// </summary>
        private static bool IsServiceExeOnDisk()
        {
            try
            {
                // The service exe is looked for next to this executable, not in any other folder.
                return File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ServiceExeName));
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Probes the Config API heartbeat endpoint and returns true when it answers HTTP 200.
        /// A local service is probed over plain HTTP on localhost; a remote service (UI-only mode)
        /// over HTTPS, optionally pinned to the configured certificate thumbprint.
        /// </summary>
        private static bool IsConfigApiServiceRunning(IRemoteUiProxyFactory remoteUiProxyFactory = null, VelverenLogger logger = null)
        {
            var configApiOutcomeStopWatch = Stopwatch.StartNew();
            try
            {
                string configApiHostName = null;
                int configApiPort = 0;
                string configApiCertThumbprint = null;
                string hklmHostName;
                int hklmPort;
                string hklmCertThumbprint;

                // UI-only mode: the saved remote connection supplies the endpoint.
                if (IsUiOnlyMode())
                {
                    using (RegistryKey remoteConnectionKey = Registry.LocalMachine.OpenSubKey(RemoteConnectionSubKey))
                    {
                        configApiHostName = remoteConnectionKey?.GetValue("ConfigApiHostname")?.ToString();
                        configApiPort = ParsePort(remoteConnectionKey?.GetValue("ConfigApiPort"));
                        configApiCertThumbprint = remoteConnectionKey?.GetValue("ConfigApiCertThumbprint")?.ToString();
                    }
                }

                // Read the machine-wide Client key in an independent try/catch so an
                // access failure falls back to the remote connection config.
                hklmHostName = null;
                hklmPort = 0;
                hklmCertThumbprint = null;
                try
                {
                    // The Client sub-key is preferred; the base key is used only when the Client
                    // sub-key does not exist.
                    using (RegistryKey clientKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service\Client")
                        ?? Registry.LocalMachine.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service"))
                    {
                        hklmHostName = clientKey?.GetValue("ConfigApiHostname")?.ToString();
                        hklmPort = ParsePort(clientKey?.GetValue("ConfigApiPort"));
                        hklmCertThumbprint = clientKey?.GetValue("ConfigApiCertThumbprint")?.ToString();
                    }
                }
                catch (Exception regEx) when (regEx is System.Security.SecurityException
                    || regEx is UnauthorizedAccessException)
                {
                    logger?.LogDebug("ConfigApi probe: HKLM base key not readable ("
                        + regEx.GetType().Name
                        + "); using the remote connection config only");
                }

                // Endpoint resolution: the remote connection wins, then the Client (or base) key, then
                // the local defaults.
                string hostName = !string.IsNullOrEmpty(configApiHostName)
                    ? configApiHostName
                    : (!string.IsNullOrEmpty(hklmHostName) ? hklmHostName : "localhost");
                // A port of 0 or below, including an unparsable value, falls through to the next
                // source. For example, no remote-connection port and a Client-key port of 9443 give
                // 9443; with neither set the port is 9001.
                int port = configApiPort > 0 ? configApiPort
                    : (hklmPort > 0 ? hklmPort : 9001);
                string configApiCertThumbprintValue = !string.IsNullOrEmpty(configApiCertThumbprint)
                    ? configApiCertThumbprint
                    : hklmCertThumbprint;

                // Local service on this machine: plain localhost HTTP. Remote service: HTTPS.
                bool isLocalService = !IsUiOnlyMode();
                string scheme;
                if (isLocalService
                    || string.IsNullOrEmpty(hostName)
                    || hostName == "localhost")
                {
                    hostName = "localhost";
                    scheme = "http";
                }
                else
                {
                    scheme = "https";
                }

                // This guard returns false without sending a request.
                if (port <= 0)
                {
                    return false;
                }

                var requestUrl = scheme + "://" + hostName + ":" + port + "/api/heartbeat";
                logger?.LogDebug("ConfigApi probe -> " + requestUrl
                    + " (uiOnly=" + IsUiOnlyMode()
                    + ", isLocal=" + isLocalService
                    + ", port=" + port
                    + ", hasThumbprint=" + (!string.IsNullOrEmpty(configApiCertThumbprintValue))
                    + ", timeoutMs=15000)");
                // ServicePointManager callbacks are process-wide. The previous callback is
                // restored in the finally block so this probe's thumbprint check does not remain
                // in force for later requests, including those made after cert pinning is
                // configured.
                var savedCallback = System.Net.ServicePointManager.ServerCertificateValidationCallback;
                try
                {
                    if (!isLocalService)
                    {
                        // Enable TLS 1.2 and TLS 1.3 (12288) for the HTTPS probe.
                        System.Net.ServicePointManager.SecurityProtocol |=
                            System.Net.SecurityProtocolType.Tls12 | (System.Net.SecurityProtocolType)12288;
                        if (!string.IsNullOrEmpty(configApiCertThumbprintValue))
                        {
                            System.Net.ServicePointManager.ServerCertificateValidationCallback =
                                (sender, cert, chain, errors) =>
                                {
                                    if (errors != System.Net.Security.SslPolicyErrors.None)
                                    {
                                        return cert != null
                                            && cert.GetCertHashString()?.Equals(configApiCertThumbprintValue, StringComparison.OrdinalIgnoreCase) == true;
                                    }
                                    return true;
                                };
                        }
                    }

                    var request = System.Net.WebRequest.CreateHttp(requestUrl);
                    // The heartbeat request carries the current Windows credentials.
                    request.UseDefaultCredentials = true;
                    request.Timeout = 15000;
                    request.Method = "GET";
                    if (!isLocalService)
                    {
                        // Only the remote probe uses the configured proxy. Without a factory the
                        // proxy is set to null.
                        request.Proxy = remoteUiProxyFactory?.CreateInstance();
                    }
                    using (System.Net.HttpWebResponse response = (System.Net.HttpWebResponse)request.GetResponse())
                    {
                        configApiOutcomeStopWatch.Stop();
                        logger?.LogDebug(
                            "ConfigApi probe response " + (int)response.StatusCode + " " + response.StatusCode
                            + " in " + configApiOutcomeStopWatch.ElapsedMilliseconds + "ms for " + requestUrl);
                        // Only 200 counts as reachable; any other success code returns false.
                        // Error status codes surface as a WebException and are handled by the
                        // catch below.
                        return response.StatusCode == System.Net.HttpStatusCode.OK;
                    }
                }
                finally
                {
                    System.Net.ServicePointManager.ServerCertificateValidationCallback = savedCallback;
                }
            }
            catch (System.Net.WebException wex)
            {
                configApiOutcomeStopWatch.Stop();
                var statusCode = (wex.Response as System.Net.HttpWebResponse)?.StatusCode;
                logger?.LogWarning(
                    "ConfigApi probe failed after " + configApiOutcomeStopWatch.ElapsedMilliseconds
                    + "ms: WebException Status=" + wex.Status
                    + (statusCode.HasValue
                        ? ", HTTP " + (int)statusCode.Value + " " + statusCode.Value
                        : string.Empty)
                    + ", Message='" + wex.Message + "'");
                return false;
            }
            catch (Exception ex)
            {
                configApiOutcomeStopWatch.Stop();
                logger?.LogWarning(
                    "ConfigApi probe failed after " + configApiOutcomeStopWatch.ElapsedMilliseconds
                    + "ms: " + ex.GetType().Name + " '" + ex.Message + "'");
                return false;
            }
        }

        /// <summary>
        /// Parses a port registry value that may be stored as a DWORD (int) or a string, falling back
        /// to 0 when it cannot be interpreted.
        /// </summary>
        private static int ParsePort(object rawValue)
        {
            // A DWORD value arrives boxed as int and is returned unchanged, even when negative. A
            // string such as "9001" is parsed. Null or text that does not parse gives 0, which
            // callers treat as "not set".
            if (rawValue is int direct)
            {
                return direct;
            }

            return int.TryParse(rawValue?.ToString(), out var parsed) ? parsed : 0;
        }

        /// <summary>
        /// Asks the admin whether to review the remote connection settings and, on Yes, shows the
        /// Remote Service Connection window. Returns false when the admin declines.
        /// </summary>
        private static bool ShowRemoteServiceConnection(ISubFormFactory subFormFactory, bool unauthorized = false)
        {
            string message = unauthorized
                ? "The RallaTix Config API service was reached, but it rejected this account as unauthorized (HTTP 401).\n\nWindows authentication to the remote server succeeded at the network layer but the account is not permitted. Ensure your Windows account is a member of the required RallaTix role group (or local administrators) on the remote server, and that the FQDN/port/certificate are correct.\n\nWould you like to review the remote connection settings now?"
                : "The RallaTix Config API service could not be reached.\n\nThis machine is configured for remote UI mode. Please verify or update the connection to the remote server - the FQDN, port, certificate, and proxy settings.\n\nWould you like to review the remote connection settings now?";

            MessageDialogResult result = _messageDialogService.ShowQuestion(
                message,
                unauthorized ? "Not Authorized" : "Remote Connection Required",
                MessageDialogButton.YesNo);
            // Answering No or dismissing the question returns false, and the caller then exits
            // with code 1.
            if (result != MessageDialogResult.Yes)
            {
                return false;
            }

            ((Window)subFormFactory.CreateRemoteServiceConnectionWindow()).ShowDialog();
            return true;
        }

        /// <summary>
        /// Performs an authenticated Config API request. Returns false on failure and reports
        /// through <paramref name="unauthorized"/> whether the account was rejected.
        /// </summary>
        private static bool TryVerifyAuthenticatedConnection(IHost host, out bool unauthorized)
        {
            unauthorized = false;
            try
            {
                // The settings themselves are discarded; the call serves only as a request that
                // needs authentication.
                host.Services.GetRequiredService<ICoreSettingsService>().GetCoreSettings();
                return true;
            }
            catch (Exception ex)
            {
                // The flag chooses between the "Not Authorized" and "unreachable" wording shown by
                // the caller.
                unauthorized = IsUnauthorizedFailure(ex);
                host.Services.GetService<ILoggerFactory>()?.CreateInstance("Program")?.LogException(
                    unauthorized
                        ? "Authenticated Config API check failed; the service returned 401 (Unauthorized) for this account."
                        : "Authenticated Config API check failed; the service may be unreachable.",
                    ex);
                return false;
            }
        }

        /// <summary>
        /// Returns true when the exception, or any inner exception, indicates an HTTP 401/403 rejection.
        /// </summary>
        internal static bool IsUnauthorizedFailure(Exception ex)
        {
            // The whole InnerException chain is searched, so a 401 wrapped by client or task
            // layers is still recognised.
            for (Exception current = ex; current != null; current = current.InnerException)
            {
                // For ConfigApiException both 401 and 403 count as unauthorized.
                if (current is ConfigApiException configApiException
                    && (configApiException.StatusCode == 401 || configApiException.StatusCode == 403))
                {
                    return true;
                }

                // For a WebException a 401 or 403 response status matches.
                if (current is WebException webException
                    && (webException.Response as HttpWebResponse)?.StatusCode is HttpStatusCode.Unauthorized or HttpStatusCode.Forbidden)
                {
                    return true;
                }

                string message = current.Message;
                // The message match needs both "401" and "Unauthorized" in the same message, or
                // the literal denial phrase on its own.
                if (!string.IsNullOrEmpty(message)
                    && ((message.IndexOf("401", StringComparison.OrdinalIgnoreCase) >= 0
                            && message.IndexOf("Unauthorized", StringComparison.OrdinalIgnoreCase) >= 0)
                        || message.IndexOf("Authorization has been denied", StringComparison.OrdinalIgnoreCase) >= 0))
                {
                    return true;
                }
            }

            return false;
        }

        private static IHostBuilder CreateHostBuilder()
        {
            return Host.CreateDefaultBuilder()
                .ConfigureServices((context, services) =>
                {
                    DependencyInjectionConfig.ConfigureUiServices(services);
                    WpfViewRegistration.RegisterWpfViews(services);
                    WpfViewModelRegistration.RegisterWpfViewModels(services);
                });
        }
    }
}
