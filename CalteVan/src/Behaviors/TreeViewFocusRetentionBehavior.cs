using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace CalteVan.Behaviors
{
    /// <summary>
    /// Keeps a tree view's selected node across a refresh of its containers: the node is noted
    /// as the path of data items from the root, and the deepest node of that path that exists
    /// again afterwards is selected, without scrolling the tree.
    /// </summary>
    public static class TreeViewFocusRetentionBehavior
    {
        /// <summary>The realized container of a data item anywhere in the tree; null when it has none.</summary>
        public static TreeViewItem FindContainer(ItemsControl root, object item)
        {
            if (root == null || item == null)
            {
                return null;
            }

            foreach (TreeViewItem container in EnumerateRealizedContainers(root))
            {
                if (Equals(root.ItemContainerGenerator.ItemFromContainer(container), item) || Equals(container.DataContext, item))
                {
                    return container;
                }
            }

            return null;
        }

        /// <summary>The data items from the root down to the node.</summary>
        public static IReadOnlyList<object> BuildFocusPath(TreeViewItem item)
        {
            var path = new List<object>();
            for (DependencyObject container = item; container is TreeViewItem node;)
            {
                ItemsControl parent = ItemsControl.ItemsControlFromItemContainer(node);
                if (parent == null)
                {
                    break;
                }

                path.Insert(0, parent.ItemContainerGenerator.ItemFromContainer(node));
                container = parent;
            }

            return path;
        }

        /// <summary>The deepest realized node along the path; null when not even its first item has one.</summary>
        public static TreeViewItem ResolveRestoreTarget(ItemsControl root, IReadOnlyList<object> path)
        {
            TreeViewItem target = null;
            ItemsControl parent = root;
            foreach (object item in path ?? new List<object>())
            {
                if (!(parent?.ItemContainerGenerator.ContainerFromItem(item) is TreeViewItem container))
                {
                    break;
                }

                target = container;
                parent = container;
            }

            return target;
        }

        /// <summary>Selects the node (and focuses it when asked) while its bring-into-view request is swallowed.</summary>
        public static void RestoreWithoutScrolling(TreeViewItem item, bool moveFocus = true)
        {
            if (item == null)
            {
                return;
            }

            RequestBringIntoViewEventHandler swallow = (sender, e) => e.Handled = true;
            item.RequestBringIntoView += swallow;
            try
            {
                item.IsSelected = true;
                if (moveFocus)
                {
                    item.Focus();
                }
            }
            finally
            {
                item.RequestBringIntoView -= swallow;
            }
        }

        /// <summary>Every realized node, depth first.</summary>
        public static IEnumerable<TreeViewItem> EnumerateRealizedContainers(ItemsControl root)
        {
            if (root == null)
            {
                yield break;
            }

            foreach (object item in root.Items)
            {
                if (root.ItemContainerGenerator.ContainerFromItem(item) is TreeViewItem container)
                {
                    yield return container;
                    foreach (TreeViewItem child in EnumerateRealizedContainers(container))
                    {
                        yield return child;
                    }
                }
            }
        }
    }
}
