using AlroRex.UI.Services;
using CalteVan.DI;
using CalteVan.Services.Interfaces;

namespace CalteVan.Services
{
    /// <summary>
    /// One-liner guard for action handlers when the UI is in single-session read-only mode.
    /// </summary>
    public static class ReadOnlySessionGuard
    {
        /// <summary>Global accessor for the session state.</summary>
        public static IUiSessionStateService Current { get; set; }

        /// <summary>
        /// Returns <c>true</c> when the user is read-only. Shows a warning dialog when a dialog service is given.
        /// </summary>
        public static bool BlockIfReadOnly(IMessageDialogService messageDialogService, string actionName, ISubFormFactory subFormFactory = null)
        {
            try
            {
                // Current takes priority; the factory is only asked when Current is unset.
                var state = Current;
                if (state == null && subFormFactory != null)
                    state = subFormFactory.Retrieve<IUiSessionStateService>();
                // With no session state at all, the user counts as not read-only and the action
                // goes ahead.
                if (state == null || !state.IsReadOnly)
                    return false;

                messageDialogService?.ShowWarning(
                    "You cannot " + actionName + " because another user holds the session lock and your UI is in read-only mode.\n\n" +
                    "Wait for the other session to end, or take it over from the session info dialog if it has been idle long enough.",
                    "Read-Only Mode");
                // True tells the caller to stop, even when no dialog service was given and no
                // warning was shown.
                return true;
            }
            catch
            {
                // Any exception here lets the action proceed rather than block it.
                return false;
            }
        }

    }
}
