using System;
using System.Collections.Generic;
using System.Windows;

namespace CalteVan.Services
{
    /// <summary>
    /// Keeps one window of a kind open at a time (the App Managers, the CVE import wizard): a
    /// second request brings the open window to the front instead of creating another.
    /// </summary>
    public static class SingletonWindowManager
    {
        private static readonly Dictionary<Type, Window> OpenWindows = new Dictionary<Type, Window>();

        /// <summary>
        /// Focuses the open window of type <typeparamref name="TWindow"/>; otherwise creates one with
        /// <paramref name="factory"/> and shows it (modeless).
        /// </summary>
        public static TWindow ShowOrFocus<TWindow>(Func<TWindow> factory) where TWindow : Window
        {
            if (OpenWindows.TryGetValue(typeof(TWindow), out Window open))
            {
                if (open.WindowState == WindowState.Minimized)
                {
                    open.WindowState = WindowState.Normal;
                }

                open.Activate();
                return (TWindow)open;
            }

            TWindow window = factory();
            if (window is null)
            {
                return null;
            }

            OpenWindows[typeof(TWindow)] = window;
            window.Closed += (_, _) => OpenWindows.Remove(typeof(TWindow));
            window.Show();
            return window;
        }
    }
}
