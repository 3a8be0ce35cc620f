/*
 * Every ToolTipOpening raised on a framework element or a content element goes through one shared
 * handler. The handler reads the owner's ToolTip value, marks the event handled when IsEmpty finds
 * no text, and writes a debug line for owners whose automation name marks them as certificate
 * tooltip owners. The logger lives in a static field that both registrations use.
 */
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace CalteVan.Behaviors
{
    // Suppresses tooltips whose content is missing, empty or whitespace (directly, or
    // inside a ToolTip or TextBlock) by handling ToolTipOpening before ToolTipService
    // creates a popup for it. One class handler is registered for FrameworkElement
    // and one for FrameworkContentElement.
    internal static class EmptyToolTipSuppressor
    {
        private static readonly object SyncRoot = new object();
        private static VelverenLogger? _logger;
        private static bool _registered;

        public static void Register(ILoggerFactory? loggerFactory = null)
        {
            lock (SyncRoot)
            {
                // The logger is filled before the registered check, so a later call with a factory
                // still supplies one when the first call had none.
                _logger ??= loggerFactory?.CreateInstance(nameof(EmptyToolTipSuppressor));
                if (_registered)
                {
                    return;
                }

                var handler = new ToolTipEventHandler(OnToolTipOpening);
                EventManager.RegisterClassHandler(
                    typeof(FrameworkElement),
                    ToolTipService.ToolTipOpeningEvent,
                    handler);
                EventManager.RegisterClassHandler(
                    typeof(FrameworkContentElement),
                    ToolTipService.ToolTipOpeningEvent,
                    handler);

                _registered = true;
                _logger?.LogDebug(
                    "Empty tooltip suppression registered for FrameworkElement and FrameworkContentElement.");
            }
        }

        private static void OnToolTipOpening(object sender, ToolTipEventArgs e)
        {
            if (!(sender is DependencyObject owner))
            {
                return;
            }

            // The check runs on the raw value assigned to the owner, whether that is a string, a
            // ToolTip or other content.
            var resolved = ToolTipService.GetToolTip(owner);
            var isEmpty = IsEmpty(resolved);

            if (IsCertificateTooltipOwner(owner))
            {
                _logger?.LogDebug(
                    "EmptyToolTipSuppressor: certificate tooltip owner observed ToolTip type="
                    + $"'{resolved?.GetType().Name ?? "null"}', value='{Describe(resolved)}', isEmpty={isEmpty}");
            }

            if (isEmpty)
            {
                // Handling ToolTipOpening stops the tooltip from being shown; non-empty content
                // leaves the event unhandled, so ToolTipService goes on to show it.
                e.Handled = true;
            }
        }

        // Certificate tooltip owners are identified by an automation name containing "certificate".
        private static bool IsCertificateTooltipOwner(DependencyObject owner)
        {
            var name = AutomationProperties.GetName(owner);
            return !string.IsNullOrEmpty(name) && name.IndexOf("certificate", System.StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private static string Describe(object? toolTip)
        {
            // Follows the same cases as IsEmpty, so the logged value is the text the emptiness
            // test looked at.
            switch (toolTip)
            {
                case null:
                    return "<null>";
                case string s:
                    return s;
                case ToolTip tip:
                    return Describe(tip.Content);
                case TextBlock textBlock:
                    return textBlock.Text;
                default:
                    return toolTip.ToString() ?? string.Empty;
            }
        }

        internal static bool IsEmpty(object? toolTip)
        {
            switch (toolTip)
            {
                case null:
                    return true;
                case string s:
                    // A string made only of spaces or line breaks counts as empty.
                    return string.IsNullOrWhiteSpace(s);
                case ToolTip tip:
                    // A ToolTip is judged by its Content, recursively, so a ToolTip wrapping a
                    // ToolTip wrapping " " is empty.
                    return IsEmpty(tip.Content);
                case TextBlock textBlock:
                    return string.IsNullOrWhiteSpace(textBlock.Text);
                default:
                    // Any other content, such as a panel or an image, counts as non-empty without
                    // any look at what it renders.
                    return false;
            }
        }
    }
}
