using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using TordeNia;
using CalteVan.UIResources;

namespace CalteVan
{
    /// <summary>
    /// SDP details window code-behind.
    /// </summary>
    public partial class SdpDetailsView : BaseWindow
    {
        /// <summary>
        /// Menu text is replaced per column when the context menu opens, e.g. "Copy Status value".
        /// </summary>
        public static readonly RoutedUICommand CopyCellCommand = new("Copy header name", "CopyCellCommand", typeof(SdpDetailsView));
        public static readonly RoutedUICommand CopyRowCommand = new("Copy row", "CopyRowCommand", typeof(SdpDetailsView));

        /// <summary>
        ///     Constructor.
        /// </summary>
        public SdpDetailsView()
        {
            InitializeComponent();

            // Attach context menu opening to update header dynamically
            SdpDataGrid.ContextMenuOpening += SdpDataGrid_ContextMenuOpening;
            // Ensure right-click sets current cell first
            SdpDataGrid.PreviewMouseRightButtonDown += SdpDataGrid_PreviewMouseRightButtonDown;
        }

        /// <summary>
        /// Moves the window when the user drags the header area.
        /// </summary>
        private void Header_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }

        /// <summary>
        /// On right-click, move the current cell to the cell under the cursor before the context menu opens.
        /// </summary>
        private void SdpDataGrid_PreviewMouseRightButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Walks up from the clicked element to its DataGridCell; content elements such as Run
            // have no visual parent, so their logical Parent is used.
            var depObj = e.OriginalSource as DependencyObject;
            DataGridCell? cell = null;
            while (depObj != null && cell == null)
            {
                cell = depObj as DataGridCell;
                if (cell == null)
                {
                    depObj = depObj is FrameworkContentElement fce ? fce.Parent : VisualTreeHelper.GetParent(depObj);
                }
            }
            // Setting the current cell here makes both copy commands act on the right-clicked
            // cell, not the previously focused one.
            if (cell?.Column != null)
            {
                SdpDataGrid.CurrentCell = new DataGridCellInfo(cell);
            }
        }

        /// <summary>
        /// Resolve the value for a given column and logical item.
        /// Prefer binding path; then SortMemberPath; then property by header.
        /// </summary>
        private static object? GetValueForColumn(object item, DataGridColumn column)
        {
            // Prefer binding path or SortMemberPath for robustness
            if (column is DataGridBoundColumn boundColumn)
            {
                // Resolution order: binding path, then SortMemberPath, then a property named like
                // the header; an empty string if all fail.
                if (boundColumn.Binding is System.Windows.Data.Binding binding && binding.Path != null && !string.IsNullOrWhiteSpace(binding.Path.Path))
                    return EvaluatePath(item, binding.Path.Path);
            }

            string? sortPath = null;
            if (column is DataGridBoundColumn bc && !string.IsNullOrWhiteSpace(bc.SortMemberPath))
                sortPath = bc.SortMemberPath;
            else if (column is DataGridTemplateColumn tc && !string.IsNullOrWhiteSpace(tc.SortMemberPath))
                sortPath = tc.SortMemberPath;

            if (!string.IsNullOrWhiteSpace(sortPath))
                return EvaluatePath(item, sortPath);

            // Next: property by header text
            var header = column.Header?.ToString();
            if (!string.IsNullOrWhiteSpace(header))
            {
                // A header with spaces cannot match a property name, so this step only helps when
                // the header equals the property name.
                var byName = EvaluatePath(item, header);
                if (byName != null)
                    return byName;
            }

            // Empty string instead of null so row copies keep one tab-separated slot per column.
            return string.Empty;
        }

        /// <summary>
        ///     Context menu opening handler to update the dynamic menu item header based on clicked cell.
        /// </summary>
        private void SdpDataGrid_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // Update the header if the context menu target is a valid cell with a column.
            var originalSource = e.OriginalSource as DependencyObject;
            DataGridCell? cell = null;
            while (originalSource != null && cell == null)
            {
                cell = originalSource as DataGridCell;
                if (cell == null)
                {
                    originalSource = originalSource is FrameworkContentElement fce ? fce.Parent : VisualTreeHelper.GetParent(originalSource);
                }
            }

            if (cell?.Column != null)
            {
                var menu = SdpDataGrid.ContextMenu;
                // Assumes the first menu item is the copy-cell entry, matching the order declared
                // in the XAML.
                if (menu?.Items.Count > 0 && menu.Items[0] is MenuItem copyCellItem)
                {
                    var columnHeader = cell.Column.Header?.ToString() ?? "cell";
                    copyCellItem.Header = $"Copy {columnHeader} value";
                }
            }
        }

        /// <summary>
        /// Update the first context menu item header to reflect the current column when menu opens.
        /// </summary>
        private void ContextMenu_Opened(object sender, RoutedEventArgs e)
        {
            if (sender is ContextMenu menu)
            {
                // Use the current cell's column
                if (SdpDataGrid.CurrentCell.Column != null && menu.Items.Count > 0 && menu.Items[0] is MenuItem copyCellItem)
                {
                    var columnHeader = SdpDataGrid.CurrentCell.Column.Header?.ToString() ?? "cell";
                    copyCellItem.Header = $"Copy {columnHeader} value";
                }
            }
        }

        /// <summary>
        /// Determines whether Copy/CopyRow can execute. Returns true when there's a valid current cell 
        /// or a current/selected item, and the grid has a non-zero item count.
        /// </summary>
        private void Copy_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Both commands are disabled without rows or without a current column, even if an item
            // is selected.
            if (SdpDataGrid == null || SdpDataGrid.Items.Count == 0 || SdpDataGrid.CurrentCell.Column == null)
            {
                e.CanExecute = false;
                return;
            }

            if (SdpDataGrid.CurrentItem != null)
            {
                e.CanExecute = true;
                return;
            }

            try
            {
                var cell = SdpDataGrid.CurrentCell;
                // Accessing the current cell can throw while the grid is changing; that is treated
                // as no cell.
                if (cell.IsValid && cell.Item != null)
                {
                    e.CanExecute = true;
                    return;
                }
            }
            catch
            {
                // ignore - treat as no valid cell
            }

            e.CanExecute = false;
        }

        /// <summary>
        ///     Execute copy cell command: copies the cell value of current cell's column.
        /// </summary>
        private void CopyCell_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                if (SdpDataGrid.CurrentCell.IsValid)
                {
                    var item = SdpDataGrid.CurrentItem ?? SdpDataGrid.CurrentCell.Item;
                    if (item != null)
                    {
                        var value = SafeGetString(GetValueForColumn(item, SdpDataGrid.CurrentCell.Column));
                        // Blank values leave the clipboard unchanged instead of clearing it.
                        if (!string.IsNullOrWhiteSpace(value))
                        {
                            Clipboard.SetText(value);
                        }
                    }
                }
            }
            catch
            {
                // ignore clipboard errors
            }
        }

        /// <summary>
        ///     Execute copy row command: copies the entire current row.
        /// </summary>
        private void CopyRow_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                var item = SdpDataGrid.CurrentItem;
                if (item == null)
                {
                    if (SdpDataGrid.CurrentCell.IsValid)
                        item = SdpDataGrid.CurrentCell.Item;
                }

                if (item != null)
                {
                    // For each visible column: resolve the column value
                    var values = SdpDataGrid.Columns
                        .Where(c => c.Visibility == Visibility.Visible)
                        .Select(c => SafeGetString(GetValueForColumn(item, c)))
                        .ToArray();

                    var text = string.Join("\t", values);
                    if (!string.IsNullOrWhiteSpace(text))
                    {
                        Clipboard.SetText(text);
                    }
                }
            }
            catch
            {
                // ignore clipboard errors
            }
        }

        static T? FindChild<T>(DependencyObject parent) where T : DependencyObject
        {
            if (parent == null) return null;
            var count = VisualTreeHelper.GetChildrenCount(parent);
            for (var i = 0; i < count; i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);
                if (child is T t) return t;
                var result = FindChild<T>(child);
                if (result != null) return result;
            }
            return null;
        }

        static T? FindVisualParent<T>(DependencyObject child) where T : DependencyObject
        {
            var parent = VisualTreeHelper.GetParent(child);
            while (parent != null && !(parent is T))
                parent = VisualTreeHelper.GetParent(parent);
            return parent as T;
        }

        /// <summary>
        /// Attempts to evaluate a property path on the target object.
        /// Supports simple dotted paths (e.g., "Prop.SubProp").
        /// </summary>
        private static object? EvaluatePath(object source, string path)
        {
            try
            {
                object? current = source;
                // Each dotted segment is read as a public instance property matched
                // case-insensitively; a null link, unknown property or getter exception yields
                // null.
                foreach (var part in path.Split('.'))
                {
                    if (current == null)
                        return null;

                    var type = current.GetType();
                    var prop = type.GetProperty(part, System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.IgnoreCase);
                    if (prop == null)
                        return null;

                    current = prop.GetValue(current);
                }

                return current;
            }
            catch
            {
                return null;
            }
        }

        private static string SafeGetString(object? value)
        {
            // Null becomes an empty string so callers can join or test the result without null
            // checks.
            return value?.ToString() ?? string.Empty;
        }
    }
}
