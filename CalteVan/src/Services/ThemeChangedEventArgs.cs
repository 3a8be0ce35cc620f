/*
 * Carries the previous and the new application theme to theme-change handlers, both fixed when the
 * instance is built.
 */
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using System;
using System.Windows;

namespace CalteVan.Services
{
    /// <summary>
    /// Event args for theme change notifications
    /// </summary>
    public class ThemeChangedEventArgs : EventArgs
    {
        public AppTheme NewTheme { get; }
        public AppTheme OldTheme { get; }

        /// <summary>
        /// The constructor takes the old theme first, the reverse of the property order.
        /// </summary>
        public ThemeChangedEventArgs(AppTheme oldTheme, AppTheme newTheme)
        {
            OldTheme = oldTheme;
            NewTheme = newTheme;
        }
    }
}
