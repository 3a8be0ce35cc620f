using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Services;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using System;
using System.Net;
using System.Threading.Tasks;
using System.Windows;


namespace CalteVan.Services
{
    /// <summary>
    /// Implementation of IServiceAvailabilityChecker for the Publisher UI.
    /// </summary>
    public class ServiceAvailabilityChecker : IServiceAvailabilityChecker
    {
        #region Fields

        private readonly ISettingsConfigApiClient _settingsClient;
        private readonly IServiceActionClient _serviceActionClient;
        private readonly IMessageDialogService _messageDialogService;
        private readonly velveren.Logger.VelverenLogger _logger;

        /// <summary>
        /// Public help article describing how to install the Microsoft WSUS administration tools.
        /// </summary>
        internal const string WsusAdministrationToolsMoreInfoUrl = "https://docs.example/ui-doc-intune-requirements";

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="ServiceAvailabilityChecker"/> class.
        /// </summary>
        /// <param name="settingsClient">The Config API client.</param>
        /// <param name="serviceActionClient">The ServiceAction API client.</param>
        /// <param name="messageDialogService">The message dialog service.</param>
        /// <param name="loggerFactory">The logger factory.</param>
        public ServiceAvailabilityChecker(
            ISettingsConfigApiClient settingsClient,
            IServiceActionClient serviceActionClient,
            IMessageDialogService messageDialogService,
            ILoggerFactory loggerFactory)
        {
            _settingsClient = settingsClient ?? throw new ArgumentNullException(nameof(settingsClient));
            _serviceActionClient = serviceActionClient ?? throw new ArgumentNullException(nameof(serviceActionClient));
            _messageDialogService = messageDialogService ?? throw new ArgumentNullException(nameof(messageDialogService));
            _logger = loggerFactory?.CreateInstance(nameof(ServiceAvailabilityChecker))
                ?? throw new ArgumentNullException(nameof(loggerFactory));
        }

        #endregion

        #region IServiceAvailabilityChecker Implementation

        public async Task<bool> AreWsusAdministrationToolsInstalledAsync(bool showMessageOnFailure = true)
        {
            // Until the heartbeat returns a server name, messages use the generic description, so
            // a failure before the call completes still names the Publisher server.
            var serverDescription = DescribeServer(null);
            try
            {
                // ConfigureAwait(false) keeps the continuation off the UI dispatcher; the dialogs
                // below are marshalled back onto the UI thread explicitly.
                var serviceStatus = await _serviceActionClient.GetHeartbeatAsync().ConfigureAwait(false);
                // The heartbeat may return null; the description then stays generic and every
                // later access goes through the null-conditional operator.
                serverDescription = DescribeServer(serviceStatus?.ServerName);

                // Only an explicit true counts as installed; a null status or a null flag falls
                // through to the missing-tools path.
                if (serviceStatus?.WsusAdministrationToolsInstalled == true)
                {
                    // The service may also report a warning while the tools are installed.
                    if (!string.IsNullOrWhiteSpace(serviceStatus.WsusAdministrationToolsWarningMessage))
                    {
                        _logger.LogWarning(serviceStatus.WsusAdministrationToolsWarningMessage);

                        if (showMessageOnFailure)
                        {
                            // A warning while the tools are installed still returns true, so
                            // callers proceed after the dialog is dismissed.
                            await ShowWarningAsync(serviceStatus.WsusAdministrationToolsWarningMessage, "WSUS Schema Files Missing")
                                .ConfigureAwait(false);
                        }
                    }

                    _logger.LogDebug($"WSUS administration tools are installed on {serverDescription}");
                    return true;
                }

                // Prefer the user message returned by the service; fall back to a common wording.
                var userMessage = string.IsNullOrWhiteSpace(serviceStatus?.WsusAdministrationToolsErrorMessage)
                    ? WsusAdministrationToolsChecker.CreateMissingToolsUserMessage(serviceStatus?.ServerName)
                    : serviceStatus.WsusAdministrationToolsErrorMessage;

                // The missing-tools message is logged even when no dialog is shown, so silent
                // callers still leave a trace.
                _logger.LogError(userMessage);

                if (showMessageOnFailure)
                {
                    await ShowWarningAsync(userMessage, "WSUS Administration Tools Required", WsusAdministrationToolsMoreInfoUrl)
                        .ConfigureAwait(false);
                }

                return false;
            }
            catch (Exception ex) when (IsUnauthorizedFailure(ex))
            {
                // An account that may not call the heartbeat endpoint cannot verify the tools.
                // That is not proof that the WSUS tooling is absent on the Publisher service server.
                _logger.LogWarning(
                    $"Could not verify WSUS administration tools on {serverDescription} because " +
                    $"this account is not authorized to call the heartbeat endpoint. Not treating " +
                    $"this as missing tools. Error: {ex.Message}");

                // An authorization failure deliberately reports the tools as present, so a
                // restricted account is not blocked by a prerequisite it cannot check.
                return true;
            }
            catch (Exception ex)
            {
                // Any other failure, including an unreachable service, is treated as missing tools
                // and returns false.
                _logger.LogException("while checking WSUS administration tools on the Publisher server", ex);

                if (showMessageOnFailure)
                {
                    await ShowErrorAsync(
                        $"The Publisher could not verify that the Windows Server Update Services (WSUS) " +
                        $"administration tools are installed on {serverDescription}.\n\n" +
                        $"This prerequisite is verified by the RallaTix Publishing Service on that server, " +
                        $"not on the computer running the Publisher UI.\n\n" +
                        $"Error: {ex.Message}",
                        "WSUS Administration Tools Check Failed")
                        .ConfigureAwait(false);
                }

                return false;
            }
        }

