/*
 * Builds DataGrid columns from a ColumnConfig set as an attached property and keeps them in step
 * with that config's Columns collection. It can also make the last visible column fill the grid's
 * remaining width. Setting the property first removes the previous config's subscription, fill
 * hooks and visibility handlers, then rebuilds the generated columns after any columns it did not
 * generate. When horizontal scrolling is disabled the filler gets a star width. Otherwise it gets
 * a pixel width, recomputed on grid resize, load, viewport changes and column visibility changes,
 * and again through a deferred dispatcher pass. Per-grid, per-column and per-ScrollViewer state
 * lives in the private attached properties, so many grids can share the static code.
 */
using TordeNia;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;

namespace CalteVan.UIResources
{
    /// <summary>
    /// Holds no instance state. Its static fields are only dependency property registrations, and
    /// each flag or reference is stored on the grid, column or ScrollViewer it belongs to.
    /// </summary>
    public static class DataGridDynamicColumns
    {
        /// <summary>
        /// Public entry point. Its change callback does all the building. Setting null or a
        /// non-ColumnConfig value returns early, so the columns and subscriptions already in place
        /// stay as they are.
        /// </summary>
        public static readonly DependencyProperty ColumnConfigProperty =
            DependencyProperty.RegisterAttached(
                "ColumnConfig",
                typeof(ColumnConfig),
                typeof(DataGridDynamicColumns),
                new PropertyMetadata(null, OnColumnConfigChanged));

        public static ColumnConfig GetColumnConfig(DependencyObject obj)
        {
            return (ColumnConfig)obj.GetValue(ColumnConfigProperty);
        }

        public static void SetColumnConfig(DependencyObject obj, ColumnConfig value)
        {
            obj.SetValue(ColumnConfigProperty, value);
        }

        /// <summary>
        /// Tags each column built here with the Column definition it came from. Columns without
        /// this tag are kept across rebuilds, and Remove events find columns by reference equality
        /// on this value.
        /// </summary>
        private static readonly DependencyProperty SourceDefinitionProperty =
            DependencyProperty.RegisterAttached("SourceDefinition", typeof(Column), typeof(DataGridDynamicColumns));

        /// <summary>
        /// True only on the column UpdateStarColumnWidth last picked as filler. The Width handler
        /// and UpdateFillColumnWidth ignore every column without it.
        /// </summary>
        private static readonly DependencyProperty IsFillColumnProperty =
            DependencyProperty.RegisterAttached("IsFillColumn", typeof(bool), typeof(DataGridDynamicColumns),
                new PropertyMetadata(false));

        /// <summary>
        /// Grid-level flag that makes EnsureFillHook subscribe the grid's events only once, and
        /// tells DisableFillHook and the deferred update whether fill is active.
        /// </summary>
        private static readonly DependencyProperty FillHookedProperty =
            DependencyProperty.RegisterAttached("FillHooked", typeof(bool), typeof(DataGridDynamicColumns),
                new PropertyMetadata(false));

        /// <summary>
        /// Re-entrancy guard. While set, UpdateFillColumnWidth returns at once, and
        /// OnFillColumnWidthChanged does not count the code's own Width write as a user resize.
        /// </summary>
        private static readonly DependencyProperty FillInProgressProperty =
            DependencyProperty.RegisterAttached("FillInProgress", typeof(bool), typeof(DataGridDynamicColumns),
                new PropertyMetadata(false));

        /// <summary>
        /// Set when the fill column's Width changes outside UpdateFillColumnWidth. From then on the
        /// fill code only widens the column when it leaves a gap, and never narrows it.
        /// </summary>
        private static readonly DependencyProperty IsUserSizedProperty =
            DependencyProperty.RegisterAttached("IsUserSized", typeof(bool), typeof(DataGridDynamicColumns),
                new PropertyMetadata(false));

        /// <summary>
        /// Per-column flag for the Width value-changed subscription, so EnsureFillWidthHook adds it
        /// once and DisableFillHook knows which columns to unhook.
        /// </summary>
        private static readonly DependencyProperty FillWidthHookedProperty =
            DependencyProperty.RegisterAttached("FillWidthHooked", typeof(bool), typeof(DataGridDynamicColumns),
                new PropertyMetadata(false));

        /// <summary>
        /// Back-reference to the grid, stored on a column or ScrollViewer, because the static event
        /// handlers receive only the sender.
        /// </summary>
        private static readonly DependencyProperty FillOwnerProperty =
            DependencyProperty.RegisterAttached("FillOwner", typeof(DataGrid), typeof(DataGridDynamicColumns));

        /// <summary>
        /// ScrollViewer whose ScrollChanged event is currently subscribed for this grid, kept so it
        /// can be unsubscribed or swapped.
        /// </summary>
        private static readonly DependencyProperty FillScrollViewerProperty =
            DependencyProperty.RegisterAttached("FillScrollViewer", typeof(ScrollViewer), typeof(DataGridDynamicColumns));

        /// <summary>
        /// Fill column's last known width. NaN means unknown, so the first Width change after a
        /// reset does no shrink or grow comparison.
        /// </summary>
        private static readonly DependencyProperty LastFillWidthProperty =
            DependencyProperty.RegisterAttached("LastFillWidth", typeof(double), typeof(DataGridDynamicColumns),
                new PropertyMetadata(double.NaN));

