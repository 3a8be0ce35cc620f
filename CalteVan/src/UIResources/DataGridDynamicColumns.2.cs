/*
 * Builds a DataGrid's columns from a ColumnConfig attached property and keeps them in step with
 * changes to its Columns collection. Setting the config keeps columns that were not generated
 * here, rebuilds one generated column per definition and subscribes a CollectionChanged handler
 * that appends or removes columns later. When LastColumnFillsSpace is set, the last non-collapsed
 * column is made to take the remaining width. With horizontal scrolling disabled it gets a star
 * width; otherwise a pixel width is recomputed on resize, load and scroll. Private attached
 * properties hold the per-grid and per-column state and the handlers, so they can be found and
 * detached again.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;

using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using CalteVan.Services;

namespace CalteVan.UIResources;

public static class DataGridDynamicColumns
{
    /// <summary>
    /// Setting this on a DataGrid rebuilds its generated columns; on any other object the change
    /// handler does nothing.
    /// </summary>
    public static readonly DependencyProperty ColumnConfigProperty =
        DependencyProperty.RegisterAttached(
            "ColumnConfig",
            typeof(ColumnConfig),
            typeof(DataGridDynamicColumns),
            new PropertyMetadata(null, OnColumnConfigChanged));

    /// <summary>
    /// Links a generated column back to its Column definition; a null value marks a column not
    /// created by this class, and removal and width restoring both look the definition up here.
    /// </summary>
    private static readonly DependencyProperty SourceDefinitionProperty =
        DependencyProperty.RegisterAttached(
            "SourceDefinition",
            typeof(Column),
            typeof(DataGridDynamicColumns),
            new PropertyMetadata(null));

    /// <summary>
    /// Marks the column currently acting as the fill column, so a later recalculation can give it
    /// its normal width back.
    /// </summary>
    private static readonly DependencyProperty IsFillColumnProperty =
        DependencyProperty.RegisterAttached(
            "IsFillColumn",
            typeof(bool),
            typeof(DataGridDynamicColumns),
            new PropertyMetadata(false));

    /// <summary>
    /// Set once per grid so the size, load and scroll handlers in EnsureFillHook are attached only
    /// one time.
    /// </summary>
    private static readonly DependencyProperty FillHookedProperty =
        DependencyProperty.RegisterAttached(
            "FillHooked",
            typeof(bool),
            typeof(DataGridDynamicColumns),
            new PropertyMetadata(false));

    /// <summary>
    /// Re-entry guard for UpdateFillColumnWidth, because changing a column width can raise layout
    /// events whose handlers call it again.
    /// </summary>
    private static readonly DependencyProperty FillInProgressProperty =
        DependencyProperty.RegisterAttached(
            "FillInProgress",
            typeof(bool),
            typeof(DataGridDynamicColumns),
            new PropertyMetadata(false));

    /// <summary>
    /// The CollectionChanged handler attached to the grid's current config, kept so it can be
    /// detached when the config is replaced.
    /// </summary>
    private static readonly DependencyProperty CollectionHandlerProperty =
        DependencyProperty.RegisterAttached(
            "CollectionHandler",
            typeof(NotifyCollectionChangedEventHandler),
            typeof(DataGridDynamicColumns),
            new PropertyMetadata(null));

    /// <summary>
    /// The visibility handler attached to a column, kept so it can be detached later.
    /// </summary>
    private static readonly DependencyProperty VisibilityHandlerProperty =
        DependencyProperty.RegisterAttached(
            "VisibilityHandler",
            typeof(EventHandler),
            typeof(DataGridDynamicColumns),
            new PropertyMetadata(null));

    public static ColumnConfig GetColumnConfig(DependencyObject obj) =>
        (ColumnConfig)obj.GetValue(ColumnConfigProperty);

    public static void SetColumnConfig(DependencyObject obj, ColumnConfig value) =>
        obj.SetValue(ColumnConfigProperty, value);

    private static void OnColumnConfigChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if(d is not DataGrid dataGrid)
        {
            return;
        }

        // The old handler closes over this grid, so it is detached first; otherwise edits to the
        // old config would still change this grid.
        if(e.OldValue is ColumnConfig oldConfig &&
            dataGrid.GetValue(CollectionHandlerProperty) is NotifyCollectionChangedEventHandler oldHandler)
        {
            oldConfig.Columns.CollectionChanged -= oldHandler;
            dataGrid.ClearValue(CollectionHandlerProperty);
        }

        if(e.NewValue is not ColumnConfig config)
        {
            return;
        }

        // Columns without a source definition (for example ones declared in markup) are kept and
        // re-added first, so generated columns always come after them.
        List<DataGridColumn> existingColumns = dataGrid.Columns
            .Where(column => column.GetValue(SourceDefinitionProperty) is null)
            .ToList();

        // Visibility handlers are removed before clearing so closures from a previous config stop
        // recalculating fill widths; columns without a stored handler are untouched.
        foreach(DataGridColumn column in dataGrid.Columns)
        {
            UnhookVisibility(column);
        }

        dataGrid.Columns.Clear();

        foreach(DataGridColumn column in existingColumns)
        {
            dataGrid.Columns.Add(column);
        }

        // One wrapping column is enough to switch the whole grid to auto row height.
        if(config.Columns.Any(c => c.WrapText))
        {
            AllowRowsToGrowForWrappedText(dataGrid);
        }

        foreach(Column columnDef in config.Columns)
        {
            // Definitions with an unrecognised CellType yield null and get no grid column.
            DataGridColumn? dataGridColumn = BuildDataGridColumn(columnDef);
            if(dataGridColumn is not null)
            {
                dataGrid.Columns.Add(dataGridColumn);
            }
        }

        if(config.LastColumnFillsSpace)
        {
            UpdateStarColumnWidth(dataGrid);

            // Recalculate star width when a column's visibility changes.
            DependencyPropertyDescriptor visibilityDescriptor = DependencyPropertyDescriptor.FromProperty(
                DataGridColumn.VisibilityProperty, typeof(DataGridColumn));

            // Every column gets a handler, including the kept non-generated ones, because hiding
            // or showing any of them can change which column is last visible.
            foreach(DataGridColumn column in dataGrid.Columns)
            {
                EventHandler visibilityHandler = (object? s, EventArgs _) =>
                {
                    UpdateStarColumnWidth(dataGrid);
                };
                visibilityDescriptor.AddValueChanged(column, visibilityHandler);
                column.SetValue(VisibilityHandlerProperty, visibilityHandler);
            }
        }

        // The handler captures this grid; it is stored so replacing the config can detach it.
        NotifyCollectionChangedEventHandler collectionHandler = (_, ce) =>
        {
            // Only Add and Remove change columns; other actions such as Replace, Move or Reset
            // leave the columns as they are and only the fill recalculation below runs.
            if(ce.Action is NotifyCollectionChangedAction.Add)
            {
                // New columns are always appended to the end of the grid, whatever index they were
                // inserted at in the config.
                foreach(Column col in ce.NewItems!)
                {
                    DataGridColumn? newColumn = BuildDataGridColumn(col);
                    if(newColumn is not null)
                    {
                        if(col.WrapText)
                        {
                            AllowRowsToGrowForWrappedText(dataGrid);
                        }
                        dataGrid.Columns.Add(newColumn);

                        // In fill mode a new column needs its own visibility hook, just like the
                        // ones created when the config was set.
                        if(config.LastColumnFillsSpace)
                        {
                            DependencyPropertyDescriptor visDescriptor = DependencyPropertyDescriptor.FromProperty(
                                DataGridColumn.VisibilityProperty, typeof(DataGridColumn));
                            EventHandler visHandler = (object? s, EventArgs _) =>
                            {
                                UpdateStarColumnWidth(dataGrid);
                            };
                            visDescriptor.AddValueChanged(newColumn, visHandler);
                            newColumn.SetValue(VisibilityHandlerProperty, visHandler);
                        }
                    }
                }
            }
            else if(ce.Action is NotifyCollectionChangedAction.Remove)
            {
                // A definition whose CellType produced no column finds no match here and is
                // skipped.
                foreach(Column colDef in ce.OldItems!)
                {
                    // Removal matches on the source definition, so only the column generated from
                    // this definition is removed.
                    DataGridColumn? colToRemove = dataGrid.Columns
                        .FirstOrDefault(c => ReferenceEquals(c.GetValue(SourceDefinitionProperty), colDef));

                    if(colToRemove is not null)
                    {
                        UnhookVisibility(colToRemove);
                        dataGrid.Columns.Remove(colToRemove);
                    }
                }
            }

            // Runs after any change, since adding or removing a column can change which column is
            // last visible.
            if(config.LastColumnFillsSpace)
            {
                UpdateStarColumnWidth(dataGrid);
            }
        };
        config.Columns.CollectionChanged += collectionHandler;
        dataGrid.SetValue(CollectionHandlerProperty, collectionHandler);
    }

    /// <summary>
    /// Does nothing when the column has no stored handler, so calling it on any column is allowed.
    /// </summary>
    private static void UnhookVisibility(DataGridColumn column)
    {
        if(column.GetValue(VisibilityHandlerProperty) is EventHandler handler)
        {
            DependencyPropertyDescriptor.FromProperty(DataGridColumn.VisibilityProperty, typeof(DataGridColumn))
                .RemoveValueChanged(column, handler);
            column.ClearValue(VisibilityHandlerProperty);
        }
    }

    /// <summary>
    /// Returns null for an unknown CellType; otherwise sets header, visibility, resizing, minimum
    /// width and starting width on top of what the specific factory produced.
    /// </summary>
    private static DataGridColumn? BuildDataGridColumn(Column columnDef)
    {
        DataGridColumn? dataGridColumn = columnDef.CellType switch
        {
            CellType.SelectedColumn => CreateCheckboxColumn(columnDef),
            CellType.ImageColumn    => CreateImageColumn(columnDef),
            CellType.TextColumn     => CreateTextColumn(columnDef),
            CellType.StatusColumn   => CreateStatusColumn(columnDef),
            _ => null
        };

        if(dataGridColumn is null)
        {
            return null;
        }

        dataGridColumn.Header = columnDef.Header;
        dataGridColumn.Visibility = columnDef.Visibility;
        // This assignment comes after the factory, so IsResizable overrides the CanUserResize =
        // false set in CreateCheckboxColumn.
        dataGridColumn.CanUserResize = columnDef.IsResizable;
        // Attaching the definition is what marks the column as generated for the rebuild and
        // removal logic.
        dataGridColumn.SetValue(SourceDefinitionProperty, columnDef);

        // Apply minimum width - explicit value takes precedence, otherwise use defaults
        if(columnDef.MinWidth > 0)
        {
            dataGridColumn.MinWidth = columnDef.MinWidth;
        }
        else
        {
            if(columnDef.DataType == ColumnDataType.Integer || 
               columnDef.DataType == ColumnDataType.DateTime || 
               columnDef.DataType == ColumnDataType.Boolean)
            {
                if(columnDef.CellType == CellType.TextColumn)
                {
                    // Estimate minimum width based on header length (rough approximation: 7px per char + 20px padding)
                    double estimatedWidth = (columnDef.Header?.Length ?? 0) * 7 + 20;
                    dataGridColumn.MinWidth = estimatedWidth;
                }
            }
        }

        // Apply starting width if specified (takes precedence over defaults)
        if(!double.IsNaN(columnDef.StartingWidth))
        {
            // A double converts to a pixel DataGridLength; NaN means no starting width was given.
            dataGridColumn.Width = columnDef.StartingWidth;
        }
        else
        {
            dataGridColumn.Width = GetDefaultColumnWidth(columnDef);
        }

        return dataGridColumn;
    }

    /// <summary>
    /// Picks the last column that is not Collapsed (Hidden columns still count), resets any earlier
    /// fill or star column, and then makes the picked column fill either by star width or by a
    /// computed pixel width.
    /// </summary>
    internal static void UpdateStarColumnWidth(DataGrid dataGrid)
    {
        DataGridColumn? firstVisibleColumn = dataGrid.Columns
            .LastOrDefault(c => c.Visibility != Visibility.Collapsed);

        if(firstVisibleColumn is null)
        {
            return;
        }

        foreach(DataGridColumn column in dataGrid.Columns)
        {
            if(column == firstVisibleColumn)
            {
                continue;
            }

            // A column that was filling before gets its StartingWidth or default width back. For
            // example, after a new column is appended the previous last column returns to, say,
            // 150 px. Columns without a definition only lose the flag and keep their current
            // width.
            if(column.Width.IsStar || (bool)column.GetValue(IsFillColumnProperty))
            {
                column.SetValue(IsFillColumnProperty, false);
                if(column.GetValue(SourceDefinitionProperty) is Column colDef)
                {
                    column.Width = !double.IsNaN(colDef.StartingWidth)
                        ? new DataGridLength(colDef.StartingWidth)
                        : GetDefaultColumnWidth(colDef);
                }
            }
        }

        firstVisibleColumn.SetValue(IsFillColumnProperty, true);
        // With scrolling disabled a one-star width lets the grid share the space itself; otherwise
        // the width is computed in pixels and kept current by the hooks.
        bool allowHorizontalScroll = dataGrid.HorizontalScrollBarVisibility != ScrollBarVisibility.Disabled;

        if(!allowHorizontalScroll)
        {
            firstVisibleColumn.Width = new DataGridLength(1, DataGridLengthUnitType.Star);
        }
        else
        {
            EnsureFillHook(dataGrid);
            UpdateFillColumnWidth(dataGrid);
        }
    }

    /// <summary>
    /// Sets the last visible column to the space left over by the others. For example, with 800 px
    /// available and other columns of 150, 250 and 40 px, the target is 360 px; if the fill
    /// column's MinWidth is 400, it stays 400 and the grid scrolls horizontally.
    /// </summary>
    private static void UpdateFillColumnWidth(DataGrid dataGrid)
    {
        if((bool)dataGrid.GetValue(FillInProgressProperty))
        {
            return;
        }

        DataGridColumn? fillColumn = dataGrid.Columns
            .LastOrDefault(c => c.Visibility != Visibility.Collapsed);

        if(fillColumn is null)
        {
            return;
        }

        double availableWidth = GetAvailableWidth(dataGrid);
        // Before the first layout ActualWidth is 0, so the result is not positive and nothing is
        // changed; the Loaded hook retries later.
        if(availableWidth <= 0)
        {
            return;
        }

        double totalFixed = 0;
        foreach(DataGridColumn column in dataGrid.Columns)
        {
            if(column.Visibility == Visibility.Collapsed || column == fillColumn)
            {
                continue;
            }

            // Columns not laid out yet report an ActualWidth of 0, so their MinWidth stands in for
            // their real width.
            totalFixed += column.ActualWidth > 0 ? column.ActualWidth : column.MinWidth;
        }

        double targetWidth = Math.Max(availableWidth - totalFixed, fillColumn.MinWidth);
        // Differences of one pixel or less are ignored, so rounding does not cause the width to be
        // set again on every layout pass.
        if(Math.Abs(fillColumn.ActualWidth - targetWidth) <= 1)
        {
            return;
        }

        dataGrid.SetValue(FillInProgressProperty, true);
        try
        {
            fillColumn.Width = new DataGridLength(targetWidth);
        }
        finally
        {
            dataGrid.SetValue(FillInProgressProperty, false);
        }
    }

    /// <summary>
    /// Starts from the grid's rendered width and subtracts border, padding and row headers, plus
    /// the system scroll bar width while the vertical bar is shown.
    /// </summary>
    private static double GetAvailableWidth(DataGrid dataGrid)
    {
        double width = dataGrid.ActualWidth
            - dataGrid.BorderThickness.Left
            - dataGrid.BorderThickness.Right
            - dataGrid.Padding.Left
            - dataGrid.Padding.Right
            - dataGrid.RowHeaderActualWidth;

        ScrollViewer? scrollViewer = FindScrollViewer(dataGrid);
        if(scrollViewer is not null &&
            scrollViewer.ComputedVerticalScrollBarVisibility == Visibility.Visible)
        {
            width -= SystemParameters.VerticalScrollBarWidth;
        }

        return width;
    }

    /// <summary>
    /// The flag is set before subscribing, so later calls for the same grid return at once and the
    /// handlers are added once.
    /// </summary>
    private static void EnsureFillHook(DataGrid dataGrid)
    {
        if((bool)dataGrid.GetValue(FillHookedProperty))
        {
            return;
        }

        dataGrid.SetValue(FillHookedProperty, true);

        dataGrid.SizeChanged += (_, e) =>
        {
            if(e.WidthChanged)
            {
                UpdateFillColumnWidth(dataGrid);
            }
        };

        // The ScrollViewer lives in the grid's template, so it is looked up on Loaded.
        // ScrollChanged also fires when the viewport changes, for example when the vertical scroll
        // bar appears and narrows the available width.
        dataGrid.Loaded += (_, _) =>
        {
            ScrollViewer? scrollViewer = FindScrollViewer(dataGrid);
            if(scrollViewer is not null)
            {
                scrollViewer.ScrollChanged += (_, _) => UpdateFillColumnWidth(dataGrid);
            }

            UpdateFillColumnWidth(dataGrid);
        };
    }

    /// <summary>
    /// Searches the visual children depth-first and returns the first ScrollViewer found; before
    /// the template is applied there are no children and it returns null.
    /// </summary>
    private static ScrollViewer? FindScrollViewer(DependencyObject? parent)
    {
        if(parent is null)
        {
            return null;
        }

        int childCount = VisualTreeHelper.GetChildrenCount(parent);
        for(int i = 0; i < childCount; i++)
        {
            DependencyObject child = VisualTreeHelper.GetChild(parent, i);
            if(child is ScrollViewer scrollViewer)
            {
                return scrollViewer;
            }

            ScrollViewer? nested = FindScrollViewer(child);
            if(nested is not null)
            {
                return nested;
            }
        }

        return null;
    }

    /// <summary>
    /// A fixed RowHeight would clip wrapped text. For example, RowHeight 28 with MinRowHeight 0
    /// becomes auto height with MinRowHeight 28, so rows still never get shorter than before. An
    /// already automatic RowHeight (NaN) is left alone.
    /// </summary>
    private static void AllowRowsToGrowForWrappedText(DataGrid dataGrid)
    {
        double rowHeight = dataGrid.RowHeight;
        if(double.IsNaN(rowHeight))
        {
            return;
        }

        if(dataGrid.MinRowHeight < rowHeight)
        {
            dataGrid.MinRowHeight = rowHeight;
        }

        dataGrid.RowHeight = double.NaN;
    }

    /// <summary>
    /// Cell type is tested before data type, so a checkbox column with Boolean data gets 40 px
    /// rather than Auto.
    /// </summary>
    private static DataGridLength GetDefaultColumnWidth(Column columnDef)
    {
        return columnDef switch
        {
            { CellType: CellType.SelectedColumn } => new DataGridLength(40),
            { CellType: CellType.ImageColumn }    => new DataGridLength(30),
            // Anchor auto-width columns (Integer, DateTime, Boolean) to content width
            { DataType: ColumnDataType.Integer }  => DataGridLength.Auto,
            { DataType: ColumnDataType.DateTime } => DataGridLength.Auto,
            { DataType: ColumnDataType.Boolean }  => DataGridLength.Auto,
            // LongText columns get wider default width for readability
            { DataType: ColumnDataType.LongText } => new DataGridLength(250),
            // Text columns get standard width
            { DataType: ColumnDataType.Text }     => new DataGridLength(150),
            _                                     => new DataGridLength(150)
        };
    }

    /// <summary>
    /// The binding writes to the item as soon as the box is clicked, with no cell commit. The
    /// checkbox cannot take focus, so focus stays on the cell, where
    /// DataGridBooleanCellSpaceKeyBehavior reads SortMemberPath to find the same property.
    /// </summary>
    private static DataGridTemplateColumn CreateCheckboxColumn(Column columnDef)
    {
        DataTemplate cellTemplate = new();
        FrameworkElementFactory checkboxFactory = new(typeof(CheckBox));
        checkboxFactory.SetBinding(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, new Binding(columnDef.DataField)
        {
            Mode = BindingMode.TwoWay,
            UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        });

        checkboxFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
        checkboxFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
        checkboxFactory.SetValue(UIElement.FocusableProperty, false);
        cellTemplate.VisualTree = checkboxFactory;

        return new DataGridTemplateColumn
        {
            CellTemplate = cellTemplate,
            CanUserResize = false,
            SortMemberPath = columnDef.DataField
        };
    }

    /// <summary>
    /// Shows the bound value as a 16 x 16 image; the column is read-only, so the cell never enters
    /// edit mode.
    /// </summary>
    private static DataGridTemplateColumn CreateImageColumn(Column columnDef)
    {
        DataTemplate cellTemplate = new();
        FrameworkElementFactory imageFactory = new(typeof(Image));

        imageFactory.SetValue(Image.SourceProperty, new Binding(columnDef.DataField));
        imageFactory.SetValue(FrameworkElement.WidthProperty, 16d);
        imageFactory.SetValue(FrameworkElement.HeightProperty, 16d);
        imageFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
        imageFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
        imageFactory.SetValue(RenderOptions.BitmapScalingModeProperty, BitmapScalingMode.HighQuality);
        cellTemplate.VisualTree = imageFactory;

        return new DataGridTemplateColumn
        {
            CellTemplate = cellTemplate,
            IsReadOnly = true,
            SortMemberPath = columnDef.DataField
        };
    }

    /// <summary>
    /// The text shows FalseText in a transparent capsule. Only a bound value equal to true fires
    /// the trigger and switches to TrueText and the success brushes, so null and false both show
    /// FalseText.
    /// </summary>
    private static DataGridTemplateColumn CreateStatusColumn(Column columnDef)
    {
        // Build the cell with a Border wrapping the TextBlock so we can apply a chip-style capsule.
        // The dynamic resources resolve at runtime against the app theme dictionary.
        DataTemplate cellTemplate = new();

        FrameworkElementFactory borderFactory = new(typeof(Border));
        // The names let the trigger setters below target the border and the text block inside the
        // template.
        borderFactory.Name = "VelverenStatusBorder";
        borderFactory.SetValue(Border.CornerRadiusProperty, new CornerRadius(3));
        borderFactory.SetValue(Border.PaddingProperty, new Thickness(8, 1, 8, 1));
        borderFactory.SetValue(Border.BorderThicknessProperty, new Thickness(1));
        borderFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Left);
        borderFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
        borderFactory.SetValue(FrameworkElement.MarginProperty, new Thickness(4, 2, 4, 2));
        // Default background and border are transparent; the trigger below overrides them for the true value.
        borderFactory.SetValue(Border.BackgroundProperty, Brushes.Transparent);
        borderFactory.SetValue(Border.BorderBrushProperty, Brushes.Transparent);

        FrameworkElementFactory textBlockFactory = new(typeof(TextBlock));
        textBlockFactory.Name = "VelverenStatusText";
        textBlockFactory.SetValue(TextBlock.TextProperty, columnDef.FalseText);
        textBlockFactory.SetValue(TextBlock.FontWeightProperty, FontWeights.SemiBold);
        textBlockFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
        textBlockFactory.SetValue(TextBlock.ForegroundProperty, new DynamicResourceExtension("SecondaryTextBrush"));

        borderFactory.AppendChild(textBlockFactory);
        cellTemplate.VisualTree = borderFactory;

        DataTrigger trueTrigger = new()
        {
            Binding = new Binding(columnDef.DataField),
            Value = true
        };
        trueTrigger.Setters.Add(new Setter(TextBlock.TextProperty, columnDef.TrueText, "VelverenStatusText"));
        trueTrigger.Setters.Add(new Setter(TextBlock.ForegroundProperty, new DynamicResourceExtension("SuccessBrush"), "VelverenStatusText"));
        trueTrigger.Setters.Add(new Setter(Border.BackgroundProperty, new DynamicResourceExtension("SuccessBackgroundBrush"), "VelverenStatusBorder"));
        trueTrigger.Setters.Add(new Setter(Border.BorderBrushProperty, new DynamicResourceExtension("SuccessBrush"), "VelverenStatusBorder"));
        cellTemplate.Triggers.Add(trueTrigger);

        return new DataGridTemplateColumn
        {
            CellTemplate = cellTemplate,
            IsReadOnly = true,
            SortMemberPath = columnDef.DataField
        };
    }

    /// <summary>
    /// Read-only columns bind one way so the grid never writes back to the source.
    /// </summary>
    private static DataGridTextColumn CreateTextColumn(Column columnDef)
    {
        DataGridTextColumn dataGridTextColumn = new()
        {
            Binding = new Binding(columnDef.DataField)
            {
                Mode = columnDef.IsReadOnly ? BindingMode.OneWay : BindingMode.TwoWay
            },
            IsReadOnly = columnDef.IsReadOnly
        };

        Style elementStyle = new(typeof(TextBlock));
        elementStyle.Setters.Add(new Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center));

        // Apply text wrapping or trimming based on column configuration
        if(columnDef.WrapText)
        {
            elementStyle.Setters.Add(new Setter(TextBlock.TextWrappingProperty, TextWrapping.Wrap));
        }
        else
        {
            elementStyle.Setters.Add(new Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis));
        }

        // The tooltip shows the full bound value, which matters when the text is trimmed with an
        // ellipsis.
        elementStyle.Setters.Add(new Setter(FrameworkElement.ToolTipProperty, new Binding(columnDef.DataField)));

        // Apply padding to TextBlock if CellPadding is specified
        if(columnDef.CellPadding.HasValue)
        {
            elementStyle.Setters.Add(new Setter(TextBlock.PaddingProperty, columnDef.CellPadding.Value));
        }

        dataGridTextColumn.ElementStyle = elementStyle;

        return dataGridTextColumn;
    }
}
