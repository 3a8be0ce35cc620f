/*
 * Wires keyboard, focus, selection and sorting handling onto a WPF DataGrid through attached
 * properties. Setting SelectionMode to Picker or Management runs Configure once the grid is
 * loaded. Configure sets shared focus properties, attaches the double-click behavior and
 * subscribes static focus and key handlers. It then applies either an extended-selection setup
 * with a checkbox column and picker styles, or a single-selection setup that removes that column
 * and adds the management behavior. Tab entry lands on the first visible column header or the
 * first row, headers get their own arrow, Home/End, sort and context-menu keys, and Up on the
 * first row returns to the headers. Static helpers turn Space and Enter with modifiers into row
 * actions on an ISelectionHost view model, keeping its SelectionAnchorIndex and an optional range
 * controller in step.
 */
using System;
using System.Collections.Generic;
using System.CodeDom;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Automation;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Media3D;
using System.Windows.Threading;
using Microsoft.Xaml.Behaviors;
using CalteVan.ViewModel;
using Point = System.Windows.Point;
using Cursors = System.Windows.Input.Cursors;

namespace CalteVan.UIResources
{
    /// <summary>
    /// Attached DataGrid behavior.
    /// <para>
    /// SelectionMode=Picker: Extended selection plus a checkbox column bound to IsSelected.
    /// </para>
    ///  <para>
    /// SelectionMode=Management: single selection through IsSelected, no checkbox column.
    /// </para>
    ///<para>
    /// SelectionMode=None: no wiring.
    /// </para>
    /// </summary>
    public static class DataGridSelectionBehavior
    {
        /// <summary>
        /// The change callback does the whole setup; the default None, or a later change back to
        /// None, returns before any wiring, so an earlier configuration stays in place.
        /// </summary>
        public static readonly DependencyProperty SelectionModeProperty =
            DependencyProperty.RegisterAttached("SelectionMode", typeof(DataGridSelectionMode),
                typeof(DataGridSelectionBehavior), new PropertyMetadata(DataGridSelectionMode.None, OnSelectionModeChanged));
        /// <summary>
        /// Read only by FocusKeyboardEntryTarget: when true, Tab entry tries the first data row
        /// before falling back to the header row.
        /// </summary>
        public static readonly DependencyProperty KeyboardEntryFocusesFirstRowProperty =
            DependencyProperty.RegisterAttached(
                "KeyboardEntryFocusesFirstRow",
                typeof(bool),
                typeof(DataGridSelectionBehavior),
                new PropertyMetadata(false));
        /// <summary>
        /// The checkbox cell's automation name; its binding has no path, so the row item itself
        /// fills the placeholder, e.g. an item whose ToString gives "Alpha" is announced as "Select
        /// Alpha".
        /// </summary>
        internal const string SelectionCellNameFormat = "Select {0}";
        /// <summary>
        /// Automation name for the selection column header, whose visible Header is an empty
        /// string.
        /// </summary>
        internal const string SelectionHeaderName = "Select";
        public static void SetSelectionMode(DependencyObject obj, DataGridSelectionMode value) => obj.SetValue(SelectionModeProperty, value);
        public static DataGridSelectionMode GetSelectionMode(DependencyObject obj) => (DataGridSelectionMode)obj.GetValue(SelectionModeProperty);
        public static void SetKeyboardEntryFocusesFirstRow(DependencyObject obj, bool value) =>
            obj.SetValue(KeyboardEntryFocusesFirstRowProperty, value);
        public static bool GetKeyboardEntryFocusesFirstRow(DependencyObject obj) =>
            (bool)obj.GetValue(KeyboardEntryFocusesFirstRowProperty);
        /// <summary>
        /// Only DataGrid targets are configured; on other elements the property is stored but has
        /// no effect.
        /// </summary>
        private static void OnSelectionModeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not DataGrid grid)
                return;
            var mode = (DataGridSelectionMode)e.NewValue;
            if (mode == DataGridSelectionMode.None)
                return;
            // Before load the setup waits for Loaded. The lambda stays subscribed, so later Loaded
            // events rerun Configure; the helpers it calls check for existing behaviors, columns
            // and handler subscriptions so reruns do not stack them.
            if (!grid.IsLoaded)
            {
                grid.Loaded += (_, __) => Configure(grid, mode);
                return;
            }

