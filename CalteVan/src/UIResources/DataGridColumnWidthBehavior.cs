using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace CalteVan.UIResources
{
    /// <summary>
    /// Provides automatic column width adjustment behavior for DataGrid.
    /// Scales the visible fixed-width columns so they fill the viewport, keeping manually resized columns at their width.
    /// </summary>
    public static class DataGridColumnWidthBehavior
    {
        /// <summary>
        /// The scroll host is found by this template part name; a template that names its
        /// ScrollViewer differently leaves AvailableColumnWidth on the ActualWidth fallback.
        /// </summary>
        private const string DataGridScrollViewerName = "DG_ScrollViewer";

        // Columns set to Width="Auto" don't report a concrete size, so the
        // "fill the viewport" algorithm assumes a reasonable default width for
        // them. Columns manually resized by the user are stored with their
        // exact width and take precedence over this value.
        private const double AssumedAutoColumnWidth = 100.0;

        // Guard against re-entrant adjustments: column widths are rewritten
        // during an adjustment, which fires the column WidthProperty handler and would
        // otherwise trigger another redistribution pass.
        private static readonly HashSet<DataGrid> AdjustingGrids = new();

        /// <summary>
        /// Dependency property to enable smart column width adjustment.
        /// </summary>
        public static readonly DependencyProperty EnableSmartResizingProperty =
            DependencyProperty.RegisterAttached(
                "EnableSmartResizing",
                typeof(bool),
                typeof(DataGridColumnWidthBehavior),
                new PropertyMetadata(false, OnEnableSmartResizingChanged));

        /// <summary>
        /// Dependency property to store original column widths.
        /// </summary>
        private static readonly DependencyProperty OriginalWidthsProperty =
            DependencyProperty.RegisterAttached(
                "OriginalWidths",
                typeof(Dictionary<DataGridColumn, DataGridLength>),
                typeof(DataGridColumnWidthBehavior),
                new PropertyMetadata(null));
        
        /// <summary>
        /// Dependency property to store the detached DataGrid scroll host.
        /// </summary>
        private static readonly DependencyProperty ScrollHostProperty =
            DependencyProperty.RegisterAttached(
                "ScrollHost",
                typeof(ScrollViewer),
                typeof(DataGridColumnWidthBehavior),
                new PropertyMetadata(null));

        /// <summary>
        /// The handlers attached to a column and to the grid's Columns, kept so the same
        /// instances can be detached.
        /// </summary>
        private static readonly DependencyProperty VisibilityHandlerProperty =
            DependencyProperty.RegisterAttached("VisibilityHandler", typeof(EventHandler), typeof(DataGridColumnWidthBehavior));

        private static readonly DependencyProperty WidthHandlerProperty =
            DependencyProperty.RegisterAttached("WidthHandler", typeof(EventHandler), typeof(DataGridColumnWidthBehavior));

        private static readonly DependencyProperty ColumnsHandlerProperty =
            DependencyProperty.RegisterAttached("ColumnsHandler", typeof(NotifyCollectionChangedEventHandler), typeof(DataGridColumnWidthBehavior));

        /// <summary>
        /// Set on a column the user resized by hand, so the viewport fill keeps its width.
        /// </summary>
        private static readonly DependencyProperty ManuallyResizedProperty =
            DependencyProperty.RegisterAttached("ManuallyResized", typeof(bool), typeof(DataGridColumnWidthBehavior), new PropertyMetadata(false));

        /// <summary>
        /// Gets the EnableSmartResizing value.
        /// </summary>
        public static bool GetEnableSmartResizing(DependencyObject obj)
        {
            return (bool)obj.GetValue(EnableSmartResizingProperty);
        }

        /// <summary>
        /// Sets the EnableSmartResizing value.
        /// </summary>
        public static void SetEnableSmartResizing(DependencyObject obj, bool value)
        {
            obj.SetValue(EnableSmartResizingProperty, value);
        }

        /// <summary>
        /// Gets the OriginalWidths value.
        /// </summary>
        private static Dictionary<DataGridColumn, DataGridLength> GetOriginalWidths(DependencyObject obj)
        {
            return (Dictionary<DataGridColumn, DataGridLength>)obj.GetValue(OriginalWidthsProperty);
        }

        /// <summary>
        /// Sets the OriginalWidths value.
        /// </summary>
        private static void SetOriginalWidths(DependencyObject obj, Dictionary<DataGridColumn, DataGridLength> value)
        {
            obj.SetValue(OriginalWidthsProperty, value);
        }

        /// <summary>
        /// Called when EnableSmartResizing property changes.
        /// </summary>
        private static void OnEnableSmartResizingChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not DataGrid dataGrid) return;

            // Enabling rebuilds an empty width map, so widths remembered before an earlier disable
            // are not carried over.
            if ((bool)e.NewValue)
            {
                // Initialize the dictionary and attach event handlers
                SetOriginalWidths(dataGrid, new Dictionary<DataGridColumn, DataGridLength>());
                dataGrid.Loaded += DataGrid_Loaded;
                dataGrid.SizeChanged += DataGrid_SizeChanged;
                // AddHandler is used because ScrollChanged bubbles up from the inner ScrollViewer
                // and is not a CLR event on the DataGrid itself.
                dataGrid.AddHandler(ScrollViewer.ScrollChangedEvent, new ScrollChangedEventHandler(DataGrid_ScrollChanged));

                // Subscribe to Columns.CollectionChanged to handle dynamic columns
                if (dataGrid.Columns is INotifyCollectionChanged collection)
                {
                    // The lambda captures dataGrid so OnColumnsChanged knows which grid the
                    // columns belong to.
                    NotifyCollectionChangedEventHandler columnsHandler = (s, args) =>
                        OnColumnsChanged(dataGrid, args);
                    dataGrid.SetValue(ColumnsHandlerProperty, columnsHandler);
                    collection.CollectionChanged += columnsHandler;
                }

                // Subscribe to column visibility and width changes
                foreach (var column in dataGrid.Columns)
                {
                    // Only columns present at enable time are hooked here; columns added later are
                    // hooked in OnColumnsChanged.
                    SubscribeToColumnVisibilityChanged(dataGrid, column);
                    SubscribeToColumnWidthChanged(dataGrid, column);
                }
            }
            else
            {
                // Detach events
                dataGrid.Loaded -= DataGrid_Loaded;
                dataGrid.SizeChanged -= DataGrid_SizeChanged;
                dataGrid.RemoveHandler(ScrollViewer.ScrollChangedEvent, new ScrollChangedEventHandler(DataGrid_ScrollChanged));
                if (dataGrid.Columns is INotifyCollectionChanged collection &&
                    dataGrid.GetValue(ColumnsHandlerProperty) is NotifyCollectionChangedEventHandler columnsHandler)
                {
                    collection.CollectionChanged -= columnsHandler;
                    dataGrid.ClearValue(ColumnsHandlerProperty);
                }

                // Unsubscribe from column visibility and width changes
                foreach (var column in dataGrid.Columns)
                {
                    UnsubscribeFromColumnVisibilityChanged(dataGrid, column);
                    UnsubscribeFromColumnWidthChanged(dataGrid, column);
                    column.ClearValue(ManuallyResizedProperty);
                }

                // Clean up
                SetOriginalWidths(dataGrid, null!);
                // Clearing the cached scroll host makes a later enable look it up again in the
                // current visual tree.
                dataGrid.SetValue(ScrollHostProperty, null!);
                // Removing the grid here means a disable during an adjustment does not leave it
                // stuck as "adjusting".
                AdjustingGrids.Remove(dataGrid);
            }
        }

        /// <summary>
        /// Subscribes to the Visibility changed event of a column.
        /// </summary>
        private static void SubscribeToColumnVisibilityChanged(DataGrid dataGrid, DataGridColumn column)
        {
            var dpd = DependencyPropertyDescriptor.FromProperty(
                DataGridColumn.VisibilityProperty,
                typeof(DataGridColumn));

            // The handler closes over both the grid and the column, so one column gets one handler
            // per subscribe call.
            EventHandler handler = (s, e) => OnColumnVisibilityChanged(dataGrid, column);
            column.SetValue(VisibilityHandlerProperty, handler);
            dpd?.AddValueChanged(column, handler);
        }

        /// <summary>
        /// Unsubscribes from the Visibility changed event of a column.
        /// </summary>
        private static void UnsubscribeFromColumnVisibilityChanged(DataGrid dataGrid, DataGridColumn column)
        {
            var dpd = DependencyPropertyDescriptor.FromProperty(
                DataGridColumn.VisibilityProperty,
                typeof(DataGridColumn));

            if (column.GetValue(VisibilityHandlerProperty) is EventHandler handler)
            {
                dpd?.RemoveValueChanged(column, handler);
                column.ClearValue(VisibilityHandlerProperty);
            }
        }

        /// <summary>
        /// Subscribes to the Width changed event of a column. This is what allows the grid to
        /// remember and react to manual column resizing.
        /// </summary>
        private static void SubscribeToColumnWidthChanged(DataGrid dataGrid, DataGridColumn column)
        {
            var dpd = DependencyPropertyDescriptor.FromProperty(
                DataGridColumn.WidthProperty,
                typeof(DataGridColumn));

            EventHandler handler = (s, e) => OnColumnWidthChanged(dataGrid, column);
            column.SetValue(WidthHandlerProperty, handler);
            dpd?.AddValueChanged(column, handler);
        }

        /// <summary>
        /// Unsubscribes from the Width changed event of a column.
        /// </summary>
        private static void UnsubscribeFromColumnWidthChanged(DataGrid dataGrid, DataGridColumn column)
        {
            var dpd = DependencyPropertyDescriptor.FromProperty(
                DataGridColumn.WidthProperty,
                typeof(DataGridColumn));

            if (column.GetValue(WidthHandlerProperty) is EventHandler handler)
            {
                dpd?.RemoveValueChanged(column, handler);
                column.ClearValue(WidthHandlerProperty);
            }
        }

        /// <summary>
        /// Called whenever a column's Width changes. When the change comes from the user
        /// manually resizing a column, the change is redistributed: the column keeps exactly
        /// the new width it was dragged to, and the remaining columns share everything else.
        /// Changes made by the grid's own adjustment passes are ignored.
        /// </summary>
        private static void OnColumnWidthChanged(DataGrid dataGrid, DataGridColumn column)
        {
            // Skip changes raised while this grid is itself adjusting widths.
            if (AdjustingGrids.Contains(dataGrid))
                return;

            // Only visible, concrete-width columns take part; star widths have no fixed value.
            if (column.Visibility != Visibility.Visible || column.Width.IsStar)
                return;

            // Only changes made outside an adjustment pass reach this point, so any width change
            // seen here is treated as coming from the user.
            RedistributeAfterManualResize(dataGrid, column);
        }

        /// <summary>
        /// Applies a user-driven resize of <paramref name="changedColumn"/>: the column keeps
        /// the width it was dragged to, and the other visible fixed-width columns are scaled
        /// to fill the rest of the viewport.
        /// </summary>
        private static void RedistributeAfterManualResize(DataGrid dataGrid, DataGridColumn changedColumn)
        {
            // Add returns false when the grid is already adjusting, which stops the width writes
            // below from re-entering this method.
            if (!AdjustingGrids.Add(dataGrid))
                return;

            try
            {
                var originalWidths = GetOriginalWidths(dataGrid);
                if (originalWidths == null)
                    return;

                double available = AvailableColumnWidth(dataGrid);
                // NaN or a non-positive width means the grid has not been laid out yet, so nothing
                // is scaled.
                if (double.IsNaN(available) || available <= 0)
                    return;

                // Resolve the width the user dragged this column to.
                double pinned = changedColumn.Width.IsAuto
                    ? AssumedAutoColumnWidth
                    : changedColumn.Width.Value;

                // The pinned width is clamped to the column's MinWidth and MaxWidth, so the stored
                // value is one the column can actually take.
                if (changedColumn.MinWidth > 0 && pinned < changedColumn.MinWidth)
                    pinned = changedColumn.MinWidth;
                if (!double.IsPositiveInfinity(changedColumn.MaxWidth) && pinned > changedColumn.MaxWidth)
                    pinned = changedColumn.MaxWidth;

                // Remember the manual width first, so the fill pass below leaves it alone and
                // any later toggle/reload keeps it.
                originalWidths[changedColumn] = new DataGridLength(pinned);
                // A drag leaves a pixel width; an Auto column that reports its measured size is not
                // pinned.
                if (changedColumn.Width.IsAbsolute)
                    changedColumn.SetValue(ManuallyResizedProperty, true);

                // The resized column is excluded so the fill pass cannot change the width it was
                // just dragged to.
                var others = dataGrid.Columns
                    .Where(c => c != changedColumn && c.Visibility == Visibility.Visible && !c.Width.IsStar)
                    .ToList();

                if (!others.Any())
                    return;

                // With an 800 wide viewport and a column pinned at 300, the other columns share
                // 500.
                double target = available - pinned;
                // A pinned column as wide as the viewport or wider leaves nothing to share, so the
                // others keep their widths.
                if (target <= 0)
                    return;

                // Give every other column a stored width so the scaling below has a base.
                foreach (var column in others)
                {
                    // Existing entries, including earlier manual widths, are not replaced; only
                    // untracked columns get an assumed base.
                    if (!originalWidths.ContainsKey(column))
                        originalWidths[column] = new DataGridLength(AssumedWidthOf(column, originalWidths));
                }

                ScaleColumnsToFill(others, target, originalWidths);
            }
            finally
            {
                // The grid is always released, even after an early return or an exception, so
                // later resizes are not blocked.
                AdjustingGrids.Remove(dataGrid);
            }
        }

        /// <summary>
        /// Called when a column's Visibility property changes.
        /// </summary>
        private static void OnColumnVisibilityChanged(DataGrid dataGrid, DataGridColumn column)
        {
            var originalWidths = GetOriginalWidths(dataGrid);
            if (originalWidths == null) return;

            if (column.Visibility == Visibility.Visible)
            {
                // Column was made visible - store its width if not already stored
                if (!originalWidths.ContainsKey(column))
                {
                    // Star columns are never recorded; their width is relative and cannot be
                    // scaled.
                    if (!column.Width.IsStar)
                    {
                        // Get the current width value
                        double currentWidth = column.Width.IsAbsolute ? column.Width.Value : AssumedAutoColumnWidth;
                        // A zero width falls back to MinWidth, or to 150 when there is no
                        // MinWidth.
                        if (currentWidth <= 0)
                        {
                            // If width is 0 or invalid, use MinWidth or a default
                            currentWidth = column.MinWidth > 0 ? column.MinWidth : 150;
                        }
                        originalWidths[column] = new DataGridLength(currentWidth);
                    }
                }
            }

            // Let the grid fill the viewport with exactly the columns that should be shown
            AdjustColumnWidths(dataGrid);
        }

        /// <summary>
        /// Called when the Loaded event fires. Records the column widths and performs the
        /// first adjustment.
        /// </summary>
        private static void DataGrid_Loaded(object sender, RoutedEventArgs e)
        {
            if (sender is DataGrid dataGrid)
            {
                // Widths are stored before the adjustment so the first pass scales from the
                // declared widths, not from widths it has already changed.
                StoreColumnWidths(dataGrid);
                AdjustColumnWidths(dataGrid);
            }
        }

        /// <summary>
        /// Called when the DataGrid's layout size changes (window resize, maximize, etc.).
        /// Recomputes widths so the header and rows stay in sync with the new viewport width.
        /// </summary>
        private static void DataGrid_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Height-only changes are ignored because only the width affects column layout.
            if (sender is DataGrid dataGrid && e.WidthChanged)
            {
                AdjustColumnWidths(dataGrid);
            }
        }

        /// <summary>
        /// Called whenever a ScrollViewer inside the DataGrid raises ScrollChanged. Only the
        /// viewport-width delta matters: vertical scrolling and content overflow leave the
        /// viewport width untouched, so they never trigger a wasted column-resize pass.
        /// </summary>
        private static void DataGrid_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            // Changes of half a pixel or less, including pure vertical scrolling with a change of
            // 0, are treated as noise and do not trigger a pass.
            if (Math.Abs(e.ViewportWidthChange) <= 0.5)
                return;

            if (sender is DataGrid dataGrid)
            {
                AdjustColumnWidths(dataGrid);
            }
        }

        /// <summary>
        /// Called when Columns collection changes (columns added/removed).
        /// </summary>
        private static void OnColumnsChanged(DataGrid dataGrid, NotifyCollectionChangedEventArgs e)
        {
            if (e.Action == NotifyCollectionChangedAction.Add && e.NewItems != null)
            {
                foreach (DataGridColumn column in e.NewItems)
                {
                    SubscribeToColumnVisibilityChanged(dataGrid, column);
                    SubscribeToColumnWidthChanged(dataGrid, column);
                }
            }

            if (e.Action == NotifyCollectionChangedAction.Remove && e.OldItems != null)
            {
                foreach (DataGridColumn column in e.OldItems)
                {
                    UnsubscribeFromColumnVisibilityChanged(dataGrid, column);
                    UnsubscribeFromColumnWidthChanged(dataGrid, column);
                }
            }

            // Re-store widths and adjust
            if (e.Action == NotifyCollectionChangedAction.Add || 
                e.Action == NotifyCollectionChangedAction.Remove)
            {
                // StoreColumnWidths only adds missing entries, so removed columns stay in the map
                // and manual widths survive.
                StoreColumnWidths(dataGrid);
                AdjustColumnWidths(dataGrid);
            }
        }

        /// <summary>
        /// Stores the widths of all columns in the dictionary. Columns that are already
        /// recorded are left untouched, so a width the user set by dragging a column is
        /// never overwritten.
        /// </summary>
        private static void StoreColumnWidths(DataGrid dataGrid)
        {
            var originalWidths = GetOriginalWidths(dataGrid);
            if (originalWidths == null)
            {
                originalWidths = new Dictionary<DataGridColumn, DataGridLength>();
                SetOriginalWidths(dataGrid, originalWidths);
            }

            foreach (var column in dataGrid.Columns)
            {
                if (originalWidths.ContainsKey(column)) continue;
                // Collapsed columns are skipped; they are recorded in OnColumnVisibilityChanged
                // when they become visible.
                if (column.Width.IsStar || column.Visibility == Visibility.Collapsed) continue;

                double width = column.Width.IsAbsolute ? column.Width.Value : AssumedAutoColumnWidth;
                // Non-positive widths are not stored; AssumedWidthOf supplies a fallback for those
                // columns later.
                if (width > 0)
                {
                    originalWidths[column] = new DataGridLength(width);
                }
            }
        }

        /// <summary>
        /// Adjusts column widths so the visible fixed-width columns together fill the viewport.
        /// Columns resized by hand keep their width; the others are scaled to fill the rest.
        /// </summary>
        private static void AdjustColumnWidths(DataGrid dataGrid)
        {
            if (dataGrid.Columns == null || dataGrid.Columns.Count == 0) return;

            var originalWidths = GetOriginalWidths(dataGrid);
            // An empty map means Loaded has not stored anything yet, so no pass runs before the
            // first layout.
            if (originalWidths == null || originalWidths.Count == 0) return;

            double availableWidth = AvailableColumnWidth(dataGrid);
            if (double.IsNaN(availableWidth) || availableWidth <= 0) return;

            // Star-sized columns are left to WPF, and hidden columns are skipped entirely.
            var visibleColumns = dataGrid.Columns
                .Where(c => c.Visibility == Visibility.Visible && !c.Width.IsStar)
                .ToList();

            if (!visibleColumns.Any()) return;

            // Record the widths of any visible columns not yet tracked.
            foreach (var column in visibleColumns)
            {
                // The recording happens before the re-entrancy check, so untracked columns are
                // recorded even if the scale pass is then skipped.
                if (!originalWidths.ContainsKey(column))
                {
                    originalWidths[column] = new DataGridLength(AssumedWidthOf(column, originalWidths));
                }
            }

            // Skip if this grid is already being adjusted.
            if (!AdjustingGrids.Add(dataGrid))
                return;

            try
            {
                var pinnedColumns = visibleColumns.Where(c => (bool)c.GetValue(ManuallyResizedProperty)).ToList();
                double pinnedWidth = pinnedColumns.Sum(c => AssumedWidthOf(c, originalWidths));
                ScaleColumnsToFill(visibleColumns.Except(pinnedColumns).ToList(), availableWidth - pinnedWidth, originalWidths);
            }
            finally
            {
                AdjustingGrids.Remove(dataGrid);
            }
        }

        /// <summary>
        /// Scales the assumed widths of the given columns so their combined width equals
        /// <paramref name="targetWidth"/>, falling back to the remembered widths whenever
        /// the columns already fill the target or scaling would break a MinWidth.
        /// Any shortfall left after MinWidth clamping goes to the last column, within its MaxWidth.
        /// </summary>
        private static void ScaleColumnsToFill(
            IReadOnlyList<DataGridColumn> columns, double targetWidth,
            Dictionary<DataGridColumn, DataGridLength> originalWidths)
        {
            if (columns.Count == 0)
                return;

            double totalAssumed = 0;
            double totalMin = 0;
            foreach (var column in columns)
            {
                totalAssumed += AssumedWidthOf(column, originalWidths);
                totalMin += column.MinWidth > 0 ? column.MinWidth : 0;
            }

            // A total of zero would divide by zero below, so the pass stops.
            if (totalAssumed <= 0) return;

            // For example, assumed widths 100, 100 and 200 (total 400) with a target of 800 give a
            // factor of 2, so the columns become 200, 200 and 400.
            double scaleFactor = targetWidth / totalAssumed;

            // Scaling down below a column's MinWidth means that column simply can't be
            // shrunk below it, so the remembered widths are restored instead.
            bool anyColumnViolatesMin = scaleFactor < 1.0 &&
                columns.Any(column => column.MinWidth > 0 && AssumedWidthOf(column, originalWidths) * scaleFactor < column.MinWidth);

            // When the combined MinWidths or assumed widths already reach the target,
            // fall back to the remembered widths too.
            if (totalMin >= targetWidth || totalAssumed >= targetWidth || anyColumnViolatesMin)
            {
                foreach (var column in columns)
                {
                    // The 1 pixel tolerance avoids rewriting a width that already matches, which
                    // would raise another WidthProperty change.
                    if (originalWidths.TryGetValue(column, out var original) && !original.IsAuto &&
                        Math.Abs(column.Width.Value - original.Value) > 1.0)
                    {
                        column.Width = original;
                    }
                }

                return;
            }

            // Scale each column's assumed width to its share of the viewport.
            var scaled = new double[columns.Count];
            double usedWidth = 0;
            for (int i = 0; i < columns.Count; i++)
            {
                var column = columns[i];
                double width = AssumedWidthOf(column, originalWidths) * scaleFactor;
                // Clamping to MinWidth can only add width, so the total can go past the target but
                // not fall short because of the clamp.
                if (column.MinWidth > 0 && width < column.MinWidth)
                    width = column.MinWidth;

                scaled[i] = width;
                usedWidth += width;
            }

            // If the columns fall short of the target, the rest goes to the last column,
            // respecting that column's MaxWidth.
            int lastIndex = columns.Count - 1;
            double remainder = targetWidth - usedWidth;
            // Any positive remainder is given to the last column, up to its MaxWidth.
            if (remainder > 0)
            {
                double lastColumnMax = columns[lastIndex].MaxWidth;
                // If the last column is already at or above its MaxWidth, Math.Max gives 0, so the
                // shortfall is left unfilled.
                double maxRemainder = double.IsPositiveInfinity(lastColumnMax)
                    ? remainder
                    : Math.Max(0, lastColumnMax - scaled[lastIndex]);

                scaled[lastIndex] += Math.Min(remainder, maxRemainder);
            }

            for (int i = 0; i < columns.Count; i++)
            {
                var column = columns[i];
                // Only widths that differ by more than half a pixel are written, which keeps
                // WidthProperty change notifications to a minimum.
                if (Math.Abs(column.Width.Value - scaled[i]) > 0.5)
                    column.Width = new DataGridLength(scaled[i]);
            }
        }

        /// <summary>
        /// Width available to the columns: the scroll host's viewport, read when it has been
        /// measured. Otherwise falls back to the DataGrid's own width stripped of its chrome,
        /// row header and a visible vertical scrollbar.
        /// </summary>
        private static double AvailableColumnWidth(DataGrid dataGrid)
        {
            var scrollHost = ScrollHostOf(dataGrid);
            // ViewportWidth already excludes a shown scrollbar; the row headers sit inside the
            // viewport, so only their width is subtracted.
            if (scrollHost is { ViewportWidth: > 0 })
                return scrollHost.ViewportWidth - RowHeaderWidth(dataGrid);

            double width = dataGrid.ActualWidth - dataGrid.BorderThickness.Left -
                           dataGrid.BorderThickness.Right - dataGrid.Padding.Left -
                           dataGrid.Padding.Right - RowHeaderWidth(dataGrid);

            // The possible vertical scrollbar shrinks the viewport, so leave room for it.
            if (ScrollViewer.GetVerticalScrollBarVisibility(dataGrid) == ScrollBarVisibility.Visible)
                width -= SystemParameters.VerticalScrollBarWidth;

            return width;
        }

        /// <summary>
        /// Width the DataGrid reserves for its row headers. It is NaN until the grid has
        /// been measured, which is treated as zero.
        /// </summary>
        private static double RowHeaderWidth(DataGrid dataGrid)
        {
            bool rowHeadersVisible = dataGrid.HeadersVisibility == DataGridHeadersVisibility.All ||
                                     dataGrid.HeadersVisibility == DataGridHeadersVisibility.Row;

            if (!rowHeadersVisible)
                return 0;

            // RowHeaderActualWidth is NaN before the grid has been measured, so it counts as 0
            // until then.
            if (!double.IsNaN(dataGrid.RowHeaderActualWidth))
                return dataGrid.RowHeaderActualWidth;

            return 0;
        }

        /// <summary>
        /// The named ScrollViewer inside the DataGrid, found by name and then cached so
        /// the visual tree is only walked once per grid.
        /// </summary>
        private static ScrollViewer ScrollHostOf(DataGrid dataGrid)
        {
            // Once cached, the host is reused until the behaviour is disabled; a template swap
            // while enabled keeps the old reference.
            if (dataGrid.GetValue(ScrollHostProperty) is ScrollViewer cached)
                return cached;

            var scrollHost = FindScrollHost(dataGrid);
            // A miss is not cached, so the tree is searched again on each call until the host
            // exists.
            if (scrollHost != null)
                dataGrid.SetValue(ScrollHostProperty, scrollHost);

            return scrollHost;
        }

        /// <summary>
        /// Recursively searches the visual tree for the scroll host by its well-known name.
        /// </summary>
        private static ScrollViewer FindScrollHost(DependencyObject parent)
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);

                // The search is depth-first and returns the first ScrollViewer with the expected
                // name, so nested grids with the same name inside a cell could match first.
                if (child is ScrollViewer scrollViewer && scrollViewer.Name == DataGridScrollViewerName)
                {
                    return scrollViewer;
                }

                var found = FindScrollHost(child);
                if (found != null)
                {
                    return found;
                }
            }

            return null;
        }

        /// <summary>
        /// The width a column is assumed to own for the fill calculation: its remembered
        /// original width, falling back to its current width, then to a default for Auto
        /// columns (which report no concrete width of their own).
        /// </summary>
        private static double AssumedWidthOf(DataGridColumn column, Dictionary<DataGridColumn, DataGridLength> originalWidths)
        {
            if (!originalWidths.TryGetValue(column, out var remembered))
            {
                // Not recorded yet: fall back to the column's current width, or Auto's default.
                return column.ActualWidth > 0 ? column.ActualWidth : AssumedAutoColumnWidth;
            }

            // An Auto entry counts as 100 pixels so it still has a share in the scaling.
            return remembered.IsAuto ? AssumedAutoColumnWidth : remembered.Value;
        }
    }
}
