using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using CalteVan.ViewModel;
using CalteVan.Wrapper.Interfaces;
using Microsoft.Xaml.Behaviors;

namespace CalteVan.UIResources;

/// <summary>
/// Selection of a management grid (DataGridSelectionMode.Management): the rows' IsSelected, kept by
/// the grid's DataContext (an ISelectionHost), follows clicks and keys: a click or Space selects
/// one row, Ctrl toggles it, Shift extends from the anchor row, Enter activates the row through the
/// grid's DoubleClickCommand.
/// </summary>
public class DataGridManagementSelectionBehavior : Behavior<DataGrid>
{
    private readonly RangeSelectionController _range = new RangeSelectionController();

    private ISelectionHost Host => AssociatedObject?.DataContext as ISelectionHost;

    protected override void OnAttached()
    {
        base.OnAttached();
        AssociatedObject.PreviewKeyDown += OnPreviewKeyDown;
        AssociatedObject.PreviewMouseLeftButtonDown += OnPreviewMouseLeftButtonDown;
    }

    protected override void OnDetaching()
    {
        base.OnDetaching();
        if (AssociatedObject is not null)
        {
            AssociatedObject.PreviewKeyDown -= OnPreviewKeyDown;
            AssociatedObject.PreviewMouseLeftButtonDown -= OnPreviewMouseLeftButtonDown;
        }
    }

    /// <summary>Selects the row that keyboard focus moved to, as a plain click would.</summary>
    public void SelectRowUnderKeyboardFocus(ISelectable item)
    {
        DataGridSelectionBehavior.ApplyFocusedRowSelection(Host, item, _range);
    }

    private void OnPreviewKeyDown(object sender, KeyEventArgs e)
    {
        var action = DataGridSelectionBehavior.ResolveRowKeyAction(e.Key, Keyboard.Modifiers);
        if (action == DataGridSelectionBehavior.RowKeyAction.None)
            return;

        var item = RowItem(Keyboard.FocusedElement as DependencyObject);
        e.Handled = DataGridSelectionBehavior.ApplyRowKeyAction(
            action, Host, item, DataGridSelectionBehavior.GetDoubleClickCommand(AssociatedObject), _range);
    }

    private void OnPreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
    {
        var item = RowItem(e.OriginalSource as DependencyObject);
        if (item == null)
            return;

        var modifiers = Keyboard.Modifiers;
        var action = modifiers.HasFlag(ModifierKeys.Shift)
            ? DataGridSelectionBehavior.RowKeyAction.SelectRange
            : modifiers.HasFlag(ModifierKeys.Control)
                ? DataGridSelectionBehavior.RowKeyAction.Toggle
                : DataGridSelectionBehavior.RowKeyAction.SelectSingle;

        // A Shift-click without an anchor selects the clicked row alone.
        if (!DataGridSelectionBehavior.ApplyRowKeyAction(action, Host, item, null, _range) && action == DataGridSelectionBehavior.RowKeyAction.SelectRange)
            DataGridSelectionBehavior.ApplyRowKeyAction(DataGridSelectionBehavior.RowKeyAction.SelectSingle, Host, item, null, _range);
    }

    private static ISelectable RowItem(DependencyObject element)
    {
        while (element != null && element is not DataGridRow)
            element = element is Visual ? VisualTreeHelper.GetParent(element) : LogicalTreeHelper.GetParent(element);

        return (element as DataGridRow)?.Item as ISelectable;
    }
}
