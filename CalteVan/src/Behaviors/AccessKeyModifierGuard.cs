using System.Windows;
using System.Windows.Input;

namespace CalteVan.Behaviors
{
    // Access keys (the underlined letters of labels and buttons) fire only together with Alt, so a
    // letter typed while a button or list has focus doesn't press another control.
    internal static class AccessKeyModifierGuard
    {
        private static readonly object SyncRoot = new object();
        private static bool _registered;

        public static void Register()
        {
            lock (SyncRoot)
            {
                if (_registered)
                {
                    return;
                }

                EventManager.RegisterClassHandler(
                    typeof(UIElement),
                    AccessKeyManager.AccessKeyPressedEvent,
                    new AccessKeyPressedEventHandler(OnAccessKeyPressed));
                _registered = true;
            }
        }

        private static void OnAccessKeyPressed(object sender, AccessKeyPressedEventArgs e)
        {
            if (!e.Handled && e.Scope == null && (Keyboard.Modifiers & ModifierKeys.Alt) != ModifierKeys.Alt)
            {
                e.Target = null;
                e.Handled = true;
            }
        }
    }
}
