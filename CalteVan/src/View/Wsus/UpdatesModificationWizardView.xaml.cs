/*
 * Code-behind for a wizard window built around a DataGrid of updates. A double click on the header
 * toggles maximize, and a single press goes to SafeDragMove. The minimize, maximize and close
 * buttons act on WindowState or close the window. A right-click makes the clicked cell the grid's
 * CurrentCell, and the context menu opening then relabels its first item with that column's
 * header. The two copy commands read CurrentItem or CurrentCell and put either one value or a
 * tab-separated row on the clipboard. Values are read by reflection from the column's binding
 * path, its sort member path, or its header text.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace CalteVan.View.Wsus
{
    /// <summary>
    /// Interaction logic for UpdatesModificationWizardView.xaml
    /// </summary>
    public partial class UpdatesModificationWizardView
    {
        /// <summary>
        /// These are static routed commands, so markup can refer to them as members of this type.
        /// The first argument is the UI text and the second is the command name.
        /// </summary>
        public static readonly RoutedUICommand CopyCellCommand = new RoutedUICommand("Copy cell value", "CopyCellCommand", typeof(UpdatesModificationWizardView));
        public static readonly RoutedUICommand CopyRowCommand = new RoutedUICommand("Copy row", "CopyRowCommand", typeof(UpdatesModificationWizardView));

        public UpdatesModificationWizardView()
        {
            InitializeComponent();

            // The tooltip is refreshed on every state change, including changes not made through
            // ToggleMaximize.
            StateChanged += (s, e) => UpdateMaximizeButtonContent();

            // The right-button-down preview runs before the context menu opens, so the current
            // cell is already set when ContextMenuOpening fires.
            UpdatesDataGrid.ContextMenuOpening += UpdatesDataGrid_ContextMenuOpening;
            UpdatesDataGrid.PreviewMouseRightButtonDown += UpdatesDataGrid_PreviewMouseRightButtonDown;
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // A double click maximizes or restores instead of dragging. The return keeps
            // SafeDragMove from also running on that press.
            if (e.ClickCount == 2)
            {
                ToggleMaximize();
                return;
            }

            SafeDragMove(e);
        }

        private void MinimizeButton_Click(object sender, RoutedEventArgs e)
        {
            WindowState = WindowState.Minimized;
        }

        private void MaximizeButton_Click(object sender, RoutedEventArgs e)
        {
            ToggleMaximize();
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void ToggleMaximize()
        {
            // Only Maximized goes to Normal; both Normal and Minimized go to Maximized.
            WindowState = WindowState == WindowState.Maximized ? WindowState.Normal : WindowState.Maximized;
        }

        private void UpdateMaximizeButtonContent()
        {
            if (MaximizeButton != null)
            {
                // Only the tooltip follows the state: "Restore Down" while maximized, otherwise
                // "Maximize".
                MaximizeButton.ToolTip = WindowState == WindowState.Maximized ? "Restore Down" : "Maximize";
            }
        }

        /// <summary>
        /// Prepares the specific cell as current on right-mouse-down so the context menu commands resolve.
        /// </summary>
        private void UpdatesDataGrid_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // This walks up from the clicked element to the enclosing DataGridCell. Content
            // elements such as a Run are not Visuals, so their logical Parent is used;
            // VisualTreeHelper.GetParent throws for non-visual objects.
            DependencyObject source = e.OriginalSource as DependencyObject;

            DataGridCell cell = null;
            while (source != null && cell == null)
            {
                cell = source as DataGridCell;
                if (cell == null)
                {
                    FrameworkContentElement fce = source as FrameworkContentElement;
                    if (fce != null) source = fce.Parent;
                    else source = VisualTreeHelper.GetParent(source);
                }
            }

            // A click outside any cell ends the walk at null and leaves CurrentCell unchanged. The
            // event is not marked handled, so normal right-click processing continues.
            if (cell?.Column != null)
            {
                UpdatesDataGrid.CurrentCell = new DataGridCellInfo(cell);
            }
        }

        private void UpdatesDataGrid_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // This uses the same upward walk as the right-button handler, so both handlers resolve
            // the same cell.
            DependencyObject source = e.OriginalSource as DependencyObject;

            DataGridCell cell = null;
            while (source != null && cell == null)
            {
                cell = source as DataGridCell;
                if (cell == null)
                {
                    FrameworkContentElement fce = source as FrameworkContentElement;
                    if (fce != null) source = fce.Parent;
                    else source = VisualTreeHelper.GetParent(source);
                }
            }

            if (cell?.Column != null)
            {
                // The context menu belongs to the row, so the row is found among the cell's visual
                // ancestors, and item 0 is treated as the copy-cell entry. For example, a "Title"
                // column gives "Copy Title value", and a column with a null header gives "Copy
                // cell value".
                DataGridRow row = FindVisualParent<DataGridRow>(cell);
                if (row?.ContextMenu != null && row.ContextMenu.Items.Count > 0)
                {
                    MenuItem copyCellMenuItem = row.ContextMenu.Items[0] as MenuItem;
                    if (copyCellMenuItem != null)
                    {
                        string columnHeader = cell.Column.Header?.ToString() ?? "cell";
                        copyCellMenuItem.Header = $"Copy {columnHeader} value";
                    }
                }
            }
        }

        private void Copy_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Copying is disabled when there is no grid, no rows or no current column. Otherwise
            // it is enabled if CurrentItem is set or if the current cell is valid and has an item.
            if (UpdatesDataGrid == null || UpdatesDataGrid.Items.Count == 0 || UpdatesDataGrid.CurrentCell.Column == null)
            {
                e.CanExecute = false;
                return;
            }

            if (UpdatesDataGrid.CurrentItem != null)
            {
                e.CanExecute = true;
                return;
            }

            // Any exception while reading the current cell falls through to disabled.
            try
            {
                var currentCell = UpdatesDataGrid.CurrentCell;
                if (currentCell.IsValid && currentCell.Item != null)
                {
                    e.CanExecute = true;
                    return;
                }
            }
            catch
            {
            }

            e.CanExecute = false;
        }

        private void CopyCell_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                if (UpdatesDataGrid.CurrentCell.IsValid)
                {
                    // CurrentItem is preferred, and the cell's own item is used only when
                    // CurrentItem is null.
                    var item = UpdatesDataGrid.CurrentItem ?? UpdatesDataGrid.CurrentCell.Item;
                    if (item != null)
                    {
                        var cellValue = SafeGetString(GetValueForColumn(item, UpdatesDataGrid.CurrentCell.Column));
                        // A null, empty or whitespace value leaves the clipboard unchanged. Any
                        // exception, including one from Clipboard.SetText, is swallowed by the
                        // catch below.
                        if (!string.IsNullOrWhiteSpace(cellValue))
                        {
                            Clipboard.SetText(cellValue);
                        }
                    }
                }
            }
            catch
            {
            }
        }

        private void CopyRow_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                object item = UpdatesDataGrid.CurrentItem;
                if (item == null)
                {
                    if (UpdatesDataGrid.CurrentCell.IsValid)
                    {
                        item = UpdatesDataGrid.CurrentCell.Item;
                    }
                }

                if (item != null)
                {
                    // Hidden columns are skipped, and visible ones are taken in Columns collection
                    // order, which can differ from display order after the user reorders columns.
                    // For example, values "KB1", null and "Security" join to "KB1\t\tSecurity".
                    var values = UpdatesDataGrid.Columns
                        .Where(c => c.Visibility == Visibility.Visible)
                        .Select(c => SafeGetString(GetValueForColumn(item, c)))
                        .ToArray();

                    var rowText = string.Join("\t", values);
                    // Tabs count as whitespace, so a row whose visible values are all empty yields
                    // only tabs and is not copied.
                    if (!string.IsNullOrWhiteSpace(rowText))
                    {
                        Clipboard.SetText(rowText);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Evaluates the binding path or sort member path for the given column.
        /// Falls back to the column header property name when metadata paths are missing.
        /// </summary>
        private static object GetValueForColumn(object item, DataGridColumn column)
        {
            // Lookup order is the Binding path of a bound column, then a SortMemberPath from a
            // bound or template column, then the header used as a property name. Only a plain
            // Binding qualifies here. Converters and string formats are not applied, so the raw
            // property value comes back.
            if (column is DataGridBoundColumn boundColumn && boundColumn.Binding is Binding binding && binding.Path != null && !string.IsNullOrWhiteSpace(binding.Path.Path))
            {
                return EvaluatePath(item, binding.Path.Path);
            }

            string sortPath = null;
            if (column is DataGridBoundColumn bound && !string.IsNullOrWhiteSpace(bound.SortMemberPath))
            {
                sortPath = bound.SortMemberPath;
            }
            else if (column is DataGridTemplateColumn template && !string.IsNullOrWhiteSpace(template.SortMemberPath))
            {
                sortPath = template.SortMemberPath;
            }

            if (!string.IsNullOrWhiteSpace(sortPath))
            {
                return EvaluatePath(item, sortPath);
            }

            // For the header fallback, a header "Title" reads the item's Title property. A header
            // with spaces or with no matching property yields null, and the method ends with an
            // empty string.
            var header = column.Header?.ToString();
            if (!string.IsNullOrWhiteSpace(header))
            {
                var value = EvaluatePath(item, header);
                if (value != null)
                {
                    return value;
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Walks a dotted property path through the given source object.
        /// </summary>
        private static object EvaluatePath(object source, string path)
        {
            try
            {
                object current = source;
                // Each dotted segment names one public instance property, matched without regard
                // to case; for example, "Update.Title" reads the item's Update property and then
                // its Title. A null along the way, a missing property or any exception returns
                // null, and indexer syntax is not parsed.
                foreach (var part in path.Split('.'))
                {
                    if (current == null)
                    {
                        return null;
                    }

                    var type = current.GetType();
                    PropertyInfo property = type.GetProperty(part, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                    if (property == null)
                    {
                        return null;
                    }

                    current = property.GetValue(current, null);
                }

                return current;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Null maps to an empty string, so a row join still keeps a tab-separated slot for that
        /// column.
        /// </summary>
        private static string SafeGetString(object value)
        {
            if (value == null)
            {
                return string.Empty;
            }

            return value.ToString();
        }

        /// <summary>
        /// Returns the nearest visual ancestor of type T, not counting the child itself, or null if
        /// there is none.
        /// </summary>
        private static T FindVisualParent<T>(DependencyObject child) where T : DependencyObject
        {
            var parent = VisualTreeHelper.GetParent(child);
            while (parent != null && !(parent is T))
            {
                parent = VisualTreeHelper.GetParent(parent);
            }

            return parent as T;
        }
    }
}
