/*
 * Toggles a boolean property on a DataGrid row item when Space is pressed while a cell of that
 * item has keyboard focus. The PreviewKeyDown handler passes the focused element to
 * TryGetFocusedBooleanCell. That method walks up the element tree to the enclosing cell and treats
 * the column's SortMemberPath as a property name on the row item. It only succeeds when that
 * property is a writable bool. The handler then flips the value by reflection and marks the key
 * handled.
 */
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Media3D;
using Microsoft.Xaml.Behaviors;

namespace CalteVan.UIResources;

public class DataGridBooleanCellSpaceKeyBehavior : Behavior<DataGrid>
{
    protected override void OnAttached()
    {
        base.OnAttached();
        AssociatedObject.PreviewKeyDown += OnPreviewKeyDown;
    }

    protected override void OnDetaching()
    {
        base.OnDetaching();
        // AssociatedObject can already be null at detach time, so the unsubscribe is guarded.
        if(AssociatedObject is not null)AssociatedObject.PreviewKeyDown -= OnPreviewKeyDown;
    }

    private void OnPreviewKeyDown(object? sender, KeyEventArgs e)
    {
        // Keys already handled by an earlier handler, such as an open editor, are left alone.
        if(e.Handled || e.Key != Key.Space)
        {
            return;
        }

        DataGrid? grid = AssociatedObject;
        if(grid is null || grid.IsReadOnly)
        {
            return;
        }

        if(!TryGetFocusedBooleanCell(grid, Keyboard.FocusedElement as DependencyObject, out object? item, out PropertyInfo? property))
        {
            return;
        }

        // The cast relies on TryGetFocusedBooleanCell having checked that the property type is
        // exactly bool; marking the key handled keeps the grid from also processing Space.
        bool currentValue = (bool)property!.GetValue(item);
        property.SetValue(item, !currentValue);
        e.Handled = true;
    }

    internal static bool TryGetFocusedBooleanCell(
        DataGrid? grid,
        DependencyObject? focused,
        out object? item,
        out PropertyInfo? property)
    {
        item = null;
        property = null;

        // Focus outside this grid, or on a column header inside it, is rejected so Space on a
        // header never toggles a value.
        if(grid is null || focused is null || !IsDescendantOf(focused, grid) ||
            FindAncestorOrSelf<DataGridColumnHeader>(focused) is not null)
        {
            return false;
        }

        DataGridCell? cell = FindAncestorOrSelf<DataGridCell>(focused);
        if(cell?.Column is null || cell.IsReadOnly)
        {
            return false;
        }

        // GetProperty takes a plain property name, so a dotted path such as "A.B" finds nothing
        // and the method returns false.
        string propertyPath = cell.Column.SortMemberPath;
        object? dataItem = cell.DataContext;
        if(dataItem is null || string.IsNullOrWhiteSpace(propertyPath))
        {
            return false;
        }

        PropertyInfo? prop = dataItem.GetType().GetProperty(propertyPath);
        if(prop is null || prop.PropertyType != typeof(bool) || !prop.CanWrite)
        {
            return false;
        }

        item = dataItem;
        property = prop;
        return true;
    }

    internal static T? FindAncestorOrSelf<T>(DependencyObject? element)
        where T : DependencyObject
    {
        while(element is not null)
        {
            if(element is T typed)
            {
                return typed;
            }

            // VisualTreeHelper.GetParent accepts only Visual or Visual3D, so content elements such
            // as a Run inside a TextBlock are walked through their logical parent instead.
            element = element is Visual or Visual3D
                ? VisualTreeHelper.GetParent(element)
                : LogicalTreeHelper.GetParent(element);
        }

        return null;
    }

    /// <summary>
    /// Uses the same visual-then-logical walk as FindAncestorOrSelf and compares by reference, so
    /// only this exact grid instance counts.
    /// </summary>
    private static bool IsDescendantOf(DependencyObject? element, DependencyObject ancestor)
    {
        while(element is not null)
        {
            if(ReferenceEquals(element, ancestor))
            {
                return true;
            }

            element = element is Visual or Visual3D
                ? VisualTreeHelper.GetParent(element)
                : LogicalTreeHelper.GetParent(element);
        }

        return false;
    }
}
