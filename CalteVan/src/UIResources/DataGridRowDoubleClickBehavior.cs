using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Microsoft.Xaml.Behaviors;

namespace CalteVan.UIResources;

/// <summary>
/// Runs the grid's DataGridSelectionBehavior.DoubleClickCommand with the double-clicked row's item.
/// </summary>
public class DataGridRowDoubleClickBehavior : Behavior<DataGrid>
{
    protected override void OnAttached()
    {
        base.OnAttached();
        AssociatedObject.MouseDoubleClick += OnMouseDoubleClick;
    }

    protected override void OnDetaching()
    {
        base.OnDetaching();
        if (AssociatedObject is not null)
            AssociatedObject.MouseDoubleClick -= OnMouseDoubleClick;
    }

    private void OnMouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        var element = e.OriginalSource as DependencyObject;
        while (element != null && element is not DataGridRow)
            element = element is Visual ? VisualTreeHelper.GetParent(element) : LogicalTreeHelper.GetParent(element);

        var item = (element as DataGridRow)?.Item;
        var command = DataGridSelectionBehavior.GetDoubleClickCommand(AssociatedObject);
        if (item != null && command != null && command.CanExecute(item))
        {
            command.Execute(item);
            e.Handled = true;
        }
    }
}
