/*
 * Lists product-type destinations in a picker dialog, each as a selectable row. A row keeps its
 * selection in a nullable flag and offers a plain boolean view of it. The constructor sets the
 * dialog's options, adds two columns and a sort by name, then loads the given rows. The filter
 * override matches typed text against name and description, ignoring case.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using static PelbeFen.Enums;
using CalteVan.Wrapper;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.ViewModel.Settings.Tabs;

public class CopyProductsDestinationItem : NotifyDataErrorInfoBase, ISelectable
{
    private bool? _selected;
    /// <summary>
    /// Id is derived from ProductType, so two rows with the same product type share an Id.
    /// </summary>
    public string Id => ProductType.ToString();
    public string Name { get; set; }
    public string Description { get; set; }
    public ProductType ProductType { get; set; }
    public bool? Selected
    {
        get => _selected;
        set
        {
            // Notifies only on a real change, and raises IsSelected too because it is computed
            // from Selected.
            if (_selected != value)
            {
                _selected = value;
                RaisePropertyChanged(nameof(Selected));
                RaisePropertyChanged(nameof(IsSelected));
            }
        }
    }
    public bool IsSelected
    {
        // A null Selected reads as false; setting IsSelected stores only true or false, never
        // null.
        get => Selected == true;
        set => Selected = value;
    }
    public bool IsEnabled { get; set; }
}

public class CopyProductsDestinationPickerViewModel : PickerDialogViewModelBase<CopyProductsDestinationItem>
{
    public override string FeatureUsageKey => "CopyProductsDestinationPicker";

    /// <summary>
    /// Rows come only from availableDestinations, and a null sequence leaves the list empty.
    /// </summary>
    public CopyProductsDestinationPickerViewModel(IEnumerable<CopyProductsDestinationItem> availableDestinations) : base(null)
    {
        WindowTitle = "Copy Products";
        ItemType = "destinations";
        Target = string.Empty;
        WindowWidth = 700;
        WindowHeight = 450;
        CanRefresh = false;
        CanSelectNone = true;
        CanAdd = false;
        CanRemove = false;
        CanReset = false;
        CanEnforce = false;
        
        ColumnConfig.Columns.Add(new()
        {
            Header = "Tab Name",
            DataField = nameof(CopyProductsDestinationItem.Name),
            StartingWidth = 200
        });
        ColumnConfig.Columns.Add(new()
        {
            Header = "Description",
            DataField = nameof(CopyProductsDestinationItem.Description),
            DataType = UIResources.ColumnDataType.LongText
        });
        
        // Rows appear sorted by Name in ascending order, whatever their input order.
        View.SortDescriptions.Add(new(nameof(CopyProductsDestinationItem.Name), ListSortDirection.Ascending));

        if (availableDestinations != null)
        {
            foreach (var item in availableDestinations)
            {
                Items.Add(item);
            }
        }
    }

    protected override bool ItemFilterCheck(CopyProductsDestinationItem item)
    {
        // An empty or whitespace filter shows every row.
        if (string.IsNullOrWhiteSpace(Filter))
        {
            return true;
        }
        
        var filter = Filter.ToLowerInvariant();
        
        // For example, filter "Tab" matches Name "My tab" once both are lowered; a null
        // Description leaves only Name checked.
        return item.Name.ToLowerInvariant().Contains(filter) ||
               (item.Description != null && item.Description.ToLowerInvariant().Contains(filter));
    }
}
