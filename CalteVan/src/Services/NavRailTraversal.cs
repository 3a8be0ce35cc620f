using System.Collections.Generic;
using System.Windows.Input;

namespace CalteVan.Services
{
    /// <summary>
    /// The index arithmetic of the settings window's navigation rail: which key steps where.
    /// Indexes count the rail's navigable items; -1 means past the last item (into the content)
    /// and -2 means no step applies (the key is left to WPF).
    /// </summary>
    public static class NavRailTraversal
    {
        /// <summary>Ctrl+Tab / Ctrl+PageDown switch to the next page, with Shift or PageUp to the previous one.</summary>
        public static bool IsPageSwitchGesture(Key key, ModifierKeys modifiers, out bool backward)
        {
            backward = false;
            if ((modifiers & ModifierKeys.Control) == 0)
            {
                return false;
            }

            switch (key)
            {
                case Key.Tab:
                    backward = (modifiers & ModifierKeys.Shift) != 0;
                    return true;
                case Key.PageDown:
                    return true;
                case Key.PageUp:
                    backward = true;
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>Up and Shift+Tab step backward; Tab steps forward.</summary>
        public static bool IsBackwardStep(Key key, ModifierKeys modifiers) =>
            key == Key.Up || (key == Key.Tab && (modifiers & ModifierKeys.Shift) != 0);

        /// <summary>One step from the current item: before the first gives -2, after the last -1.</summary>
        public static int Resolve(int currentIndex, int count, bool backward)
        {
            if (backward)
            {
                return currentIndex - 1 >= 0 ? currentIndex - 1 : -2;
            }

            return currentIndex + 1 < count ? currentIndex + 1 : -1;
        }

        /// <summary>A backward step that would land on the group header it is leaving goes one further.</summary>
        public static int StepOverRedirectingHeader(int nextIndex, int count, bool inTransitToDefaultSubTab)
        {
            if (!inTransitToDefaultSubTab)
            {
                return nextIndex;
            }

            return Resolve(nextIndex, count, backward: true);
        }

        /// <summary>
        /// The next (or previous) page from the current item, wrapping around the rail; items that
        /// are not pages are skipped. -2 when no other page exists.
        /// </summary>
        public static int ResolvePageStep(int currentIndex, IReadOnlyList<bool> panelBoundary, bool backward)
        {
            int count = panelBoundary?.Count ?? 0;
            if (count == 0)
            {
                return -2;
            }

            int index = currentIndex < 0 ? (backward ? count : -1) : currentIndex;
            for (int step = 0; step < count; step++)
            {
                index = ((backward ? index - 1 : index + 1) % count + count) % count;
                if (index != currentIndex && panelBoundary[index])
                {
                    return index;
                }
            }

            return -2;
        }

        /// <summary>The last sub item of a group just revealed below its header; -2 when it has none.</summary>
        public static int ResolveRevealedGroupTail(int headerIndex, int subItemCount, int count)
        {
            int tail = headerIndex + subItemCount;
            return subItemCount > 0 && tail < count ? tail : -2;
        }
    }
}
