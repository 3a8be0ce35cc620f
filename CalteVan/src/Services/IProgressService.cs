using System;
using System.Threading;
using System.Threading.Tasks;

namespace CalteVan.Services;

/// <summary>
/// Central API for displaying progress of long-running operations.
/// </summary>
public interface IProgressService
{
    /// <summary>
    /// Shows a progress dialog and returns a scope that controls it.
    /// Caller is responsible for disposing the scope (usually via "using").
    /// </summary>
    IProgressScope Show(
        ProgressOptions options,
        System.Windows.Window wpfOwner = null,
        System.Windows.Forms.IWin32Window winFormsOwner = null);

    /// <summary>
    /// Runs an async operation with a progress dialog.
    /// The operation receives a cancellation token wired to the dialog.
    /// </summary>
    Task RunAsync(
        ProgressOptions options,
        Func<CancellationToken, Task> operation,
        System.Windows.Window wpfOwner = null,
        System.Windows.Forms.IWin32Window winFormsOwner = null,
        CancellationToken ct = default);

    /// <summary>
    /// Convenience: open a scope based on an existing cancellation token,
    /// or create one. Caller is responsible for disposing the scope.
    /// </summary>
    IProgressScope BeginScope(
        ProgressOptions options = null,
        System.Windows.Window wpfOwner = null,
        System.Windows.Forms.IWin32Window winFormsOwner = null);

    /// <summary>
    /// Registers a default window/dialog to be used if none are provided
    /// (e.g., main window).
    /// </summary>
    void RegisterDefaultOwner(
        System.Windows.Window wpfOwner = null,
        System.Windows.Forms.IWin32Window winFormsOwner = null);

    /// <summary>
    /// Updates the title of the currently active progress dialog, if any.
    /// </summary>
    void SetTitle(string title);

    /// <summary>
    /// Updates the main status message of the currently active progress
    /// dialog, if any.
    /// </summary>
    void SetMessage(string message);

    /// <summary>
    /// Toggles the indeterminate mode of the progress bar.
    /// </summary>
    void SetIndeterminate(bool indeterminate);

    /// <summary>
    /// Updates the progress percentage (0–100).
    /// </summary>
    void SetProgress(double value);

    /// <summary>
    /// Updates the progress bar to a specific value and upper bound.
    /// </summary>
    void SetProgress(double value, double maximum);

    /// <summary>
    /// Appends a line to the progress log.
    /// </summary>
    void AddDetail(string message, bool timestamp = true);
}
