/*
 * Builds a WPF GridView from a ColumnConfig and serves as a one-way binding converter. Convert
 * walks the configured columns in order. For each checkbox or text column it creates a header, a
 * cell template parsed at run time from a XAML string, and a sort property name, then adds the
 * column. Other cell types get no column. The template helpers run once per matching column, so
 * each column gets its own newly parsed DataTemplate.
 */
using CalteVan.UIResources;
using System;
using System.Globalization;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;
using System.Xml;

namespace CalteVan.ViewModel;

public class ConfigToDynamicColumnConverter : IValueConverter
{
    /// <summary>
    /// Any value that is not a ColumnConfig returns Binding.DoNothing, so the bound property keeps
    /// its current value instead of being set.
    /// </summary>
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        if (value is ColumnConfig columnConfiguration)
        {
            GridView gridView = new();

            foreach (var column in columnConfiguration.Columns)
            {
                // Checkbox columns ignore the configured Visibility and StartingWidth; with no
                // Width set, the column is sized automatically.
                if (column.CellType == CellType.SelectedColumn)
                {
                    var header = new GridViewColumnHeader
                    {
                        Content = column.Header,
                        Height = 24,
                        VerticalContentAlignment = VerticalAlignment.Bottom
                    };

                    var gVCheckbox = new GridViewColumn
                    {
                        Header = header,
                        CellTemplate = GetCheckboxTemplate()
                    };

                    // The attached GridViewSort property records which data field this column
                    // sorts by.
                    gVCheckbox.SetValue(GridViewSort.PropertyNameProperty, column.DataField);

                    gridView.Columns.Add(gVCheckbox);
                }
                else if (column.CellType == CellType.TextColumn)
                {
                    var header = new GridViewColumnHeader
                    {
                        Content = column.Header,
                        Visibility = column.Visibility,
                        Height = 24,
                        VerticalContentAlignment = VerticalAlignment.Bottom,
                        Padding = new Thickness(5, 3, 3, 0)
                    };

                    var dataTemplate = GetToolTipTextTemplate(column.DataField, columnConfiguration.DataContextControlType);

                    // A collapsed column gets width 0 so it takes no space while staying in the
                    // GridView; for example, a visible column with StartingWidth 120 starts 120
                    // wide.
                    var gvText = new GridViewColumn
                    {
                        Header = header,
                        Width = column.Visibility == Visibility.Collapsed ? 0 : column.StartingWidth,
                        CellTemplate = dataTemplate
                    };

                    gvText.SetValue(GridViewSort.PropertyNameProperty, column.DataField);

                    gridView.Columns.Add(gvText);
                }
            }

            return gridView;
        }

        return Binding.DoNothing;
    }

    /// <summary>
    /// The converter only works one way, so converting a GridView back to a ColumnConfig throws.
    /// </summary>
    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        throw new NotSupportedException();
    }

    /// <summary>
    /// Parses a template of a centered CheckBox bound two-way to the row's IsSelected;
    /// UpdateSourceTrigger=PropertyChanged writes each click to the item at once rather than on
    /// focus loss.
    /// </summary>
    private DataTemplate GetCheckboxTemplate()
    {
        var checkboxXaml =
            @"<DataTemplate
                xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"">
                    <CheckBox
                        VerticalAlignment = ""Center""
                        HorizontalAlignment = ""Center""
                        IsChecked = ""{Binding Path=IsSelected, Mode=TwoWay, UpdateSourceTrigger=PropertyChanged}""/>
            </DataTemplate>";

        using var sr = new StringReader(checkboxXaml);
        return XamlReader.Load(XmlReader.Create(sr)) as DataTemplate;
    }

    /// <summary>
    /// Splices dataField into the binding path and datacontextControlType into an x:Type ancestor
    /// lookup; for example, dataField "Name" produces {Binding Name}. The tooltip repeats the cell
    /// text, and the trigger and data trigger clear it when the text is empty or null, so blank
    /// cells show no tooltip. A left double-click runs DoubleClickCommand from the DataContext of
    /// the nearest ancestor of that type, and the unprefixed type name resolves in the default WPF
    /// namespace.
    /// </summary>
    private DataTemplate GetToolTipTextTemplate(string dataField, string datacontextControlType)
    {
        var tooltipTextXaml = @"<DataTemplate 
                                    xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" 
                                    xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""> 
                                        <TextBlock Text=""{Binding " + dataField + @"}""> 
                                            <TextBlock.Style> 
                                                <Style TargetType=""TextBlock""> 
                                                    <Setter Property=""ToolTip"" Value=""{Binding RelativeSource={RelativeSource Self}, Path=Text}"" /> 
                                                    <Style.Triggers> 
                                                        <Trigger Property=""Text"" Value=""""> 
                                                            <Setter Property=""ToolTip"" Value=""{x:Null}"" /> 
                                                        </Trigger> 
                                                        <DataTrigger Binding=""{Binding RelativeSource={RelativeSource Self}, Path=Text}"" Value=""{x:Null}""> 
                                                            <Setter Property=""ToolTip"" Value=""{x:Null}"" /> 
                                                        </DataTrigger> 
                                                    </Style.Triggers>
                                                </Style> 
                                            </TextBlock.Style> 
                                            <TextBlock.InputBindings> 
                                                <MouseBinding Command=""{Binding DataContext.DoubleClickCommand, RelativeSource={RelativeSource AncestorType={x:Type " + datacontextControlType + @"}}}"" MouseAction=""LeftDoubleClick"" /> 
                                            </TextBlock.InputBindings> 
                                        </TextBlock> 
                                    </DataTemplate>";

        using var sr = new StringReader(tooltipTextXaml);
        using var xr = XmlReader.Create(sr);
        return XamlReader.Load(xr) as DataTemplate;
    }
}
