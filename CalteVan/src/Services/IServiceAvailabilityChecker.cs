using System;
using System.Threading.Tasks;

namespace CalteVan.Services;

/// <summary>
/// Checks whether required Windows services are running and displays appropriate message dialogs when they are not.
/// </summary>
/// <remarks>
/// This service consolidates the common pattern of checking if a required service is running before allowing
/// the user to perform certain operations. It displays a standardized message box when the service is not running.
/// </remarks>
public interface IServiceAvailabilityChecker
{
    /// <summary>
    /// Checks if the Windows Update service (WUService) is running and displays a message dialog if it is not.
    /// </summary>
    /// <param name="showMessageOnFailure">Whether to show a message dialog to the user if the service is not running. Default is <see langword="true"/>.</param>
    /// <returns>
    /// A task that represents the asynchronous operation. The task result contains <see langword="true"/> if the
    /// service is running; otherwise, <see langword="false"/>.
    /// </returns>
    /// <remarks>
    /// This method should be called before performing any WUAPI/WSUS operations that require the Windows Update service.
    /// When the service is not running, it displays a message dialog instructing the user to start the service
    /// and navigates to the General Settings tab.
    /// The dialog includes a link to more information about troubleshooting WSUS communication issues.
    /// </remarks>
    Task<bool> IsServiceRunningAsync(bool showMessageOnFailure = true);

    /// <summary>
    /// Checks if the WSUS administration tools are installed locally and displays a message dialog if they are not.
    /// </summary>
    /// <param name="showMessageOnFailure">Whether to show a message dialog to the user if the tools are not installed. Default is <see langword="true"/>.</param>
    /// <returns>
    /// A task that represents the asynchronous operation. The task result contains <see langword="true"/> if the
    /// WSUS administration tools are installed; otherwise, <see langword="false"/>.
    /// </returns>
    /// <remarks>
    /// This method checks for the presence of WS2016Console.msi which is required for local WSUS server management operations.
    /// This check is only relevant when managing a local WSUS server instance.
    /// </remarks>
    Task<bool> AreWsusAdministrationToolsInstalledAsync(bool showMessageOnFailure = true);

    /// <summary>
    /// Convenience method that checks if the service is running and executes the provided action only if the service is available.
    /// </summary>
    /// <param name="action">The action to execute if the service is running.</param>
    /// <param name="actionDescription">A description of the action being performed, used in error messages. Example: "extract products" or "import CVEs".</param>
    /// <returns>
    /// A task that represents the asynchronous operation. The task result contains <see langword="true"/> if the action
    /// was executed (service was running); otherwise, <see langword="false"/> if the service check failed and the action was not executed.
    /// </returns>
    /// <remarks>
    /// This method is useful for wrapping async methods with availability checks in a try-catch block.
    /// Example usage:
    /// <code>
    /// if (await _serviceChecker.ExecuteIfServiceRunningAsync(
    ///     async () => { /* perform WSUS operations */ },
    ///     "extract products"))
    /// {
    ///     // Operation executed successfully (or was attempted)
    /// }
    /// </code>
    /// </remarks>
    Task<bool> ExecuteIfServiceRunningAsync(Func<Task> action, string actionDescription = "this operation");
}
