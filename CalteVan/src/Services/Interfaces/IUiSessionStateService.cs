using System.Collections.Generic;
using AlroRex.ConfigApi.DTOs;

namespace CalteVan.Services.Interfaces
{
    /// <summary>
    /// Read-only state for UI (e.g. TitleBar label).
    /// </summary>
    public interface IUiSessionStateService
    {
        /// <summary>
        /// Exposed read-only; changes go through SetReadOnly so that ReadOnlyChanged can be raised.
        /// </summary>
        bool IsReadOnly { get; }

        /// <summary>
        /// True when WSUS mode is on but the Update Services console isn't installed on this PC.
        /// </summary>
        bool IsWsusPrerequisiteMissing { get; }

        /// <summary>
        /// This is the only member in this contract that changes IsReadOnly, which makes it the
        /// path for anything listening to ReadOnlyChanged.
        /// </summary>
        void SetReadOnly(bool isReadOnly);

        /// <summary>
        /// Sets IsWsusPrerequisiteMissing and raises <see cref="WsusPrerequisiteMissingChanged"/> on a change.
        /// </summary>
        void SetWsusPrerequisiteMissing(bool isMissing);

        /// <summary>The bool argument carries the new IsWsusPrerequisiteMissing value.</summary>
        event System.EventHandler<bool> WsusPrerequisiteMissingChanged;

        /// <summary>
        /// The bool argument carries the new read-only value, so handlers do not need to query
        /// IsReadOnly again.
        /// </summary>
        event System.EventHandler<bool> ReadOnlyChanged;

        /// <summary>
        /// Attempts to admit the calling thread as the foreground Settings window. Exactly one caller
        /// is admitted at a time; concurrent callers receive <see cref="SettingsWindowAdmission.AlreadyOpen"/>.
        /// See <see cref="SettingsWindowAdmission"/> for the three outcomes.
        /// </summary>
        /// <param name="diagnostic">
        /// Populated when the caller is refused and the refusal reflects an unexpected state, to help
        /// diagnose spurious rejections; null in the normal case where another window is already open.
        /// </param>
        SettingsWindowAdmission TryAdmitSettingsWindow(out string diagnostic);

        /// <summary>
        /// Releases the Settings window slot previously granted by <see cref="TryAdmitSettingsWindow"/>.
        /// </summary>
        void ReleaseSettingsWindow();

        /// <summary>
        /// Filters a full server roster down to the sessions belonging to this UI instance but running in a
        /// different process.
        /// </summary>
        IReadOnlyList<UiSessionInfo> FindOwnSessionsElsewhere(
            IEnumerable<UiSessionInfo> roster,
            UiSessionInfo currentSession);
    }

    /// <summary>
    /// Outcome of <see cref="IUiSessionStateService.TryAdmitSettingsWindow"/>.
    /// </summary>
    public enum SettingsWindowAdmission
    {
        /// <summary>The caller now holds the Settings window slot and should show its window.</summary>
        Admitted,

        /// <summary>Another Settings window is already open; the caller should bail silently.</summary>
        AlreadyOpen,

        /// <summary>
        /// The single-window guarantee could not be enforced (internal error). The caller may proceed
        /// but this instance is outside the guarantee.
        /// </summary>
        Unenforced
    }
}