        /// <summary>
        /// True when the heartbeat call failed with an authorization error (401/403) rather than because
        /// the service is unreachable or the tooling is missing. An unauthorized account is not evidence
        /// of the WSUS prerequisite, so it must not be reported as such.
        /// </summary>
        internal static bool IsUnauthorizedFailure(Exception ex)
        {
            // The whole InnerException chain is walked because the status error may be wrapped by
            // the client or by the task machinery, for example in an AggregateException.
            for (var current = ex; current != null; current = current.InnerException)
            {
                // The Config API exception counts both 401 and 403 as unauthorized.
                if (current is ConfigApiException apiEx
                    && (apiEx.StatusCode == (int)HttpStatusCode.Unauthorized || apiEx.StatusCode == (int)HttpStatusCode.Forbidden))
                {
                    return true;
                }

                // A raw WebException likewise counts both 401 and 403 as unauthorized.
                if (current is WebException webEx
                    && webEx.Response is HttpWebResponse webResponse
                    && (webResponse.StatusCode == HttpStatusCode.Unauthorized || webResponse.StatusCode == HttpStatusCode.Forbidden))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Names the server whose heartbeat was queried. The heartbeat is served by the remote RallaTix
        /// Publishing Service, so the WSUS requirement is about that server.
        /// </summary>
        private static string DescribeServer(string serverName)
        {
            // The name is trimmed so padded values from the heartbeat read cleanly, for example "
            // SRV01 " becomes 'SRV01'.
            return string.IsNullOrWhiteSpace(serverName)
                ? "the RallaTix Publisher server"
                : $"the RallaTix Publisher server '{serverName.Trim()}'";
        }

        public async Task<bool> IsServiceRunningAsync(bool showMessageOnFailure = true)
        {
            try
            {
                _logger.LogInformation("Checking Publisher service availability...");

                // ConfigureAwait(false) keeps the continuation off the UI dispatcher; the dialogs
                // below are marshalled back onto the UI thread explicitly.
                var isRunning = await _settingsClient.IsServiceRunningAsync().ConfigureAwait(false);

                if (!isRunning)
                {
                    _logger.LogWarning("Publisher service is not running");

                    if (showMessageOnFailure)
                    {
                        // Application.Current is dereferenced without a null check here, unlike
                        // ShowErrorAsync, so this dialog path needs a running WPF application.
                        await Application.Current.Dispatcher.InvokeAsync(() =>
                        {
                            _messageDialogService.ShowError(
                                "The RallaTix Publisher service is not running.\n\n" +
                                "Please start the 'RallaTix Publishing Service' Windows service and try again.\n\n" +
                                "You can start the service from:\n" +
                                "• Services (services.msc)\n" +
                                "• Task Manager > Services tab\n" +
                                "• Command line: net start \"RallaTix Publishing Service\"",
                                "Publisher Service Not Running");
                        });
                    }

                    // A stopped service and a failed check both return false; only the log and the
                    // dialog tell them apart.
                    return false;
                }

                _logger.LogInformation("Publisher service is running and accessible");
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogException("while checking Publisher service availability", ex);

                if (showMessageOnFailure)
                {
                    await Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        _messageDialogService.ShowError(
                            $"An error occurred while checking the Publisher service status.\n\n" +
                            $"Error: {ex.Message}\n\n" +
                            $"Please ensure the service is installed and accessible.",
                            "Service Check Failed");
                    });
                }

                return false;
            }
        }

