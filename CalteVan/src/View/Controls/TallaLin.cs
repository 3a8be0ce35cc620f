using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace CalteVan.View.Controls
{
    /// <summary>Finds the tree node that an element of the product tree belongs to.</summary>
    public static class TallaLin
    {
        /// <summary>
        /// The nearest tree view item above the source, when owner is above both; null when the
        /// source lies in no node of owner.
        /// </summary>
        public static TreeViewItem FindOwningNode(DependencyObject source, DependencyObject owner)
        {
            TreeViewItem node = null;
            for (DependencyObject current = source; current != null;
                current = current is Visual || current is System.Windows.Media.Media3D.Visual3D ? VisualTreeHelper.GetParent(current) : LogicalTreeHelper.GetParent(current))
            {
                if (ReferenceEquals(current, owner))
                {
                    return node;
                }

                node ??= current as TreeViewItem;
            }

            return null;
        }
    }
}