        /// <summary>
        /// Set when a shrink queued a scroll back to offset zero. A later grow, a completed drag or
        /// DisableFillHook clears it, and the queued action then returns without scrolling.
        /// </summary>
        private static readonly DependencyProperty FillOffsetResetPendingProperty =
            DependencyProperty.RegisterAttached("FillOffsetResetPending", typeof(bool), typeof(DataGridDynamicColumns),
                new PropertyMetadata(false));

        /// <summary>
        /// Width of the fill column when a drag on its right header gripper started, or NaN when no
        /// such drag is in progress.
        /// </summary>
        private static readonly DependencyProperty FillResizeStartWidthProperty =
            DependencyProperty.RegisterAttached("FillResizeStartWidth", typeof(double), typeof(DataGridDynamicColumns),
                new PropertyMetadata(double.NaN));

        /// <summary>
        /// Merges ScheduleFillColumnWidthUpdate calls so that at most one deferred update per grid
        /// is waiting in the dispatcher queue.
        /// </summary>
        private static readonly DependencyProperty FillUpdatePendingProperty =
            DependencyProperty.RegisterAttached("FillUpdatePending", typeof(bool), typeof(DataGridDynamicColumns),
                new PropertyMetadata(false));

        /// <summary>
        /// Stores the exact delegate instance so DetachVisibilityHandler can pass the same instance
        /// to RemoveValueChanged.
        /// </summary>
        private static readonly DependencyProperty VisibilityHandlerProperty =
            DependencyProperty.RegisterAttached("VisibilityHandler", typeof(EventHandler), typeof(DataGridDynamicColumns));

        /// <summary>
        /// Closure that unsubscribes this grid's handler from the previous config's Columns
        /// collection. It is invoked and cleared on the next config change.
        /// </summary>
        private static readonly DependencyProperty ConfigDetachProperty =
            DependencyProperty.RegisterAttached("ConfigDetach", typeof(Action), typeof(DataGridDynamicColumns));

        /// <summary>
        /// A Visibility change on any column can change which column is last visible, so each
        /// change reruns the full filler selection for the grid.
        /// </summary>
        private static void AttachVisibilityHandler(DataGrid dataGrid, DataGridColumn column)
        {
            EventHandler handler = (s, _) => UpdateStarColumnWidth(dataGrid);
            column.SetValue(VisibilityHandlerProperty, handler);
            DependencyPropertyDescriptor.FromProperty(DataGridColumn.VisibilityProperty, typeof(DataGridColumn))
                .AddValueChanged(column, handler);
        }

        /// <summary>
        /// Columns that never had a handler attached return here, so calling this on every column
        /// is harmless.
        /// </summary>
        private static void DetachVisibilityHandler(DataGridColumn column)
        {
            if (!(column.GetValue(VisibilityHandlerProperty) is EventHandler handler))
                return;

            DependencyPropertyDescriptor.FromProperty(DataGridColumn.VisibilityProperty, typeof(DataGridColumn))
                .RemoveValueChanged(column, handler);
            column.ClearValue(VisibilityHandlerProperty);
        }

