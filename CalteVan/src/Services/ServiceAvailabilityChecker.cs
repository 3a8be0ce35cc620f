using System;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Services;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace CalteVan.Services
{
    /// <summary>
    /// Service for checking Publisher service availability and accessibility
    /// </summary>
    public class ServiceAvailabilityChecker : IServiceAvailabilityChecker
    {
        // Documentation link for the WSUS administration tools prerequisite
        internal const string WsusAdministrationToolsMoreInfoUrl = "https://vendor-docs.example/ui-doc-intune-requirements";

        private readonly ISettingsConfigApiClient _settingsClient;
        private readonly IServiceActionClient _serviceActionClient;
        private readonly IMessageDialogService _messageDialogService;
        private readonly VelverenLogger _logger;

        /// <summary>
        /// Initializes a new instance of the ServiceAvailabilityChecker
        /// </summary>
        /// <param name="settingsClient">Config API client for checking service</param>
        /// <param name="serviceActionClient">Config API client used when the Publisher service is stopped or unreachable</param>
        /// <param name="messageDialogService">Service for displaying messages</param>
        /// <param name="loggerFactory">Logger factory for creating loggers</param>
        public ServiceAvailabilityChecker(
            ISettingsConfigApiClient settingsClient,
            IServiceActionClient serviceActionClient,
            IMessageDialogService messageDialogService,
            AlroRex.Factories.ILoggerFactory loggerFactory)
        {
            _settingsClient = settingsClient ?? throw new ArgumentNullException(nameof(settingsClient));
            _serviceActionClient = serviceActionClient ?? throw new ArgumentNullException(nameof(serviceActionClient));
            _messageDialogService = messageDialogService ?? throw new ArgumentNullException(nameof(messageDialogService));
            // One check covers both a null factory and a factory that returns no logger.
            _logger = loggerFactory?.CreateInstance(nameof(ServiceAvailabilityChecker)) ?? throw new ArgumentNullException(nameof(loggerFactory));
        }

        /// <summary>
        /// Checks whether the WSUS Administration Tools (RSAT UpdateServices-API) are
        /// installed on the RallaTix publisher server.
        /// The check is performed remotely by the publishing service — shown results come from the service.
        /// </summary>
        /// <param name="showMessageOnFailure">Whether to show an info/warning dialog when the tools are missing or the check cannot be performed</param>
        /// <returns>True if the tools are installed. When the service is unreachable, returns true (fail-open) so a check failure does not block publishing; automatic publishing separately enforces the prerequisite.</returns>
        public async Task<bool> AreWsusAdministrationToolsInstalledAsync(bool showMessageOnFailure = true)
        {
            // Starts with the generic description so the catch path still has text if the
            // heartbeat call throws.
            var serverDescription = DescribeServer(null);

            try
            {
                var heartbeat = await _serviceActionClient.GetHeartbeatAsync().ConfigureAwait(false);
                // A null heartbeat or blank server name keeps the generic description.
                serverDescription = DescribeServer(heartbeat?.ServerName);

                // `== true` sends a null heartbeat or a null flag to the missing-tools branch.
                if (heartbeat?.WsusAdministrationToolsInstalled == true)
                {
                    // Installed tools with a warning still return true; the warning is logged and
                    // only optionally shown.
                    if (!string.IsNullOrWhiteSpace(heartbeat.WsusAdministrationToolsWarningMessage))
                    {
                        _logger.LogWarning(heartbeat.WsusAdministrationToolsWarningMessage);

                        if (showMessageOnFailure)
                        {
                            await ShowWarningAsync(heartbeat.WsusAdministrationToolsWarningMessage, "WSUS Schema Files Missing").ConfigureAwait(false);
                        }
                    }

                    _logger.LogDebug("WSUS administration tools are installed on " + serverDescription);
                    return true;
                }

                // The service's own error text wins; otherwise a default message is built from the
                // server name, which may be null.
                var errorMessage = string.IsNullOrWhiteSpace(heartbeat?.WsusAdministrationToolsErrorMessage)
                    ? WsusAdministrationToolsChecker.CreateMissingToolsUserMessage(heartbeat?.ServerName)
                    : heartbeat.WsusAdministrationToolsErrorMessage;

                _logger.LogError(errorMessage);

                if (showMessageOnFailure)
                {
                    await ShowWarningAsync(
                        errorMessage,
                        "WSUS Administration Tools Required",
                        moreInfoUrl: WsusAdministrationToolsMoreInfoUrl).ConfigureAwait(false);
                }

                // This is the only false result: a heartbeat arrived but did not report the tools
                // as installed.
                return false;
            }
            catch (Exception ex)
            {
                // A heartbeat "not authorized" response simply means this account has no
                // authenticated publishing session, so the remote check cannot be performed.
                // That is NOT an indication the prerequisite is missing — fail open.
                if (IsUnauthorizedFailure(ex))
                {
                    // No dialog here, even when showMessageOnFailure is set, because this account
                    // simply cannot run the remote check.
                    _logger.LogWarning(
                        "Could not verify WSUS administration tools on " + serverDescription +
                        " because this account is not authorized to call the heartbeat endpoint. " +
                        "Not treating this as missing tools. Error: " + ex.Message);
                    return true;
                }

                // Every other failure is logged and optionally shown, yet still returns true
                // below.
                _logger.LogException("while checking WSUS administration tools on the Publisher server", ex);

                if (showMessageOnFailure)
                {
                    await ShowErrorAsync(
                        "The Publisher could not verify that the Windows Server Update Services (WSUS) administration tools " +
                        "are installed on " + serverDescription + ".\n\n" +
                        "This prerequisite is verified by the RallaTix Publishing Service on that server, not on the computer running the Publisher UI.\n\n" +
                        "Error: " + ex.Message,
                        "WSUS Administration Tools Check Failed").ConfigureAwait(false);
                }

                // Fail open: an unreachable service does not count as missing tools.
                return true;
            }
        }

        /// <summary>
        /// True when the error indicates the service is reachable but this account has no usable
        /// publishing session (HTTP 401/403), rather than that the service is unreachable or that
        /// the WSUS tools are missing.
        /// </summary>
        internal static bool IsUnauthorizedFailure(Exception ex)
        {
            // Walks the whole InnerException chain, so a status wrapped in other exceptions is
            // still found. ConfigApiException and WebException both match 401 and 403.
            for (var current = ex; current != null; current = current.InnerException)
            {
                if (current is AlroRex.Exceptions.ConfigApiException apiException &&
                    (apiException.StatusCode == 401 || apiException.StatusCode == 403))
                {
                    return true;
                }

                if (current is System.Net.WebException webException &&
                    webException.Response is System.Net.HttpWebResponse webResponse &&
                    (webResponse.StatusCode == System.Net.HttpStatusCode.Unauthorized ||
                     webResponse.StatusCode == System.Net.HttpStatusCode.Forbidden))
                {
                    return true;
                }
            }

            return false;
        }

        private static string DescribeServer(string serverName)
        {
            // Whitespace-only names count as no name; real names are trimmed before quoting.
            return string.IsNullOrWhiteSpace(serverName)
                ? "the RallaTix Publisher server"
                : "the RallaTix Publisher server '" + serverName.Trim() + "'";
        }

        /// <summary>
        /// Checks if the Publisher service is running and accessible via the config API.
        /// Uses a single quick IsServiceRunning check — does NOT wait for service access or retry.
        /// </summary>
        /// <param name="showMessageOnFailure">Whether to show a dialog on failure</param>
        /// <returns>True if service is running and accessible, false otherwise</returns>
        public async Task<bool> IsServiceRunningAsync(bool showMessageOnFailure = true)
        {
            try
            {
                _logger.LogInformation("Checking Publisher service availability...");

                // A single call with no wait or retry.
                var isRunning = await _settingsClient.IsServiceRunningAsync().ConfigureAwait(false);

                if (!isRunning)
                {
                    _logger.LogWarning("Publisher service is not running");

                    if (showMessageOnFailure)
                    {
                        // After ConfigureAwait(false) this may run on a pool thread, so the dialog
                        // is marshalled to the UI dispatcher.
                        await System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
                        {
                            _messageDialogService.ShowError(
                                "The RallaTix Publisher service is not running.\n\n" +
                                "Please start the 'RallaTix Publishing Service' Windows service and try again.\n\n" +
                                "You can start the service from:\n" +
                                "• Services (services.msc)\n" +
                                "• Task Manager > Services tab\n" +
                                "• Command line: net start \"RallaTix Publishing Service\"",
                                "Publisher Service Not Running",
                                MessageDialogButton.OK);
                        });
                    }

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
                    await System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        _messageDialogService.ShowError(
                            "An error occurred while checking the Publisher service status.\n\n" +
                            "Error: " + ex.Message + "\n\n" +
                            "Please ensure the service is installed and accessible.",
                            "Service Check Failed",
                            MessageDialogButton.OK);
                    });
                }

                // Unlike the WSUS check, an exception here counts as unavailable.
                return false;
            }
        }

        /// <summary>
        /// Executes an action only if the Publisher service is running, showing appropriate error if not
        /// </summary>
        /// <param name="action">The action to execute</param>
        /// <param name="actionDescription">Description of the action for error messages</param>
        /// <returns>True if action was executed, false if service check failed</returns>
        public async Task<bool> ExecuteIfServiceRunningAsync(Func<Task> action, string actionDescription = "this operation")
        {
            // The check shows its own dialog on failure, so this method only logs.
            var isRunning = await IsServiceRunningAsync(showMessageOnFailure: true).ConfigureAwait(false);
            if (!isRunning)
            {
                _logger.LogWarning($"Cannot execute '{actionDescription}' - Publisher service is not running");
                return false;
            }

            try
            {
                // False from this method only ever means the service check failed; exceptions from
                // the action are logged and rethrown.
                await action().ConfigureAwait(false);
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while executing '{actionDescription}'", ex);
                // Plain `throw` keeps the original stack trace.
                throw; // Re-throw to let caller handle the error
            }
        }

        /// <summary>
        /// Shows an error message on the UI thread if not already there
        /// </summary>
        private async Task ShowErrorAsync(string message, string title)
        {
            var dispatcher = System.Windows.Application.Current?.Dispatcher;
            // Without a WPF application there is no dispatcher, so the dialog is shown on the
            // current thread.
            if (dispatcher == null)
            {
                _messageDialogService.ShowError(message, title);
                return;
            }

            await dispatcher.InvokeAsync(() => _messageDialogService.ShowError(message, title));
        }

        /// <summary>
        /// Shows a warning message on the UI thread if not already there
        /// </summary>
        private async Task ShowWarningAsync(string message, string title, string moreInfoUrl = null)
        {
            var dispatcher = System.Windows.Application.Current?.Dispatcher;
            if (dispatcher == null)
            {
                // The overload with a link is used only when a URL is given.
                if (string.IsNullOrWhiteSpace(moreInfoUrl))
                    _messageDialogService.ShowWarning(message, title);
                else
                    _messageDialogService.ShowWarning(message, title, PelbeFen.Enums.MessageDialogButton.OK, moreInfoUrl);
                return;
            }

            await dispatcher.InvokeAsync(() =>
            {
                if (string.IsNullOrWhiteSpace(moreInfoUrl))
                    _messageDialogService.ShowWarning(message, title);
                else
                    _messageDialogService.ShowWarning(message, title, PelbeFen.Enums.MessageDialogButton.OK, moreInfoUrl);
            });
        }
    }
}
