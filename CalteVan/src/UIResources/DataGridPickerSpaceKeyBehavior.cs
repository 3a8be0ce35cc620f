/*
 * On Space or Enter, sets the IsSelected flag of all highlighted DataGrid rows at once. Rows whose
 * item has a bool IsSelectable property set to false are left out. If every remaining row already
 * reads IsSelected true, all of them are cleared; otherwise all of them are set. Both properties
 * are found by name through reflection, so any item type can take part, and items lacking a
 * suitable bool IsSelected are skipped.
 */
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Xaml.Behaviors;

namespace CalteVan.UIResources;

public class DataGridPickerSpaceKeyBehavior : Behavior<DataGrid>
{
    protected override void OnAttached()
    {
        base.OnAttached();
        AssociatedObject.PreviewKeyDown += OnPreviewKeyDown;
    }

    protected override void OnDetaching()
    {
        base.OnDetaching();
        if(AssociatedObject is not null) AssociatedObject.PreviewKeyDown -= OnPreviewKeyDown;
    }

    private void OnPreviewKeyDown(object? sender, KeyEventArgs e)
    {
        // No e.Handled check is made, so this runs even after an earlier handler has consumed the
        // key.
        if(e.Key != Key.Space && e.Key != Key.Return)
        {
            return;
        }

        DataGrid? grid = AssociatedObject;
        if(grid?.SelectedItems == null || grid.SelectedItems.Count == 0)
        {
            return;
        }

        // A snapshot is taken so later property changes cannot disturb the enumeration.
        List<object> selectedItems = grid.SelectedItems.Cast<object>().ToList();
        if(selectedItems.Count == 0)
        {
            return;
        }

        List<object> selectableItems = selectedItems
            .Where(item =>
            {
                PropertyInfo? selectable = item.GetType().GetProperty("IsSelectable");
                // Items without a bool IsSelectable property count as selectable; only an explicit
                // false excludes an item.
                return selectable == null || selectable.PropertyType != typeof(bool) || (bool)selectable.GetValue(item);
            })
            .ToList();

        if(selectableItems.Count == 0)
        {
            // The key is consumed even when nothing can be changed, so the grid's own Space and
            // Enter handling does not run.
            e.Handled = true;
            return;
        }

        int selectedCount = 0;
        int notSelectedCount = 0;

        foreach(object item in selectableItems)
        {
            PropertyInfo? isSelectedProp = item.GetType().GetProperty("IsSelected");
            if(isSelectedProp == null || isSelectedProp.PropertyType != typeof(bool))
            {
                continue;
            }

            bool isSelected = (bool)isSelectedProp.GetValue(item);
            if(isSelected)
                selectedCount++;
            else
                notSelectedCount++;
        }

        // For example, with 3 selectable rows of which 2 are set, toggleOn is true and the third
        // is set; with all 3 set, all are cleared. An item without a bool IsSelected is never
        // counted as set, so it keeps toggleOn true.
        bool toggleOn = selectedCount != selectableItems.Count;

        foreach(object item in selectableItems)
        {
            PropertyInfo? isSelectedProp = item.GetType().GetProperty("IsSelected");
            // Read-only or missing IsSelected properties are skipped here rather than failing.
            if(isSelectedProp == null || isSelectedProp.PropertyType != typeof(bool) || !isSelectedProp.CanWrite)
            {
                continue;
            }

            bool isSelected = (bool)isSelectedProp.GetValue(item);
            // When switching on, only items that are still false are written; when switching off,
            // every item is set to false.
            if(toggleOn && !isSelected)
            {
                isSelectedProp.SetValue(item, true);
            }
            else if(!toggleOn)
            {
                isSelectedProp.SetValue(item, false);
            }
        }

        e.Handled = true;
    }
}
