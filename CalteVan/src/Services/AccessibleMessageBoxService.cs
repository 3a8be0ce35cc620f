namespace CalteVan.Services
{
    using System;
    using AlroRex.UI.Services;
    using MsgBoxResult = PelbeFen.Enums.MessageDialogResult;
    using MsgBoxButton = PelbeFen.Enums.MessageDialogButton;
    /// <summary>
    /// WPF helper for displaying AccessibleMessageBox messages
    /// </summary>
    public static class AccessibleMessageBoxService
    {
        #region Private Fields

        /// <summary>
        /// Null means no accessible service is wired up and every dialog goes through the WPF
        /// MessageBox fallback.
        /// </summary>
        private static Func<IMessageDialogService>? _resolver;
        private static readonly object SyncRoot = new();

        #endregion Private Fields

        #region Public Methods

        /// <summary>
        /// Configures how the accessible message dialog implementation is resolved.
        /// Call once during app startup with a resolver that returns the Core message dialog service (or null).
        /// </summary>
        public static void SetResolver(Func<IMessageDialogService>? resolver)
        {
            // The lock makes a resolver swapped at any time visible to threads that are showing
            // dialogs.
            lock (SyncRoot)
            {
                _resolver = resolver;
            }
        }


        /// <summary>
        /// Returns true when the accessible message dialog service has been wired up via SetResolver.
        /// </summary>
        public static bool IsAccessibleDialogAvailable => TryResolve() != null;

        /// <summary>
        /// Shows the error.
        /// </summary>
        public static MsgBoxResult ShowError(string messageText, string caption) => ShowError(messageText, caption, MsgBoxButton.OK);

        /// <summary>
        /// Shows the error.
        /// </summary>
        public static MsgBoxResult ShowError(string messageText, string caption, MsgBoxButton button)
        {
            var service = TryResolve();
            if (service == null)
            {
                return ShowFallback(messageText, caption, button, isError: true);
            }

            return service.ShowError(messageText, caption, button);
        }

        /// <summary>
        /// Shows the warning.
        /// </summary>
        public static MsgBoxResult ShowWarning(string messageText, string caption, MsgBoxButton button)
        {
            var service = TryResolve();
            if (service == null)
            {
                return ShowFallback(messageText, caption, button, isError: false);
            }

            return service.ShowWarning(messageText, caption, button);
        }

        /// <summary>
        /// Shows the information.
        /// </summary>
        public static MsgBoxResult ShowInformation(string messageText, string caption, MsgBoxButton button)
        {
            var service = TryResolve();
            if (service == null)
            {
                return ShowFallback(messageText, caption, button, isError: false);
            }

            // No owner window is passed; the message is shown as a top-level dialog
            return service.ShowInformation(messageText, caption, button);
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Reads the resolver under the lock but invokes it outside, so a slow or re-entrant
        /// resolver never holds SyncRoot. Returns null when no resolver is set, the resolver
        /// throws, or it returns null; every caller then uses the WPF MessageBox.
        /// </summary>
        private static IMessageDialogService? TryResolve()
        {
            Func<IMessageDialogService>? resolver;
            lock (SyncRoot)
            {
                resolver = _resolver;
            }

            if (resolver == null)
            {
                return null;
            }

            try
            {
                // The resolver runs on every call, so each ShowError, ShowWarning, ShowInformation
                // and IsAccessibleDialogAvailable check gets whatever it returns at that moment.
                return resolver();
            }
            catch
            {
                // A misconfigured resolver must never crash the caller - fall back to a native MessageBox
                return null;
            }
        }

        /// <summary>
        /// The fallback has only two icons: Error when isError is true, otherwise Warning.
        /// Information calls also show the Warning icon here.
        /// </summary>
        private static MsgBoxResult ShowFallback(string messageText, string caption, MsgBoxButton button, bool isError)
        {
            var wpfResult = System.Windows.MessageBox.Show(
                messageText,
                caption,
                ToWpfButton(button),
                isError ? System.Windows.MessageBoxImage.Error : System.Windows.MessageBoxImage.Warning);
            return ToDialogResult(wpfResult);
        }

        /// <summary>
        /// Button values with no match here become a plain OK button.
        /// </summary>
        private static System.Windows.MessageBoxButton ToWpfButton(MsgBoxButton button) => button switch
        {
            MsgBoxButton.OKCancel => System.Windows.MessageBoxButton.OKCancel,
            MsgBoxButton.YesNo => System.Windows.MessageBoxButton.YesNo,
            MsgBoxButton.YesNoCancel => System.Windows.MessageBoxButton.YesNoCancel,
            _ => System.Windows.MessageBoxButton.OK,
        };

        /// <summary>
        /// Results with no match, such as a dialog closed with no button, map to MsgBoxResult.None.
        /// </summary>
        private static MsgBoxResult ToDialogResult(System.Windows.MessageBoxResult result) => result switch
        {
            System.Windows.MessageBoxResult.OK => MsgBoxResult.OK,
            System.Windows.MessageBoxResult.Cancel => MsgBoxResult.Cancel,
            System.Windows.MessageBoxResult.Yes => MsgBoxResult.Yes,
            System.Windows.MessageBoxResult.No => MsgBoxResult.No,
            _ => MsgBoxResult.None,
        };

        #endregion Private Methods
    }
}
