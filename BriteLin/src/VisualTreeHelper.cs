using System.Collections.Generic;
using System.Windows;

namespace BriteLin
{
    /// <summary>
    /// Finds the elements of one type below a control, such as the group expanders of the CVE grid.
    /// </summary>
    internal static class VisualTreeHelper
    {
        /// <summary>
        /// Every descendant of <paramref name="parent"/> of type T, depth first. Only elements that
        /// are shown (realized) are in the visual tree.
        /// </summary>
        public static IEnumerable<T> GetVisualChildren<T>(DependencyObject parent) where T : DependencyObject
        {
            if (parent == null)
                yield break;
            int count = System.Windows.Media.VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < count; i++)
            {
                DependencyObject child = System.Windows.Media.VisualTreeHelper.GetChild(parent, i);
                if (child is T match)
                    yield return match;
                foreach (T descendant in GetVisualChildren<T>(child))
                    yield return descendant;
            }
        }
    }
}