        private static void OnColumnConfigChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is DataGrid dataGrid)) return;

            // The old config is only torn down once a real new config arrives, because of this
            // early return.
            if (!(e.NewValue is ColumnConfig config)) return;

            (dataGrid.GetValue(ConfigDetachProperty) as Action)?.Invoke();
            // From here the order matters. DisableFillHook and the visibility detach loop walk
            // dataGrid.Columns, so they must run before Clear, or the removed columns would keep
            // their Width and Visibility subscriptions.
            dataGrid.ClearValue(ConfigDetachProperty);

            DisableFillHook(dataGrid);
            foreach (DataGridColumn column in dataGrid.Columns)
                DetachVisibilityHandler(column);

            // Columns without a source definition were not produced by BuildDataGridColumn. They
            // are kept and re-added first, so generated columns always follow them in config
            // order.
            var preservedColumns = dataGrid.Columns.Where(column => column.GetValue(SourceDefinitionProperty) == null).ToList();
            dataGrid.Columns.Clear();

            foreach (var preservedColumn in preservedColumns)
                dataGrid.Columns.Add(preservedColumn);

            // Done before any columns are added, so a fixed RowHeight is already converted when
            // wrapped text columns are first measured.
            if (config.Columns.Any(c => c.WrapText))
                AllowRowsToGrowForWrappedText(dataGrid);

            foreach (var columnDef in config.Columns)
            {
                // A definition with an unsupported CellType yields null and is skipped without
                // error. Remove events for it later find no column.
                var dataGridColumn = BuildDataGridColumn(columnDef);
                if (dataGridColumn != null)
                    dataGrid.Columns.Add(dataGridColumn);
            }

            if (config.LastColumnFillsSpace)
            {
                UpdateStarColumnWidth(dataGrid);

                // Handlers go on every column, preserved ones included, since hiding any of them
                // can move the filler role.
                foreach (DataGridColumn column in dataGrid.Columns)
                    AttachVisibilityHandler(dataGrid, column);
            }

            // Add appends new columns at the end, and Remove matches by source definition. Other
            // actions such as Reset, Replace and Move only refresh the fill.
            System.Collections.Specialized.NotifyCollectionChangedEventHandler handler = (sender, ce) =>
            {
                if (ce.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Add)
                {
                    // New definitions are built exactly as during the initial build, and a
                    // WrapText column frees the row height before it is added.
                    foreach (Column newColDef in ce.NewItems)
                    {
                        var newDataGridColumn = BuildDataGridColumn(newColDef);
                        if (newDataGridColumn != null)
                        {
                            if (newColDef.WrapText)
                                AllowRowsToGrowForWrappedText(dataGrid);
                            dataGrid.Columns.Add(newDataGridColumn);

                            if (config.LastColumnFillsSpace)
                            {
                                AttachVisibilityHandler(dataGrid, newDataGridColumn);
                            }
                        }
                    }
                }
                else if (ce.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Remove)
                {
                    foreach (Column oldColDef in ce.OldItems)
                    {
                        // Matching by reference means two equal but distinct definitions never
                        // remove each other's column.
                        var columnToRemove = dataGrid.Columns
                            .FirstOrDefault(c => ReferenceEquals(c.GetValue(SourceDefinitionProperty), oldColDef));

                        if (columnToRemove != null)
                        {
                            // The visibility handler is removed before the column leaves the grid,
                            // because later cleanup only walks columns still in the grid.
                            DetachVisibilityHandler(columnToRemove);
                            dataGrid.Columns.Remove(columnToRemove);
                        }
                    }
                }

                // Runs after every action, Reset, Replace and Move included, so the filler is
                // re-picked when the last column changes.
                if (config.LastColumnFillsSpace)
                    UpdateStarColumnWidth(dataGrid);
            };
            // The same delegate instance is captured in the detach closure, which is what lets -=
            // remove this exact subscription.
            config.Columns.CollectionChanged += handler;
            dataGrid.SetValue(ConfigDetachProperty, new Action(() => config.Columns.CollectionChanged -= handler));
        }

        private static DataGridColumn BuildDataGridColumn(Column columnDef)
        {
            DataGridColumn column;

            // Each factory returns a column with type-specific settings, and the shared settings
            // below are applied afterwards. For a SelectedColumn, the CanUserResize value of false
            // set by CreateCheckboxColumn is replaced by columnDef.IsResizable.
            switch (columnDef.CellType)
            {
                case CellType.SelectedColumn:
                    column = CreateCheckboxColumn(columnDef);
                    break;
                case CellType.ImageColumn:
                    column = CreateImageColumn(columnDef);
                    break;
                case CellType.TextColumn:
                    column = CreateTextColumn(columnDef);
                    break;
                case CellType.StatusColumn:
                    column = CreateStatusColumn(columnDef);
                    break;
                default:
                    return null;
            }

            column.Header = columnDef.Header;
            column.Visibility = columnDef.Visibility;
            column.CanUserResize = columnDef.IsResizable;
            // This tag is what later marks the column as generated, for the rebuild, Remove
            // matching and reset of former fillers.
            column.SetValue(SourceDefinitionProperty, columnDef);

            // An explicit MinWidth wins. With none, only TextColumn cells of Integer, DateTime or
            // Boolean type get a header-based minimum, because their default width is Auto and
            // could end up narrower than the header.
            if (columnDef.MinWidth > 0)
            {
                column.MinWidth = columnDef.MinWidth;
            }
            else if (columnDef.DataType == ColumnDataType.Integer ||
                     columnDef.DataType == ColumnDataType.DateTime ||
                     columnDef.DataType == ColumnDataType.Boolean)
            {
                if (columnDef.CellType == CellType.TextColumn)
                {
                    // Roughly 7 pixels per header character plus 20. For example, a 7-character
                    // header gives 69, and a null header gives 20.
                    double headerWidth = (columnDef.Header?.Length ?? 0) * 7 + 20;
                    column.MinWidth = headerWidth;
                }
            }

            // NaN StartingWidth means none was set, so the type-based default from
            // GetDefaultColumnWidth is used.
            if (!double.IsNaN(columnDef.StartingWidth))
                column.Width = columnDef.StartingWidth;
            else
                column.Width = GetDefaultColumnWidth(columnDef);

            return column;
        }

        /// <summary>
        /// Chooses the filler as the last column whose Visibility is not Collapsed, so a Hidden
        /// column still counts. With no such column nothing changes.
        /// </summary>
        internal static void UpdateStarColumnWidth(DataGrid dataGrid)
        {
            var lastVisibleColumn = dataGrid.Columns.LastOrDefault(c => c.Visibility != Visibility.Collapsed);
            if (lastVisibleColumn == null)
                return;

            foreach (var col in dataGrid.Columns)
            {
                // A column that was the filler, or still has a star width, loses both flags.
                // Generated columns also return to their StartingWidth or default width. Preserved
                // columns keep whatever Width they had.
                if (!ReferenceEquals(col, lastVisibleColumn) &&
                    (col.Width.IsStar || (bool)col.GetValue(IsFillColumnProperty)))
                {
                    col.SetValue(IsFillColumnProperty, false);
                    col.SetValue(IsUserSizedProperty, false);
                    if (col.GetValue(SourceDefinitionProperty) is Column colDef)
                    {
                        col.Width = !double.IsNaN(colDef.StartingWidth)
                            ? new DataGridLength(colDef.StartingWidth)
                            : GetDefaultColumnWidth(colDef);
                    }
                }
            }

            // The flag and the Width hook are set before the mode is chosen, so later user changes
            // to this column are tracked in both modes.
            lastVisibleColumn.SetValue(IsFillColumnProperty, true);
            EnsureFillWidthHook(dataGrid, lastVisibleColumn);

            // With horizontal scrolling disabled, a star width lets the grid's own layout fill the
            // space, so no grid events are hooked and no pixel width is computed.
            if (dataGrid.HorizontalScrollBarVisibility == ScrollBarVisibility.Disabled)
            {
                lastVisibleColumn.Width = new DataGridLength(1, DataGridLengthUnitType.Star);
                return;
            }

            EnsureFillHook(dataGrid);
            UpdateFillColumnWidth(dataGrid);
        }

        /// <summary>
        /// Computes a pixel width for the filler so that, with horizontal scrolling allowed, it
        /// fills the viewport but can still be narrowed or pushed off-screen.
        /// </summary>
        private static void UpdateFillColumnWidth(DataGrid dataGrid)
        {
            var config = GetColumnConfig(dataGrid);
            if (config == null || !config.LastColumnFillsSpace || (bool)dataGrid.GetValue(FillInProgressProperty))
                return;

            // If the last visible column is not flagged, a visibility change has not yet been
            // handled by UpdateStarColumnWidth, so nothing is written.
            var fillColumn = dataGrid.Columns.LastOrDefault(c => c.Visibility != Visibility.Collapsed);
            if (fillColumn == null || !(bool)fillColumn.GetValue(IsFillColumnProperty))
                return;

            var availableWidth = GetAvailableWidth(dataGrid);
            // A zero or negative width means layout has not produced a usable viewport yet.
            if (availableWidth <= 0)
                return;

            var fixedWidth = 0.0;
            foreach (var column in dataGrid.Columns)
            {
                // Columns not yet measured (ActualWidth 0) count at their MinWidth, so the first
                // pass does not overestimate the free space.
                if (column.Visibility != Visibility.Collapsed && !ReferenceEquals(column, fillColumn))
                    fixedWidth += column.ActualWidth > 0 ? column.ActualWidth : column.MinWidth;
            }

            // For example, 800 available minus 550 fixed gives 250. If fixed were 750, the 50 left
            // is raised to a MinWidth of 100 and the grid scrolls.
            var targetWidth = Math.Max(availableWidth - fixedWidth, fillColumn.MinWidth);
            // A user-sized filler is left alone when it is already at least the target minus 1
            // pixel. A user-widened column stays wide, but one narrowed enough to leave a gap is
            // grown back.
            if ((bool)fillColumn.GetValue(IsUserSizedProperty) && fillColumn.ActualWidth >= targetWidth - 1)
                return;

            // The 1-pixel tolerance stops rounding differences from rewriting Width and causing
            // another layout and SizeChanged pass.
            if (Math.Abs(fillColumn.ActualWidth - targetWidth) <= 1)
                return;

            dataGrid.SetValue(FillInProgressProperty, true);

            // try/finally clears the guard even if setting Width throws, otherwise every later
            // fill update would return at once.
            try
            {
                fillColumn.Width = new DataGridLength(targetWidth);
                // Records the width written, so the next outside change is compared against it to
                // detect a shrink or grow.
                fillColumn.SetValue(LastFillWidthProperty, targetWidth);
            }
            finally
            {
                dataGrid.SetValue(FillInProgressProperty, false);
            }
        }

        /// <summary>
        /// Prefers the rendered content presenter width, which already excludes the vertical scroll
        /// bar, and subtracts the row headers from it.
        /// </summary>
        private static double GetAvailableWidth(DataGrid dataGrid)
        {
            var scrollViewer = FindScrollViewer(dataGrid);
            var renderedViewportWidth = GetRenderedViewportWidth(scrollViewer);
            if (renderedViewportWidth > 0)
                return Math.Max(renderedViewportWidth - dataGrid.RowHeaderActualWidth, 0);

            // Fallback estimate from the grid's own size. For example, ActualWidth 820 with
            // 1-pixel borders, no padding, no row header and a visible scroll bar 17 wide gives
            // 801. The result can be negative, and callers treat any value at or below zero as not
            // ready.
            var width = dataGrid.ActualWidth
                - dataGrid.BorderThickness.Left
                - dataGrid.BorderThickness.Right
                - dataGrid.Padding.Left
                - dataGrid.Padding.Right
                - dataGrid.RowHeaderActualWidth;

            if (scrollViewer != null && scrollViewer.ComputedVerticalScrollBarVisibility == Visibility.Visible)
                width -= SystemParameters.VerticalScrollBarWidth;

            return width;
        }

        /// <summary>
        /// Returns 0 when there is no ScrollViewer or no measured width, which makes
        /// GetAvailableWidth use its estimate.
        /// </summary>
        private static double GetRenderedViewportWidth(ScrollViewer scrollViewer)
        {
            if (scrollViewer == null)
                return 0;

            // PART_ScrollContentPresenter is looked up in the ScrollViewer's template.
            // ViewportWidth is used only when that part is missing or has not been measured.
            if (scrollViewer.Template?.FindName("PART_ScrollContentPresenter", scrollViewer)
                is ScrollContentPresenter contentPresenter && contentPresenter.ActualWidth > 0)
            {
                return contentPresenter.ActualWidth;
            }

            return scrollViewer.ViewportWidth;
        }

        /// <summary>
        /// Subscribes once per grid. The Thumb drag handlers are added with handledEventsToo set to
        /// true, so header gripper drags are still seen after another element marks them handled.
        /// </summary>
        private static void EnsureFillHook(DataGrid dataGrid)
        {
            if ((bool)dataGrid.GetValue(FillHookedProperty))
                return;

            dataGrid.SetValue(FillHookedProperty, true);
            dataGrid.SizeChanged += OnFillDataGridSizeChanged;
            dataGrid.Loaded += OnFillDataGridLoaded;
            dataGrid.Unloaded += OnFillDataGridUnloaded;
            dataGrid.AddHandler(Thumb.DragStartedEvent, new DragStartedEventHandler(OnFillColumnResizeStarted), true);
            dataGrid.AddHandler(Thumb.DragCompletedEvent, new DragCompletedEventHandler(OnFillColumnResizeCompleted), true);

            // If the grid is already loaded, Loaded will not fire again, so the ScrollViewer is
            // hooked and an update queued now.
            if (dataGrid.IsLoaded)
            {
                HookFillScrollViewer(dataGrid);
                ScheduleFillColumnWidthUpdate(dataGrid);
            }
        }

        /// <summary>
        /// Undoes EnsureFillHook and EnsureFillWidthHook for the columns currently in the grid.
        /// Removal with new delegate instances works because these are static methods, and
        /// delegates for the same static method compare equal.
        /// </summary>
        private static void DisableFillHook(DataGrid dataGrid)
        {
            if ((bool)dataGrid.GetValue(FillHookedProperty))
            {
                dataGrid.SizeChanged -= OnFillDataGridSizeChanged;
                dataGrid.Loaded -= OnFillDataGridLoaded;
                dataGrid.Unloaded -= OnFillDataGridUnloaded;
                dataGrid.RemoveHandler(Thumb.DragStartedEvent, new DragStartedEventHandler(OnFillColumnResizeStarted));
                dataGrid.RemoveHandler(Thumb.DragCompletedEvent, new DragCompletedEventHandler(OnFillColumnResizeCompleted));
                dataGrid.ClearValue(FillHookedProperty);
            }

            // Clearing the pending flags makes any already queued offset reset or fill update
            // return early. The update checks FillHooked, which was cleared above.
            dataGrid.ClearValue(FillOffsetResetPendingProperty);
            dataGrid.ClearValue(FillResizeStartWidthProperty);
            dataGrid.ClearValue(FillUpdatePendingProperty);
            UnhookFillScrollViewer(dataGrid);

            var widthProp = DependencyPropertyDescriptor.FromProperty(DataGridColumn.WidthProperty, typeof(DataGridColumn));
            foreach (DataGridColumn column in dataGrid.Columns)
            {
                if ((bool)column.GetValue(FillWidthHookedProperty))
                {
                    widthProp.RemoveValueChanged(column, OnFillColumnWidthChanged);
                    column.ClearValue(FillWidthHookedProperty);
                }

                // Every column loses its fill flags, hooked or not, so a column that stays in the
                // grid starts the next config with no stale filler or user-sized state.
                column.ClearValue(FillOwnerProperty);
                column.ClearValue(IsFillColumnProperty);
                column.ClearValue(IsUserSizedProperty);
                column.ClearValue(LastFillWidthProperty);
            }
        }

        /// <summary>
        /// Owner and baseline width are refreshed on every call, even when the hook already exists,
        /// so a column that becomes filler again compares against its current width.
        /// </summary>
        private static void EnsureFillWidthHook(DataGrid dataGrid, DataGridColumn column)
        {
            column.SetValue(FillOwnerProperty, dataGrid);
            column.SetValue(LastFillWidthProperty, GetColumnWidth(column));

            if ((bool)column.GetValue(FillWidthHookedProperty))
                return;

            column.SetValue(FillWidthHookedProperty, true);
            var widthProp = DependencyPropertyDescriptor.FromProperty(DataGridColumn.WidthProperty, typeof(DataGridColumn));
            widthProp.AddValueChanged(column, OnFillColumnWidthChanged);
        }

        /// <summary>
        /// Treats any Width change not made by UpdateFillColumnWidth as user sizing, and tracks
        /// whether it shrank or grew the column.
        /// </summary>
        private static void OnFillColumnWidthChanged(object sender, EventArgs e)
        {
            if (!(sender is DataGridColumn column) || !(bool)column.GetValue(IsFillColumnProperty))
                return;

            if (!(column.GetValue(FillOwnerProperty) is DataGrid dataGrid) || (bool)dataGrid.GetValue(FillInProgressProperty))
                return;

            var previousWidth = (double)column.GetValue(LastFillWidthProperty);
            var currentWidth = GetColumnWidth(column);

            column.SetValue(IsUserSizedProperty, true);
            column.SetValue(LastFillWidthProperty, currentWidth);

            // A shrink of more than 1 pixel, for example from 300 to 250, queues a scroll back to
            // horizontal offset 0 at Loaded priority, after layout has applied the new width. A
            // change from 300 to 301 does nothing.
            if (!double.IsNaN(previousWidth) && currentWidth < previousWidth - 1)
            {
                var scrollViewer = dataGrid.GetValue(FillScrollViewerProperty) as ScrollViewer;
                dataGrid.SetValue(FillOffsetResetPendingProperty, true);
                scrollViewer?.Dispatcher.BeginInvoke(
                    System.Windows.Threading.DispatcherPriority.Loaded,
                    new Action(() =>
                    {
                        // The queued action gives up if a grow cancelled it, the grid has switched
                        // ScrollViewer, or the column no longer belongs to this grid.
                        if (!(bool)dataGrid.GetValue(FillOffsetResetPendingProperty))
                            return;

                        if (!ReferenceEquals(dataGrid.GetValue(FillScrollViewerProperty), scrollViewer)
                            || !ReferenceEquals(column.GetValue(FillOwnerProperty), dataGrid))
                        {
                            return;
                        }

                        dataGrid.ClearValue(FillOffsetResetPendingProperty);
                        scrollViewer.ScrollToHorizontalOffset(0);
                    }));
            }
            else if (!double.IsNaN(previousWidth) && currentWidth > previousWidth + 1)
            {
                // A grow of more than 1 pixel cancels a reset that is still pending.
                dataGrid.ClearValue(FillOffsetResetPendingProperty);
            }
        }

        /// <summary>
        /// Reacts only to the right-edge gripper inside the header of the current fill column.
        /// Drags on other columns or other thumbs are ignored.
        /// </summary>
        private static void OnFillColumnResizeStarted(object sender, DragStartedEventArgs e)
        {
            if (!(sender is DataGrid dataGrid) ||
                !(e.OriginalSource is Thumb thumb) ||
                thumb.Name != "PART_RightHeaderGripper" ||
                !(FindAncestor<DataGridColumnHeader>(thumb) is DataGridColumnHeader header) ||
                !(header.Column is DataGridColumn column) ||
                !(bool)column.GetValue(IsFillColumnProperty))
            {
                return;
            }

            dataGrid.SetValue(FillResizeStartWidthProperty, GetColumnWidth(column));
        }

        /// <summary>
        /// After a drag that narrowed the fill column by more than 1 pixel, scrolls to offset 0
        /// immediately. It clears the pending flag so the reset queued by the Width handler becomes
        /// a no-op, then schedules a fill pass, which grows the column back if it now leaves a gap.
        /// </summary>
        private static void OnFillColumnResizeCompleted(object sender, DragCompletedEventArgs e)
        {
            if (!(sender is DataGrid dataGrid) ||
                !(e.OriginalSource is Thumb thumb) ||
                thumb.Name != "PART_RightHeaderGripper" ||
                !(FindAncestor<DataGridColumnHeader>(thumb) is DataGridColumnHeader header) ||
                !(header.Column is DataGridColumn column) ||
                !(bool)column.GetValue(IsFillColumnProperty))
            {
                return;
            }

            var startWidth = (double)dataGrid.GetValue(FillResizeStartWidthProperty);
            dataGrid.ClearValue(FillResizeStartWidthProperty);

            if (double.IsNaN(startWidth) || GetColumnWidth(column) >= startWidth - 1)
                return;

            dataGrid.ClearValue(FillOffsetResetPendingProperty);
            var scrollViewer = dataGrid.GetValue(FillScrollViewerProperty) as ScrollViewer;
            scrollViewer?.ScrollToHorizontalOffset(0);
            ScheduleFillColumnWidthUpdate(dataGrid);
        }

        /// <summary>
        /// Uses the declared value for pixel widths and the rendered width for Auto or star, so
        /// comparisons always work in pixels.
        /// </summary>
        private static double GetColumnWidth(DataGridColumn column)
        {
            return column.Width.IsAbsolute
                ? column.Width.Value
                : column.ActualWidth;
        }

        /// <summary>
        /// Height-only size changes cannot affect the fill width and are ignored.
        /// </summary>
        private static void OnFillDataGridSizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (e.WidthChanged && sender is DataGrid dataGrid)
                UpdateFillColumnWidth(dataGrid);
        }

        /// <summary>
        /// The template exists once the grid is loaded, so the ScrollViewer can be hooked. The fill
        /// is applied now and again after layout settles.
        /// </summary>
        private static void OnFillDataGridLoaded(object sender, RoutedEventArgs e)
        {
            if (!(sender is DataGrid dataGrid))
                return;

            HookFillScrollViewer(dataGrid);
            UpdateFillColumnWidth(dataGrid);
            ScheduleFillColumnWidthUpdate(dataGrid);
        }

        /// <summary>
        /// Only the ScrollViewer is released. The grid's own events stay hooked, so a later Loaded
        /// hooks the ScrollViewer again.
        /// </summary>
        private static void OnFillDataGridUnloaded(object sender, RoutedEventArgs e)
        {
            if (sender is DataGrid dataGrid)
                UnhookFillScrollViewer(dataGrid);
        }

        /// <summary>
        /// Returns early when the same ScrollViewer is already hooked. A different one replaces the
        /// old subscription, and a missing one leaves none.
        /// </summary>
        private static void HookFillScrollViewer(DataGrid dataGrid)
        {
            var scrollViewer = FindScrollViewer(dataGrid);
            var existingScrollViewer = dataGrid.GetValue(FillScrollViewerProperty) as ScrollViewer;
            if (ReferenceEquals(scrollViewer, existingScrollViewer))
                return;

            UnhookFillScrollViewer(dataGrid);
            if (scrollViewer == null)
                return;

            scrollViewer.SetValue(FillOwnerProperty, dataGrid);
            scrollViewer.ScrollChanged += OnFillScrollChanged;
            dataGrid.SetValue(FillScrollViewerProperty, scrollViewer);
        }

        private static void UnhookFillScrollViewer(DataGrid dataGrid)
        {
            if (!(dataGrid.GetValue(FillScrollViewerProperty) is ScrollViewer scrollViewer))
                return;

            scrollViewer.ScrollChanged -= OnFillScrollChanged;
            scrollViewer.ClearValue(FillOwnerProperty);
            dataGrid.ClearValue(FillScrollViewerProperty);
        }

        /// <summary>
        /// A viewport width change of more than half a pixel refits now and again after layout.
        /// Other scroll changes only schedule a refit when the columns leave unused width.
        /// </summary>
        private static void OnFillScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (!(sender is ScrollViewer scrollViewer) ||
                !(scrollViewer.GetValue(FillOwnerProperty) is DataGrid dataGrid))
            {
                return;
            }

            if (Math.Abs(e.ViewportWidthChange) > 0.5)
            {
                UpdateFillColumnWidth(dataGrid);
                ScheduleFillColumnWidthUpdate(dataGrid);
            }
            else if (HasUnusedViewportWidth(dataGrid))
            {
                ScheduleFillColumnWidthUpdate(dataGrid);
            }
        }

        /// <summary>
        /// The deferred work runs at ContextIdle, after layout and input have been processed. The
        /// flag is cleared first so later calls can queue again, even if this run returns early.
        /// </summary>
        private static void ScheduleFillColumnWidthUpdate(DataGrid dataGrid)
        {
            if ((bool)dataGrid.GetValue(FillUpdatePendingProperty))
                return;

            dataGrid.SetValue(FillUpdatePendingProperty, true);
            dataGrid.Dispatcher.BeginInvoke(
                System.Windows.Threading.DispatcherPriority.ContextIdle,
                new Action(() =>
                {
                    dataGrid.ClearValue(FillUpdatePendingProperty);
                    if (!(bool)dataGrid.GetValue(FillHookedProperty) || !dataGrid.IsLoaded)
                        return;

                    // Forcing layout makes ActualWidth values current. The ScrollViewer is hooked
                    // again in case the template has changed since the last pass.
                    dataGrid.UpdateLayout();
                    HookFillScrollViewer(dataGrid);
                    UpdateFillColumnWidth(dataGrid);
                }));
        }

        /// <summary>
        /// True when the visible columns together are more than 1 pixel narrower than the space,
        /// for example 780 rendered against 801 available.
        /// </summary>
        private static bool HasUnusedViewportWidth(DataGrid dataGrid)
        {
            var availableWidth = GetAvailableWidth(dataGrid);
            if (availableWidth <= 0)
                return false;

            var renderedWidth = dataGrid.Columns
                .Where(column => column.Visibility != Visibility.Collapsed)
                .Sum(column => column.ActualWidth);

            return renderedWidth < availableWidth - 1;
        }

        /// <summary>
        /// Depth-first search that returns the first ScrollViewer met in visual-child order, or
        /// null when the template has not produced any children yet.
        /// </summary>
        private static ScrollViewer FindScrollViewer(DependencyObject parent)
        {
            if (parent == null)
                return null;

            var childCount = VisualTreeHelper.GetChildrenCount(parent);
            for (var index = 0; index < childCount; index++)
            {
                var child = VisualTreeHelper.GetChild(parent, index);
                if (child is ScrollViewer scrollViewer)
                    return scrollViewer;

                var nestedScrollViewer = FindScrollViewer(child);
                if (nestedScrollViewer != null)
                    return nestedScrollViewer;
            }

            return null;
        }

        /// <summary>
        /// Checks the start element itself first, then walks visual parents up to the root. Returns
        /// null if no element of type T is found.
        /// </summary>
        private static T FindAncestor<T>(DependencyObject child) where T : DependencyObject
        {
            for (var current = child; current != null; current = VisualTreeHelper.GetParent(current))
            {
                if (current is T match)
                    return match;
            }

            return null;
        }

        /// <summary>
        /// A fixed RowHeight would clip wrapped text. Its value becomes the MinRowHeight (only ever
        /// raised) and RowHeight becomes NaN, so rows size to their content. For example, RowHeight
        /// 24 with MinRowHeight 0 ends as MinRowHeight 24 and RowHeight NaN. Once RowHeight is NaN,
        /// further calls do nothing.
        /// </summary>
        private static void AllowRowsToGrowForWrappedText(DataGrid dataGrid)
        {
            var configuredRowHeight = dataGrid.RowHeight;
            if (double.IsNaN(configuredRowHeight))
                return;

            if (dataGrid.MinRowHeight < configuredRowHeight)
                dataGrid.MinRowHeight = configuredRowHeight;

            dataGrid.RowHeight = double.NaN;
        }

        /// <summary>
        /// Cell type is checked before data type, so a checkbox or image column gets a fixed width
        /// whatever its data type. A status column falls through to the data type, for example Auto
        /// for Boolean.
        /// </summary>
        private static DataGridLength GetDefaultColumnWidth(Column columnDef)
        {
            if (columnDef.CellType == CellType.SelectedColumn)
                return new DataGridLength(40);

            if (columnDef.CellType == CellType.ImageColumn)
                return new DataGridLength(30);

            switch (columnDef.DataType)
            {
                case ColumnDataType.Integer:
                    return DataGridLength.Auto;
                case ColumnDataType.DateTime:
                    return DataGridLength.Auto;
                case ColumnDataType.Boolean:
                    return DataGridLength.Auto;
                case ColumnDataType.LongText:
                    return new DataGridLength(250);
                case ColumnDataType.Text:
                default:
                    return new DataGridLength(150);
            }
        }

        /// <summary>
        /// Two-way binding with PropertyChanged updates the source on each click. SortMemberPath
        /// gives the template column a field to sort by.
        /// </summary>
        private static DataGridTemplateColumn CreateCheckboxColumn(Column columnDef)
        {
            var template = new DataTemplate();
            var factory = new FrameworkElementFactory(typeof(CheckBox));
            factory.SetBinding(ToggleButton.IsCheckedProperty, new Binding(columnDef.DataField)
            {
                Mode = BindingMode.TwoWay,
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            });
            factory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
            factory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            factory.SetValue(UIElement.FocusableProperty, false);

            template.VisualTree = factory;

            return new DataGridTemplateColumn
            {
                CellTemplate = template,
                CanUserResize = false,
                SortMemberPath = columnDef.DataField
            };
        }

        /// <summary>
        /// Read-only 16-by-16 image centered in the cell. The Source is bound directly to the data
        /// field.
        /// </summary>
        private static DataGridTemplateColumn CreateImageColumn(Column columnDef)
        {
            var template = new DataTemplate();
            var factory = new FrameworkElementFactory(typeof(System.Windows.Controls.Image));
            factory.SetValue(System.Windows.Controls.Image.SourceProperty, new Binding(columnDef.DataField));
            factory.SetValue(FrameworkElement.WidthProperty, 16.0);
            factory.SetValue(FrameworkElement.HeightProperty, 16.0);
            factory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
            factory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            factory.SetValue(RenderOptions.BitmapScalingModeProperty, BitmapScalingMode.HighQuality);

            template.VisualTree = factory;

            return new DataGridTemplateColumn
            {
                CellTemplate = template,
                IsReadOnly = true,
                SortMemberPath = columnDef.DataField
            };
        }

        /// <summary>
        /// The status cell shows FalseText in neutral colors. The DataTrigger switches it to
        /// TrueText and success colors when the field equals true.
        /// </summary>
        private static DataGridTemplateColumn CreateStatusColumn(Column columnDef)
        {
            var template = new DataTemplate();
            var borderFactory = new FrameworkElementFactory(typeof(Border));
            borderFactory.Name = "VelverenStatusBorder";
            borderFactory.SetValue(Border.CornerRadiusProperty, new CornerRadius(3));
            borderFactory.SetValue(Border.PaddingProperty, new Thickness(8, 1, 8, 1));
            borderFactory.SetValue(Border.BorderThicknessProperty, new Thickness(1));
            borderFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Left);
            borderFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            borderFactory.SetValue(FrameworkElement.MarginProperty, new Thickness(4, 2, 4, 2));
            borderFactory.SetValue(Border.BackgroundProperty, Brushes.Transparent);
            borderFactory.SetValue(Border.BorderBrushProperty, Brushes.Transparent);

            var textFactory = new FrameworkElementFactory(typeof(TextBlock));
            textFactory.Name = "VelverenStatusText";
            textFactory.SetValue(TextBlock.TextProperty, columnDef.FalseText);
            textFactory.SetValue(TextBlock.FontWeightProperty, FontWeights.SemiBold);
            textFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            textFactory.SetValue(TextBlock.ForegroundProperty, new DynamicResourceExtension("SecondaryTextBrush"));
            borderFactory.AppendChild(textFactory);

            template.VisualTree = borderFactory;

            var trigger = new DataTrigger
            {
                Binding = new Binding(columnDef.DataField),
                Value = true
            };

            // Each Setter reaches its element through TargetName, so these strings must match the
            // Name values given to the two factories above.
            trigger.Setters.Add(new Setter(TextBlock.TextProperty, columnDef.TrueText, "VelverenStatusText"));
            trigger.Setters.Add(new Setter(TextBlock.ForegroundProperty, new DynamicResourceExtension("SuccessBrush"), "VelverenStatusText"));
            trigger.Setters.Add(new Setter(Border.BackgroundProperty, new DynamicResourceExtension("SuccessBackgroundBrush"), "VelverenStatusBorder"));
            trigger.Setters.Add(new Setter(Border.BorderBrushProperty, new DynamicResourceExtension("SuccessBrush"), "VelverenStatusBorder"));
            template.Triggers.Add(trigger);

            return new DataGridTemplateColumn
            {
                CellTemplate = template,
                IsReadOnly = true,
                SortMemberPath = columnDef.DataField
            };
        }

        /// <summary>
        /// Read-only definitions get a OneWay binding, so the source is never written back.
        /// Editable ones use TwoWay.
        /// </summary>
        private static DataGridTextColumn CreateTextColumn(Column columnDef)
        {
            var column = new DataGridTextColumn
            {
                Binding = new Binding(columnDef.DataField)
                {
                    Mode = columnDef.IsReadOnly ? BindingMode.OneWay : BindingMode.TwoWay
                },
                IsReadOnly = columnDef.IsReadOnly
            };

            // ElementStyle styles only the display TextBlock, not the editing TextBox.
            var elementStyle = new Style(typeof(TextBlock));
            elementStyle.Setters.Add(new Setter(System.Windows.Controls.Control.VerticalAlignmentProperty, VerticalAlignment.Center));

            // Wrapped columns grow the row's height, which is what AllowRowsToGrowForWrappedText
            // enables. Other columns are cut off with an ellipsis.
            if (columnDef.WrapText)
            {
                elementStyle.Setters.Add(new Setter(TextBlock.TextWrappingProperty, TextWrapping.Wrap));
            }
            else
            {
                elementStyle.Setters.Add(new Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis));
            }

            // The tooltip is bound to the same field, so a value cut off by the ellipsis can still
            // be read in full.
            elementStyle.Setters.Add(new Setter(FrameworkElement.ToolTipProperty, new Binding(columnDef.DataField)));

            if (columnDef.CellPadding.HasValue)
            {
                elementStyle.Setters.Add(new Setter(TextBlock.PaddingProperty, columnDef.CellPadding.Value));
            }

            column.ElementStyle = elementStyle;

            return column;
        }
    }
}
