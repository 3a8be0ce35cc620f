/*
 * Register makes one attempt per process to load a named focus-visual Style from a resource
 * dictionary and install it, through OverrideMetadata, as the default FocusVisualStyle for Control
 * and its derived types. A missing style or any exception is logged when a logger factory was
 * passed, and in both cases the framework default stays in place.
 */
using System;
using System.Windows;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace CalteVan.Behaviors
{
    internal static class DefaultFocusVisual
    {
        internal const string FocusVisualStylesUri = "/RallaTix-UI;component/Styles/FocusVisualStyles.xaml";
        internal const string StandardControlFocusVisualKey = "StandardControlFocusVisual";
        private static readonly object SyncRoot = new object();
        private static bool _registered;

        public static void Register(ILoggerFactory loggerFactory = null)
        {
            lock (SyncRoot)
            {
                if (_registered)
                {
                    return;
                }

                // The flag is set before the attempt, so a failed load is not retried by later
                // calls; a second OverrideMetadata call for the same type would also throw.
                _registered = true;

                var logger = loggerFactory?.CreateInstance(nameof(DefaultFocusVisual));

                try
                {
                    var focusVisual = LoadStandardControlFocusVisual();
                    if (focusVisual == null)
                    {
                        logger?.LogError(
                            $"{StandardControlFocusVisualKey} was not found in {FocusVisualStylesUri}. "
                            + "Controls that do not set FocusVisualStyle keep the WPF default focus rectangle, "
                            + "which is invisible on the HighContrast black background.");
                        return;
                    }

                    FrameworkElement.FocusVisualStyleProperty.OverrideMetadata(
                        typeof(System.Windows.Controls.Control),
                        new FrameworkPropertyMetadata(focusVisual));

                    logger?.LogDebug(
                        $"Default focus visual for Control replaced with {StandardControlFocusVisualKey}.");
                }
                catch (Exception ex)
                {
                    logger?.LogException(
                        "Failed to replace the default focus visual. Controls that do not set FocusVisualStyle "
                        + "keep the WPF default focus rectangle.",
                        ex);
                }
            }
        }

        internal static Style LoadStandardControlFocusVisual()
        {
            var dictionary = Application.LoadComponent(
                new Uri(FocusVisualStylesUri, UriKind.Relative)) as ResourceDictionary;

            // A missing key gives null from the dictionary indexer, and a value that is not a
            // Style also becomes null; both cases take the logged early return in Register.
            var style = dictionary?[StandardControlFocusVisualKey] as Style;
            // Sealing makes the style read-only before it becomes the shared default for every
            // Control.
            style?.Seal();
            return style;
        }
    }
}