            Configure(grid, mode);
        }

        private static void Configure(DataGrid grid, DataGridSelectionMode mode)
        {
            // Settings shared by both modes: whole-row selection, no syncing with the collection
            // view's current item, and the grid itself as one focusable Tab stop whose inner
            // elements Tab does not visit (TabNavigation None).
            grid.SelectionUnit = DataGridSelectionUnit.FullRow;
            grid.IsSynchronizedWithCurrentItem = false;
            grid.Focusable = true;
            grid.IsTabStop = true;
            KeyboardNavigation.SetTabNavigation(grid, KeyboardNavigationMode.None);
            EnsureDoubleClickBehavior(grid);
            EnsureGridFocusRedirect(grid);
            EnsureHeaderKeyboardNavigation(grid);
            // None never reaches this switch because OnSelectionModeChanged returns for it first.
            switch (mode)
            {
                case DataGridSelectionMode.Picker:
                    ConfigurePicker(grid);
                    break;
                case DataGridSelectionMode.Management:
                    ConfigureManagement(grid);
                    break;
            }
        }

        // ---------------- Picker ----------------

        private static void ConfigurePicker(DataGrid grid)
        {
            // Extended lets the grid hold several selected rows; the management behavior is
            // removed so a grid switched from Management does not carry both behaviors.
            grid.SelectionMode = System.Windows.Controls.DataGridSelectionMode.Extended;
            RemoveManagementBehavior(grid);
            AddCheckboxColumnIfNeeded(grid);
            ApplyPickerRowStyle(grid);
            ApplyPickerCellStyle(grid);
            AddPickerSpaceKeyBehavior(grid);
        }
        /// <summary>
        /// Styles are found by resource key in the grid's resource scope; a missing key leaves the
        /// current RowStyle or CellStyle as it is.
        /// </summary>
        private static void ApplyPickerRowStyle(DataGrid grid)
        {
            if (grid.TryFindResource("PickerDataGridRowStyle") is Style rowStyle)
                grid.RowStyle = rowStyle;
            if (grid.TryFindResource("PickerDataGridCellStyle") is Style cellStyle)
                grid.CellStyle = cellStyle;
        }
        /// <summary>
        /// Same lookup as the cell part of ApplyPickerRowStyle; a missing resource changes nothing.
        /// </summary>
        private static void ApplyPickerCellStyle(DataGrid grid)
        {
            if (grid.TryFindResource("PickerDataGridCellStyle") is Style style)
                grid.CellStyle = style;
        }

        /// <summary>
        /// The Space-key picker behavior is added at most once per grid, so repeated configuration
        /// does not duplicate its key handling.
        /// </summary>
        private static void AddPickerSpaceKeyBehavior(DataGrid grid)
        {
            var behaviors = Interaction.GetBehaviors(grid);

            if (behaviors.OfType<DataGridPickerSpaceKeyBehavior>().Any())
                return;
            behaviors.Add(new DataGridPickerSpaceKeyBehavior());
        }
        /// <summary>
        /// Matches a selection column in either of two forms: a checkbox column whose binding path
        /// is exactly "IsSelected", or a template column sorted by "IsSelected", which is the form
        /// AddCheckboxColumnIfNeeded builds.
        /// </summary>
        private static bool IsSelectionColumn(DataGridColumn c)
        {
            if (c is DataGridCheckBoxColumn cb && cb.Binding is Binding b && b.Path.Path == "IsSelected")
                return true;
            if (c is DataGridTemplateColumn tc && tc.SortMemberPath == "IsSelected")
                return true;
            return false;
        }

        private static void AddCheckboxColumnIfNeeded(DataGrid grid)
        {
            // Any existing selection column, whether declared in markup or added by an earlier
            // Configure run, stops insertion, so reconfiguring never adds a second column.
            foreach (var existing in grid.Columns)
                if (IsSelectionColumn(existing))
                    return; // consumer already customized them


            // Explicit checkbox with precise bindings
            var template = new DataTemplate();
            // The factory builds one CheckBox per cell; the cell's DataContext is the row item, so
            // the "IsSelected" binding resolves against that item.
            var factory = new FrameworkElementFactory(typeof(CheckBox));

            // TwoWay with PropertyChanged writes every check change straight back to the item's
            // IsSelected.
            factory.SetBinding(ToggleButton.IsCheckedProperty, new Binding("IsSelected")
            {
                Mode = BindingMode.TwoWay,
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            });

            factory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
            factory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            // The checkbox is kept out of keyboard focus so focus stays on rows and cells; mouse
            // clicks still toggle it.
            factory.SetValue(UIElement.FocusableProperty, false);

            template.VisualTree = factory;
            // A fixed 40-pixel first column that users cannot resize or reorder; SortMemberPath
            // lets the column sort by selection and is also what IsSelectionColumn looks for on
            // later runs.
            var selectionColumn = new DataGridTemplateColumn
            {
                Header = "",
                Width = new DataGridLength(40),
                MinWidth = 40,
                CanUserResize = false,
                CanUserReorder = false,
                CellTemplate = template,
                SortMemberPath = "IsSelected" // enables sorting by selection
            };
            ApplySelectionColumnAccessibleNames(grid, selectionColumn);
            // Index 0 puts the checkbox column before all existing columns.
            grid.Columns.Insert(0, selectionColumn);
        }
        /// <summary>
        /// Derives sealed styles from the picker cell style and the shared header style, adding
        /// only an automation name; if either base resource is missing, that part gets no name
        /// style.
        /// </summary>
        private static void ApplySelectionColumnAccessibleNames(DataGrid grid, DataGridTemplateColumn column)
        {
            if (grid.TryFindResource("PickerDataGridCellStyle") is Style pickerCellStyle)
            {
                var style = new Style(typeof(DataGridCell), pickerCellStyle);
                // A Binding with no Path binds to the cell's DataContext, the row item, which
                // StringFormat then formats through SelectionCellNameFormat.
                style.Setters.Add(new Setter(AutomationProperties.NameProperty, new Binding
                {
                    StringFormat = SelectionCellNameFormat
                }));
                style.Seal();
                column.CellStyle = style;
            }

            if (grid.TryFindResource("DataGridColumnHeaderStyle") is Style headerStyle)
            {
                var style = new Style(typeof(DataGridColumnHeader), headerStyle);
                style.Setters.Add(new Setter(AutomationProperties.NameProperty, SelectionHeaderName));
                style.Seal();
                column.HeaderStyle = style;
            }
        }

        // ---------------- Management ----------------

        private static void ConfigureManagement(DataGrid grid)
        {
            // Single mode lets the grid itself hold at most one selected row, and every selection
            // column, including ones declared in markup, is removed.
            grid.SelectionMode = System.Windows.Controls.DataGridSelectionMode.Single;
            RemovePickerArtifacts(grid);
            AddManagementBehavior(grid);
        }

        private static void AddManagementBehavior(DataGrid grid)
        {
            var behaviors = Interaction.GetBehaviors(grid);
            // The management behavior is added only once per grid.
            if (!behaviors.OfType<DataGridManagementSelectionBehavior>().Any())
                behaviors.Add(new DataGridManagementSelectionBehavior());
        }

        private static void RemoveManagementBehavior(DataGrid grid)
        {
            var behaviors = Interaction.GetBehaviors(grid);
            // ToList takes a snapshot so behaviors can be removed without changing the collection
            // while it is being enumerated.
            foreach (var behavior in behaviors.OfType<DataGridManagementSelectionBehavior>().ToList())
                behaviors.Remove(behavior);
        }

        private static void RemovePickerArtifacts(DataGrid grid)
        {
            // The columns are snapshotted for the same reason: removing from grid.Columns during
            // foreach over it would throw.
            foreach (var col in grid.Columns.ToList())
                if (IsSelectionColumn(col))
                    grid.Columns.Remove(col);
        }
        #region Double-click

        /// <summary>
        /// An attached ICommand, null by default, with the usual static get/set accessors.
        /// </summary>
        public static readonly DependencyProperty DoubleClickCommandProperty =
            DependencyProperty.RegisterAttached("DoubleClickCommand", typeof(ICommand),
                typeof(DataGridSelectionBehavior), new PropertyMetadata(null));

        public static void SetDoubleClickCommand(DependencyObject obj, ICommand value) => obj.SetValue(DoubleClickCommandProperty, value);
        public static ICommand GetDoubleClickCommand(DependencyObject obj) => (ICommand)obj.GetValue(DoubleClickCommandProperty);

        /// <summary>
        /// The row double-click behavior is added in every configured mode, and only once per grid.
        /// </summary>
        private static void EnsureDoubleClickBehavior(DataGrid grid)
        {
            var behaviors = Interaction.GetBehaviors(grid);
            if (!behaviors.OfType<DataGridRowDoubleClickBehavior>().Any())
                behaviors.Add(new DataGridRowDoubleClickBehavior());
        }

        #endregion
        #region Keyboard / View-only selection activation
        /// <summary>
        /// Result of one key press on a row: ResolveRowKeyAction produces it and ApplyRowKeyAction
        /// carries it out.
        /// </summary>
        internal enum RowKeyAction
        {
            None,
            SelectSingle,
            Toggle,
            SelectRange,
            SelectRangeAdditive,
            Activate
        }
        /// <summary>
        /// Only Space and Enter yield actions. Examples: Ctrl+Shift+Space gives
        /// SelectRangeAdditive, Shift+Space gives SelectRange, plain Enter gives Activate,
        /// Ctrl+Enter gives None.
        /// </summary>
        internal static RowKeyAction ResolveRowKeyAction(Key key, ModifierKeys modifiers)
        {
            // Alt is reserved for menu shortcuts; Super/Win is left to the app frame.
            if (modifiers.HasFlag(ModifierKeys.Alt) || modifiers.HasFlag(ModifierKeys.Windows))
                return RowKeyAction.None;

            // Modifiers are tested as flags, so Ctrl+Shift sets both booleans and the Space case
            // checks that combination first.
            bool ctrl = modifiers.HasFlag(ModifierKeys.Control);
            bool shift = modifiers.HasFlag(ModifierKeys.Shift);

            switch (key)
            {
                case Key.Space:
                    if (ctrl && shift) return RowKeyAction.SelectRangeAdditive;
                    if (ctrl) return RowKeyAction.Toggle;
                    if (shift) return RowKeyAction.SelectRange;
                    return RowKeyAction.SelectSingle;

                case Key.Return:
                    // Enter activates the focused row directly.
                    return (!ctrl && !shift) ? RowKeyAction.Activate : RowKeyAction.None;

                default:
                    return RowKeyAction.None;
            }
        }
        /// <summary>
        /// The keys that move focus between rows; Left and Right are not included.
        /// </summary>
        internal static bool IsNavigationKey(Key key) =>
           key == Key.Up || key == Key.Down || key == Key.Home || key == Key.End || key == Key.PageUp || key == Key.PageDown;
        /// <summary>
        /// True only for a row-navigation key with Ctrl and without Shift, Alt or Windows:
        /// Ctrl+Down gives true, Ctrl+Shift+Down false, plain Down false.
        /// </summary>
        internal static bool IsCaretOnlyMove(Key key, ModifierKeys modifiers)
        {
            if (!IsNavigationKey(key)) return false;
            // Alt is reserved for menu shortcuts; Super/Win is left to the app frame.
            if (modifiers.HasFlag(ModifierKeys.Alt) || modifiers.HasFlag(ModifierKeys.Windows))
                return false;

            // Ctrl+Up/Down and Ctrl+Home/End/PageUp/PageDown just move the caret.
            return modifiers.HasFlag(ModifierKeys.Control) && !modifiers.HasFlag(ModifierKeys.Shift);
        }
        /// <summary>
        /// Selects the item alone and anchors it before asking CanExecute, so a command that
        /// refuses still leaves the row selected. Returns true only when Execute ran; an item the
        /// view model cannot find (IndexOf below 0) changes nothing.
        /// </summary>
        internal static bool ActivateRow(ISelectionHost vm, CalteVan.Wrapper.Interfaces.ISelectable item, ICommand command)
        {
            if (vm == null || item == null || command == null)
                return false;

            int index = vm.IndexOf(item);
            if (index < 0)
                return false;

            vm.SelectSingle(item);
            vm.SelectionAnchorIndex = index;
            if (!command.CanExecute(item))
                return false;

            command.Execute(item);
            return true;
        }
        /// <summary>
        /// Carries out a resolved key action on the view model and returns true when the action was
        /// taken.
        /// </summary>
        internal static bool ApplyRowKeyAction(
    RowKeyAction action,
    ISelectionHost vm,
    CalteVan.Wrapper.Interfaces.ISelectable item,
    ICommand activationCommand,
    RangeSelectionController range)
        {
            // A null view model or item, the None action, or an item the view model cannot locate
            // all return false without touching selection.
            if (vm == null || item == null || action == RowKeyAction.None)
                return false;

            int index = vm.IndexOf(item);
            if (index < 0)
                return false;

            switch (action)
            {
                case RowKeyAction.Activate:
                    // With a command present this returns true even if CanExecute refuses, because
                    // ActivateRow's result is ignored; the row is still selected and anchored.
                    if (activationCommand == null)
                        return false;

                    ActivateRow(vm, item, activationCommand);
                    return true;
                // SelectSingle and Toggle both make this row the new anchor and restart the range
                // controller there, so a following Shift+Space extends from this row.
                case RowKeyAction.SelectSingle:
                    vm.SelectSingle(item);
                    vm.SelectionAnchorIndex = index;
                    range?.Reset(index);
                    return true;

                case RowKeyAction.Toggle:
                    vm.Toggle(item);
                    vm.SelectionAnchorIndex = index;
                    range?.Reset(index);
                    return true;

                case RowKeyAction.SelectRange:
                    // A negative anchor means no anchor is set; without one, or without a
                    // controller, the range keys do nothing. Otherwise range.Move gives the span
                    // from the anchor to this row.
                    if (vm.SelectionAnchorIndex < 0 || range == null)
                        return false;

                    ApplyRange(vm, range.Move(index));
                    return true;

                case RowKeyAction.SelectRangeAdditive:
                    // The anchor-to-row span is added to the existing selection and the anchor
                    // itself stays put; resetting and moving the controller keeps its endpoint on
                    // the focused row for later range keys.
                    if (vm.SelectionAnchorIndex < 0 || range == null)
                        return false;

                    // Add the outer endpoint once, then move the internal range endpoint to the new focus.
                    vm.SelectRangeAdditive(vm.SelectionAnchorIndex, index);
                    range.Reset(vm.SelectionAnchorIndex);
                    range.Move(index);
                    return true;

                default:
                    return false;
            }
        }
        // Applies a RangeResult to the view model
        internal static void ApplyRange(ISelectionHost vm, RangeResult r)
        {
            // A one-row result selects that row alone and moves the anchor to it; a wider result
            // replaces the selection with Start..End and keeps the existing anchor.
            if (r.IsSingle) { vm.SelectSingleAt(r.Start); vm.SelectionAnchorIndex = r.Start; }
            else vm.SelectRange(r.Start, r.End);
        }
        #endregion
        #region Keyboard focus entry
        /// <summary>
        /// Removing before adding makes repeated Configure runs leave exactly one subscription,
        /// since the static handlers compare equal.
        /// </summary>
        private static void EnsureGridFocusRedirect(DataGrid grid)
        {
            grid.GotKeyboardFocus -= OnGridContainerGotFocus;
            grid.GotKeyboardFocus += OnGridContainerGotFocus;

            grid.PreviewKeyDown -= OnGridShiftTabExit;
            grid.PreviewKeyDown += OnGridShiftTabExit;
        }
        /// <summary>
        /// Redirects keyboard focus that lands on the grid container itself to a row or header.
        /// </summary>
        private static void OnGridContainerGotFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (sender is not DataGrid grid)
                return;

            // Only react when the grid container itself received focus.
            if (e.OriginalSource != grid)
                return;

            // Ignore mouse/direct focus. Only keyboard tab traversal should redirect here.
            if (Mouse.LeftButton == MouseButtonState.Pressed ||
                Mouse.RightButton == MouseButtonState.Pressed)
                return;

            // Deferred at Input priority so pending focus changes settle first; if focus has by
            // then moved to an element inside the grid, the redirect is skipped.
            grid.Dispatcher.BeginInvoke(new Action(() =>
            {
                var focused = Keyboard.FocusedElement as DependencyObject;

                if (focused != null &&
                    focused != grid &&
                    grid.IsAncestorOf(focused))
                    return;

                FocusKeyboardEntryTarget(grid);
            }), DispatcherPriority.Input);
        }
        /// <summary>
        /// Order of attempts: first row when KeyboardEntryFocusesFirstRow is set, then the first
        /// visible header, then the first row. FocusFirstRow returns false only for an empty grid,
        /// so an empty grid with no headers keeps focus on the container.
        /// </summary>
        internal static void FocusKeyboardEntryTarget(DataGrid grid)
        {
            if (grid == null)
                return;

            // First Tab = focus the first data row for immediate selection interaction.
            if (GetKeyboardEntryFocusesFirstRow(grid) && FocusFirstRow(grid))
                return;
            // Default behavior: first keyboard entry focuses the first visible column header.
            if (FocusFirstVisibleHeader(grid))
                return;
            // Fallback: header unavailable but data exists.
            FocusFirstRow(grid);
        }
        /// <summary>
        /// Moves Shift+Tab pressed inside the grid to the element before the grid instead of
        /// stepping between the grid's inner parts.
        /// </summary>
        private static void OnGridShiftTabExit(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Tab)
                return;

            // Shift is tested through a mask, so Ctrl+Shift+Tab also counts.
            if ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift)
                return;

            if (sender is not DataGrid grid)
                return;

            // Leave Shift+Tab on the grid container itself to native traversal.
            if (e.OriginalSource == grid)
                return;


            // Only when focus is inside the grid.
            var current = e.OriginalSource as DependencyObject;
            // Checks that the key came from an element inside the grid.
            if (current == null || !grid.IsAncestorOf(current))
                return;

            // With IsTabStop off, the backward traversal cannot stop on the grid container;
            // finally turns it back on even if MoveFocus throws.
            grid.IsTabStop = false;
            try
            {
                grid.MoveFocus(new TraversalRequest(FocusNavigationDirection.Previous));
            }
            finally
            {
                grid.IsTabStop = true;
            }

            // Marks the key handled so WPF's own Shift+Tab traversal does not move focus a second
            // time.
            e.Handled = true;
        }
        #endregion
        #region Header Keyboard Navigation
        /// <summary>
        /// Same remove-then-add pattern. This handler is added after OnGridShiftTabExit in
        /// Configure, so it runs second on PreviewKeyDown and skips keys that handler has already
        /// marked handled.
        /// </summary>
        private static void EnsureHeaderKeyboardNavigation(DataGrid grid)
        {
            grid.PreviewKeyDown -= OnGridHeaderKeyDown;
            grid.PreviewKeyDown += OnGridHeaderKeyDown;
        }

        /// <summary>
        /// Sends keys on a focused column header to HandleHeaderKey and moves Up from the first row
        /// to the header row.
        /// </summary>
        private static void OnGridHeaderKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Handled)
                return;

            if (sender is not DataGrid grid)
                return;

            // The focused element, not e.OriginalSource, decides which part of the grid holds
            // focus.
            if (Keyboard.FocusedElement is not DependencyObject focused)
                return;

            // The header may be the focused element itself or one of its ancestors, so the walk
            // starts at the focused element.
            var header = FindAncestorOrSelf<DataGridColumnHeader>(focused);
            if (header != null)
            {
                HandleHeaderKey(grid, header, e);
                return;
            }

            // Native Up on the first row: move focus back to the header row.
            if (e.Key == Key.Up && grid.IsAncestorOf(focused))
            {
                var row = FindAncestorOrSelf<DataGridRow>(focused);

                if (row != null)
                {
                    // IndexFromContainer gives the row's item index: 0 is the first item, and -1
                    // means the element is not a row container of this grid.
                    int index = grid.ItemContainerGenerator.IndexFromContainer(row);

                    if (index == 0)
                    {
                        // Clear row/cell keyboard focus from the grid before focusing the header.
                        grid.CurrentCell = default;

                        // Focuses the header by DisplayIndex order; if no header is found the key
                        // is still marked handled, so Up does nothing.
                        FocusFirstVisibleHeader(grid);
                        e.Handled = true;
                    }
                }
            }
        }

        /// <summary>
        /// Keys not listed here leave e.Handled false and reach the grid's default handling.
        /// </summary>
        private static void HandleHeaderKey(DataGrid grid, DataGridColumnHeader header, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Left:
                    FocusAdjacentHeader(grid, header, -1);
                    e.Handled = true;
                    break;

                case Key.Right:
                    FocusAdjacentHeader(grid, header, 1);
                    e.Handled = true;
                    break;

                // The header row is the top of the grid, so Up is swallowed.
                case Key.Up:
                    // Header is the top of the grid; suppress WPF's own traversal escape.
                    e.Handled = true;
                    break;

                case Key.Home:
                    FocusFirstVisibleHeader(grid);
                    e.Handled = true;
                    break;

                case Key.End:
                    FocusLastVisibleHeader(grid);
                    e.Handled = true;
                    break;

                // Enter and Space both sort by the header's column, as a mouse click on the header
                // would.
                case Key.Return:
                case Key.Space:
                    PerformHeaderSort(grid, header);
                    e.Handled = true;
                    break;

                // Down focuses the first row through FocusFirstRow, which also applies row
                // selection for the current mode.
                case Key.Down:
                    FocusFirstRow(grid);
                    e.Handled = true;
                    break;

                case Key.Apps:
                // Apps opens the menu with any modifiers; F10 opens it only when Shift is the sole
                // modifier.
                case Key.F10 when Keyboard.Modifiers == ModifierKeys.Shift:
                    OpenHeaderContextMenu(header);
                    e.Handled = true;
                    break;

                case Key.Tab:
                    if (!Keyboard.Modifiers.HasFlag(ModifierKeys.Shift))
                    {
                        // Forward Tab from a header leaves the grid: the temporary IsTabStop =
                        // false keeps traversal from stopping on the grid container, and finally
                        // restores it.
                        grid.IsTabStop = false;
                        try
                        {
                            grid.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
                        }
                        finally
                        {
                            grid.IsTabStop = true;
                        }

                        e.Handled = true;
                    }
                    // Shift+Tab falls through to native traversal — leaves the grid.
                    break;
            }
        }
        /// <summary>
        /// Focuses the lowest-DisplayIndex visible header and returns false when no header is found
        /// in the visual tree, for example before the grid is rendered.
        /// </summary>
        internal static bool FocusFirstVisibleHeader(DataGrid grid)
        {
            var headers = GetVisibleColumnHeaders(grid);
            if (headers.Count > 0)
            {
                headers[0].Focus();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Focuses the header with the highest DisplayIndex; with no headers it does nothing.
        /// </summary>
        private static void FocusLastVisibleHeader(DataGrid grid)
        {
            var headers = GetVisibleColumnHeaders(grid);
            if (headers.Count > 0)
                headers[headers.Count - 1].Focus();
        }

        /// <summary>
        /// direction is -1 or +1 and there is no wrap-around: with three headers, +1 from index 2
        /// gives 3, which is out of range, so focus stays.
        /// </summary>
        private static void FocusAdjacentHeader(DataGrid grid, DataGridColumnHeader current, int direction)
        {
            var headers = GetVisibleColumnHeaders(grid);

            int index = headers.IndexOf(current);
            if (index < 0)
                return;
            int next = index + direction;
            if (next >= 0 && next < headers.Count)
                headers[next].Focus();
        }

        /// <summary>
        /// Sorts only a column that allows user sorting and has a SortMemberPath.
        /// </summary>
        private static void PerformHeaderSort(DataGrid grid, DataGridColumnHeader header)
        {
            var column = header.Column;
            if (column == null || !column.CanUserSort || string.IsNullOrEmpty(column.SortMemberPath))
                return;

            var current = column.SortDirection;

            // Cycles the direction: unsorted or Descending gives Ascending, Ascending gives
            // Descending.
            var direction = current == null || current == ListSortDirection.Descending
                ? ListSortDirection.Ascending
                : ListSortDirection.Descending;

            // Clearing every column's arrow keeps a single sort column.
            foreach (var c in grid.Columns)
                c.SortDirection = null;

            column.SortDirection = direction;

            // DeferRefresh batches the clear and add into one refresh when the using block ends.
            using (grid.Items.DeferRefresh())
            {
                grid.Items.SortDescriptions.Clear();
                grid.Items.SortDescriptions.Add(
                    new SortDescription(column.SortMemberPath, direction));
            }

            // Let the sorted containers be generated before focus is restored.
            grid.UpdateLayout();

            // Headers are found again after layout and matched by column; if none matches, focus
            // returns to the original header.
            var sortedHeaders = GetVisibleColumnHeaders(grid);
            var sortedHeader = sortedHeaders.FirstOrDefault(h => h.Column == column);

            if (sortedHeader != null)
                sortedHeader.Focus();
            else
                header.Focus();
        }

        /// <summary>
        /// Opens the header's own context menu just below it; a header without a menu does nothing.
        /// </summary>
        private static void OpenHeaderContextMenu(DataGridColumnHeader header)
        {
            if (header.ContextMenu == null)
                return;

            header.ContextMenu.PlacementTarget = header;
            header.ContextMenu.Placement = PlacementMode.Bottom;
            header.ContextMenu.IsOpen = true;
        }
        #endregion
        #region Row keyboard focus entry
        /// <summary>
        /// Returns true whenever the grid has items, even when focus is only queued. If the row
        /// container is not generated yet, focus is retried at Loaded and then at Background
        /// priority, each retry rereading Items[0] in case the items changed.
        /// </summary>
        private static bool FocusFirstRow(DataGrid grid)
        {
            if (grid.Items.Count == 0)
                return false;

            var item = grid.Items[0];

            // ScrollIntoView plus UpdateLayout make the first row's container exist under
            // virtualization before it is looked up.
            grid.ScrollIntoView(item);
            grid.UpdateLayout();

            if (TryFocusRowForItem(grid, item))
                return true;
            grid.Dispatcher.BeginInvoke(new Action(() =>
            {
                if (grid.Items.Count == 0)
                    return;

                var first = grid.Items[0];

                grid.ScrollIntoView(first);
                grid.UpdateLayout();

                if (TryFocusRowForItem(grid, first))
                    return;

                grid.Dispatcher.BeginInvoke(new Action(() =>
                {
                    if (grid.Items.Count == 0)
                        return;

                    var again = grid.Items[0];

                    grid.ScrollIntoView(again);
                    grid.UpdateLayout();
                    TryFocusRowForItem(grid, again);
                }), DispatcherPriority.Background);
            }), DispatcherPriority.Loaded);

            return true;
        }

        /// <summary>
        /// Returns false when the row container has not been generated yet, so FocusFirstRow knows
        /// to retry.
        /// </summary>
        private static bool TryFocusRowForItem(DataGrid grid, object item)
        {
            if (grid.ItemContainerGenerator.ContainerFromItem(item) is not DataGridRow row)
                return false;

            // The current cell uses the first visible column in Columns order, not DisplayIndex
            // order; with no visible column no current cell is set.
            var column = grid.Columns.FirstOrDefault(c => c.Visibility == Visibility.Visible);

            if (column != null)
                grid.CurrentCell = new DataGridCellInfo(item, column);

            // Focus the row before applying keyboard-row selection.
            row.Focus();
            // Selection follows keyboard focus according to the grid's mode.
            SelectRowUnderKeyboardFocus(grid, item);

            return true;
        }
        #endregion
        #region Row keyboard selection
        /// <summary>
        /// Gives the newly focused row the selection the grid's mode calls for; in None mode
        /// nothing changes.
        /// </summary>
        internal static void SelectRowUnderKeyboardFocus(DataGrid grid, object item)
        {
            if (grid == null || item == null)
                return;

            // A queued focus attempt can deliver an item that no longer belongs to the grid.
            if (!grid.Items.Contains(item))
                return;

            switch (GetSelectionMode(grid))
            {
                case DataGridSelectionMode.Picker:
                    SelectPickerRowUnderKeyboardFocus(grid, item);
                    break;

                case DataGridSelectionMode.Management:
                    SelectManagementRowUnderKeyboardFocus(grid, item);
                    break;
            }
        }
        /// <summary>
        /// Picker mode uses the grid's own selection; setting SelectedItem makes the focused row
        /// the only selected one.
        /// </summary>
        private static void SelectPickerRowUnderKeyboardFocus(DataGrid grid, object item)
        {
            // Reselect only when the focused row is not already the single selection,
            // to avoid a SelectionChanged feedback loop.
            if (grid.SelectedItems.Count == 1 && object.Equals(grid.SelectedItems[0], item))
                return;

            grid.SelectedItem = item;
        }
        /// <summary>
        /// Management mode keeps selection in the view model: the management behavior applies it,
        /// or, with no behavior, ApplyFocusedRowSelection works directly on a DataContext that is
        /// an ISelectionHost.
        /// </summary>
        private static void SelectManagementRowUnderKeyboardFocus(DataGrid grid, object item)
        {
            var behaviors = Interaction.GetBehaviors(grid);
            var managementBehavior = behaviors.OfType<DataGridManagementSelectionBehavior>().FirstOrDefault();

            if (managementBehavior != null)
            {
                managementBehavior.SelectRowUnderKeyboardFocus(item as CalteVan.Wrapper.Interfaces.ISelectable);
            }
            else
            {
                ApplyFocusedRowSelection(grid.DataContext as ISelectionHost, item as CalteVan.Wrapper.Interfaces.ISelectable, null);
            }

            // The grid's own selection is then cleared, even when the view model call changed
            // nothing.
            grid.UnselectAll();
        }

        /// <summary>
        /// Returns true only when it changed the selection. An item the view model cannot find, or
        /// a null view model or item, returns false.
        /// </summary>
        internal static bool ApplyFocusedRowSelection(
    ISelectionHost vm,
    CalteVan.Wrapper.Interfaces.ISelectable item,
    RangeSelectionController range)
        {
            if (vm == null || item == null)
                return false;

            int index = vm.IndexOf(item);
            if (index < 0)
                return false;

            // The row is already selected and anchored; keep the selection as it is.
            if (item.IsSelected && vm.SelectionAnchorIndex == index)
            {
                range?.Reset(index);
                return false;
            }

            vm.SelectSingle(item);
            vm.SelectionAnchorIndex = index;
            range?.Reset(index);

            return true;
        }
        #endregion
        /// <summary>
        /// Lists the visible headers in display order. The search covers the grid's visual tree, so
        /// only generated headers appear, and a header with no Column is left out.
        /// </summary>
        private static List<DataGridColumnHeader> GetVisibleColumnHeaders(DataGrid grid)
        {
            return FindVisualDescendants<DataGridColumnHeader>(grid)
                .Where(h => h.Column != null && h.Column.Visibility == Visibility.Visible)
                .OrderBy(h => h.Column.DisplayIndex)
                .ToList();
        }

        /// <summary>
        /// Walks upward from d itself, using the visual parent for Visual and Visual3D nodes and
        /// the logical parent for other elements; returns null at the top of the tree.
        /// </summary>
        private static T FindAncestorOrSelf<T>(DependencyObject d)
            where T : DependencyObject
        {
            while (d != null)
            {
                if (d is T match)
                    return match;

                d = d is Visual || d is Visual3D
                    ? VisualTreeHelper.GetParent(d)
                    : LogicalTreeHelper.GetParent(d);
            }

            return null;
        }

        /// <summary>
        /// A lazy, depth-first, pre-order walk that also searches below each match, so nested
        /// matches are returned too.
        /// </summary>
        private static IEnumerable<T> FindVisualDescendants<T>(DependencyObject parent)
            where T : DependencyObject
        {
            if (parent == null)
                yield break;

            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);

                if (child is T match)
                    yield return match;

                foreach (var descendant in FindVisualDescendants<T>(child))
                    yield return descendant;
            }
        }
    }
}
