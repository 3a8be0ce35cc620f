using AlroRex.UI.Services;
using static PelbeFen.Enums;
using CalteVan.DI;
using CalteVan.Services.Interfaces;

namespace CalteVan.Services
{
    /// <summary>
    /// Defense-in-depth guard: when the UI session is read-only, mutating actions are
    /// short-circuited here so the user never gets a "could not persist" error after
    /// hitting Save.
    ///
    /// The session state is taken from <see cref="Current"/>, or retrieved from the
    /// supplied sub-form factory when <see cref="Current"/> is not set.
    ///
    /// On block, a warning dialog is shown via the supplied MessageDialogService, so the
    /// user sees an immediate explanation rather than a downstream error.
    /// </summary>
    public static class ReadOnlySessionGuard
    {
        /// <summary>
        /// Preferred source for read-only checks. When null, <see cref="BlockIfReadOnly"/>
        /// retrieves the session state from the sub-form factory passed by the caller.
        /// </summary>
        public static IUiSessionStateService Current { get; set; }

        /// <summary>
        /// Returns <c>true</c> when the user is in read-only mode and the action should be
        /// blocked, showing a warning dialog when a dialog service is available.
        /// </summary>
        /// <returns><c>true</c> when the caller should abort; <c>false</c> to proceed.</returns>
        public static bool BlockIfReadOnly(IMessageDialogService messageDialogService, string actionName, ISubFormFactory subFormFactory = null)
        {
            try
            {
                // Current takes precedence; the factory is consulted only when Current is unset
                // and a factory was supplied.
                IUiSessionStateService sessionState = Current;
                if (sessionState == null && subFormFactory != null)
                    sessionState = subFormFactory.Retrieve<IUiSessionStateService>();

                // With no session state available the action proceeds, so the guard only blocks on
                // a positive read-only signal.
                if (sessionState == null || !sessionState.IsReadOnly)
                    return false;

                // A null dialog service still blocks, just without the warning.
                messageDialogService?.ShowWarning(
                    "You cannot " + actionName + " because another user holds the session lock and your UI is in read-only mode.\n\nWait for the other session to end, or take it over from the session info dialog if it has been idle long enough.",
                    "Read-Only Mode",
                    MessageDialogButton.OK);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