        /// <summary>
        /// Executes an action only if the Publisher service is running.
        /// </summary>
        /// <param name="action">The action to execute if service is running.</param>
        /// <param name="actionDescription">Description of the action (for logging).</param>
        /// <returns>True if action was executed, false if service check failed.</returns>
        public async Task<bool> ExecuteIfServiceRunningAsync(Func<Task> action, string actionDescription = "this operation")
        {
            // ConfigureAwait(false) on both awaits: the service availability check marshals its own
            // dialog through Dispatcher.InvokeAsync, so the continuations need not return to the UI thread.
            var isAvailable = await IsServiceRunningAsync(showMessageOnFailure: true).ConfigureAwait(false);

            // When the check fails, the service check has already shown its own dialog, so nothing
            // more is shown here.
            if (!isAvailable)
            {
                _logger.LogWarning($"Cannot execute '{actionDescription}' - Publisher service is not running");
                return false;
            }

            try
            {
                await action().ConfigureAwait(false);
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while executing '{actionDescription}'", ex);
                // Exceptions from the action are logged here and still reach the caller, so the
                // caller must handle them.
                throw; // Re-throw so caller can handle
            }
        }
        #endregion

        #region Dialog Marshalling

        /// <summary>
        /// Shows an error dialog, marshalling to the UI thread if necessary.
        /// </summary>
        private async Task ShowErrorAsync(string message, string title)
        {
            var dispatcher = Application.Current?.Dispatcher;
            // With no WPF application, as in tests, the dialog service is called on the current
            // thread.
            if (dispatcher is null)
            {
                _messageDialogService.ShowError(message, title);
                return;
            }

            await dispatcher.InvokeAsync(() => _messageDialogService.ShowError(message, title));
        }

        /// <summary>
        /// Shows a warning dialog, optionally with a "More Info" link,
        /// marshalling to the UI thread if necessary.
        /// </summary>
        private async Task ShowWarningAsync(string message, string title, string? moreInfoUrl = null)
        {
            // The four-argument overload is used only with a link, so a blank URL gives the plain
            // warning.
            void Show()
            {
                if (string.IsNullOrWhiteSpace(moreInfoUrl))
                {
                    _messageDialogService.ShowWarning(message, title);
                }
                else
                {
                    _messageDialogService.ShowWarning(message, title, default, moreInfoUrl);
                }
            }

            var dispatcher = Application.Current?.Dispatcher;
            if (dispatcher is null)
            {
                Show();
                return;
            }

            await dispatcher.InvokeAsync(Show);
        }
        #endregion
    }
}
