/*
 * Register adds, once, a class handler for Hyperlink tooltip openings that calls Anchor. Anchor
 * finds the TextBlock hosting the link, measures the rectangle of the link's first character, and
 * sets the link's placement target, Relative mode and offsets from that rectangle. When any step
 * fails, the link's placement properties are left as they were.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;

namespace CalteVan.Behaviors
{
    // Places the tooltip of a hyperlink inside a TextBlock just below the link's
    // first character, relative to the hosting TextBlock.
    internal static class HyperlinkToolTipPlacement
    {
        private const double GapBelowLink = 2d;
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
                    typeof(Hyperlink),
                    ToolTipService.ToolTipOpeningEvent,
                    new ToolTipEventHandler(OnToolTipOpening));
                _registered = true;
            }
        }

        private static void OnToolTipOpening(object sender, ToolTipEventArgs e)
        {
            Anchor(sender as Hyperlink);
        }

        internal static bool Anchor(Hyperlink? link)
        {
            if (link == null)
            {
                return false;
            }

            var host = FindTextBlockHost(link);
            if (host == null)
            {
                return false;
            }

            Rect linkRect;
            try
            {
                // The rectangle is in the coordinates of the element hosting the text, which is
                // why the TextBlock serves as the placement target.
                linkRect = link.ElementStart.GetCharacterRect(LogicalDirection.Forward);
            }
            catch (System.InvalidOperationException)
            {
                return false;
            }

            // Before layout the character rectangle can be empty or degenerate.
            if (linkRect.IsEmpty || linkRect.Height <= 0)
            {
                return false;
            }

            ToolTipService.SetPlacementTarget(link, host);
            ToolTipService.SetPlacement(link, PlacementMode.Relative);
            // Relative offsets are measured from the host's top-left corner: a first character
            // with Left 40 and Bottom 18 puts the tooltip 40 across and 20 down.
            ToolTipService.SetHorizontalOffset(link, linkRect.Left);
            ToolTipService.SetVerticalOffset(link, linkRect.Bottom + GapBelowLink);
            return true;
        }

        private static TextBlock? FindTextBlockHost(Hyperlink link)
        {
            DependencyObject? current = link;
            while (current != null)
            {
                // The nearest UIElement ancestor decides: only a TextBlock host is used.
                if (current is UIElement)
                {
                    // For a link inside a FlowDocument, the walk passes Paragraph and
                    // FlowDocument, which are not UIElements, and stops at the hosting control,
                    // which is not a TextBlock, so the result is null.
                    return current as TextBlock;
                }
                current = LogicalTreeHelper.GetParent(current);
            }
            return null;
        }
    }
}
