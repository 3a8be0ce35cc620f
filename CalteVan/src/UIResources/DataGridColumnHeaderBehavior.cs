using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace CalteVan.UIResources
{
    /// <summary>
    /// Provides behaviors for DataGridColumnHeader elements.
    /// Opens a column header's context menu when the header is right-clicked.
    /// </summary>
    public static class DataGridColumnHeaderBehavior
    {
        /// <summary>
        /// Dependency property to enable right-click highlighting.
        /// </summary>
        public static readonly DependencyProperty EnableRightClickHighlightProperty =
            DependencyProperty.RegisterAttached(
                "EnableRightClickHighlight",
                typeof(bool),
                typeof(DataGridColumnHeaderBehavior),
                new PropertyMetadata(false, OnEnableRightClickHighlightChanged));

        /// <summary>
        /// Gets the EnableRightClickHighlight value.
        /// </summary>
        public static bool GetEnableRightClickHighlight(DependencyObject obj)
        {
            return (bool)obj.GetValue(EnableRightClickHighlightProperty);
        }

        /// <summary>
        /// Sets the EnableRightClickHighlight value.
        /// </summary>
        public static void SetEnableRightClickHighlight(DependencyObject obj, bool value)
        {
            obj.SetValue(EnableRightClickHighlightProperty, value);
        }

        /// <summary>
        /// Called when EnableRightClickHighlight property changes.
        /// </summary>
        private static void OnEnableRightClickHighlightChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is DataGrid dataGrid)
            {
                if ((bool)e.NewValue)
                {
                    // The Preview (tunnelling) event is used so the header is handled before child
                    // elements or the grid react to the right-click.
                    dataGrid.PreviewMouseRightButtonDown += DataGrid_PreviewMouseRightButtonDown;
                }
                else
                {
                    dataGrid.PreviewMouseRightButtonDown -= DataGrid_PreviewMouseRightButtonDown;
                }
            }
        }

        /// <summary>
        /// Called when mouse right button is pressed over the DataGrid.
        /// </summary>
        private static void DataGrid_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (!(sender is DataGrid dataGrid))
                return;

            // Get the position relative to the DataGrid
            Point dataGridPos = e.GetPosition(dataGrid);
            
            // Try to find header directly
            DataGridColumnHeader header = FindVisualParent<DataGridColumnHeader>(e.OriginalSource as DependencyObject);
            
            // If not found, search all headers
            if (header == null)
            {
                // The position search is a fallback for clicks that land just outside a header's
                // own visual, such as a gap between headers.
                header = FindHeaderAtPosition(dataGrid, dataGridPos);
            }
            
            // Headers without a ContextMenu are ignored and the click continues to its normal
            // handling.
            if (header != null && header.ContextMenu != null)
            {
                // Directly set focus and show the context menu
                header.Focus();
                
                // Set the placement target to the header
                header.ContextMenu.PlacementTarget = header;
                // MousePoint opens the menu at the cursor rather than at an edge of the header.
                header.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.MousePoint;
                
                // Show the context menu
                header.ContextMenu.IsOpen = true;
                
                // Mark the event as handled to prevent the default context menu
                e.Handled = true;
            }
        }

        /// <summary>
        /// Finds all visual children of the specified type.
        /// </summary>
        private static IEnumerable<T> FindVisualChildren<T>(DependencyObject parent) where T : DependencyObject
        {
            if (parent == null)
                yield break;

            int childCount = VisualTreeHelper.GetChildrenCount(parent);

            for (int i = 0; i < childCount; i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);

                // Both matches and their descendants are returned, so nested headers are listed
                // too, in depth-first order.
                if (child is T castedChild)
                    yield return castedChild;

                foreach (T childOfChild in FindVisualChildren<T>(child))
                    yield return childOfChild;
            }
        }
        
        /// <summary>
        /// Finds a DataGridColumnHeader at the specified position.
        /// </summary>
        private static DataGridColumnHeader FindHeaderAtPosition(DataGrid dataGrid, Point position)
        {
            // Get all headers in the DataGrid
            var headers = FindVisualChildren<DataGridColumnHeader>(dataGrid);
            
            foreach (var header in headers)
            {
                // Get the header bounds relative to the DataGrid
                var headerTransform = header.TransformToAncestor(dataGrid);
                // The header's local bounds are mapped into DataGrid coordinates so they can be
                // compared with the click position.
                var headerRect = headerTransform.TransformBounds(new Rect(0, 0, header.ActualWidth, header.ActualHeight));
                
                // Check if the position is within this header's bounds
                // Add some padding to make it easier to trigger the context menu
                var paddedRect = new Rect(
                    headerRect.Left - 3,
                    headerRect.Top - 5,
                    headerRect.Width + 6,
                    headerRect.Height + 5 + 0
                );
                
                // The first header in tree order whose padded box contains the point wins, so
                // overlapping padded boxes favour the earlier header.
                if (paddedRect.Contains(position))
                {
                    return header;
                }
            }
            
            return null;
        }
        
        /// <summary>
        /// Finds a parent of the specified type in the visual tree.
        /// </summary>
        private static T FindVisualParent<T>(DependencyObject child) where T : DependencyObject
        {
            // Prevent null reference exception
            if (child == null)
                return null;

            // Any exception while walking the tree is caught and returns null, which the caller
            // treats as "no header here".
            try
            {
                while (child != null)
                {
                    // Check if the current child is of the type we're looking for
                    if (child is T parent)
                        return parent;

                    // Try to get the visual parent
                    if (child is Visual || child is System.Windows.Media.Media3D.Visual3D)
                    {
                        // Visual and Visual3D nodes use the visual parent; content elements such
                        // as Run have no visual parent and use their logical parent instead.
                        child = VisualTreeHelper.GetParent(child);
                    }
                    else
                    {
                        // If child is not a visual, try to get the logical parent
                        if (child is FrameworkContentElement contentElement)
                        {
                            child = contentElement.Parent;
                        }
                        else
                        {
                            child = LogicalTreeHelper.GetParent(child);
                        }
                    }
                }
            }
            catch
            {
                // If any error occurs, just return null
                return null;
            }

            return null;
        }
    }
}
