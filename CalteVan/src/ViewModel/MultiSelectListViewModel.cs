/*
 * Base view model for a dialog where the user checks several items from a list. The constructor
 * wires the commands and subscribes to its own PropertyChanged so that changes to IsLoading,
 * Filter or IsSelected re-evaluate command availability. It also wraps Items in the default
 * collection view, filtered by the subclass's ItemFilterCheck. Subclasses supply filtering and the
 * add action, and the dialog ends through DialogResult: true for OK, false for cancel.
 */
using CalteVan.UIResources;
using CalteVan.Wrapper.Interfaces;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;

namespace CalteVan.ViewModel;

/// <summary>
/// Generic ViewModel for selecting multiple items from a list.
/// </summary>
public abstract class MultiSelectListViewModel : ViewModelBase
{
    internal readonly ICollectionView _itemsView;
    private bool? _dialogResult;
    private bool _enforce;
    private string _filter = string.Empty;

    private ISelectable _selectedItem;

    protected MultiSelectListViewModel()
    {
        PropertyChanged += Wrapper_PropertyChanged;

        ToggleSelectedOnSpace = new DelegateCommand(ToggleSelected) { };

        RefreshCommand = new DelegateCommand(async () => await Load(), () => !IsLoading);
        AddCommand = new DelegateCommand(OnAddExecute);
        DoubleClickCommand = new DelegateCommand(() => SelectedItem.IsSelected = !SelectedItem.IsSelected);
        // OK is enabled when not loading and an empty selection is allowed, or when at least one
        // item is checked; with CanSelectNone false and nothing checked, it stays disabled.
        OkCommand = new DelegateCommand(OnOkExecute, () => (!IsLoading && CanSelectNone) || SelectedItems.Any());
        CancelCommand = new DelegateCommand(() => DialogResult = false);
        LoadCommand = new DelegateCommand(async () => await Load());
        ColumnConfig = new ColumnConfig();
        Notes = [];

        // The view comes from the Items instance present at construction, so filtering and
        // refreshes apply to that collection.
        _itemsView = CollectionViewSource.GetDefaultView(Items);
        _itemsView.Filter = ItemFilterCheck;
    }

    public bool CanAdd { get; set; }

    public ICommand AddCommand { get; }
    public ICommand CancelCommand { get; }
    public ICommand LoadCommand { get; }
    public ICommand OkCommand { get; }
    public ICommand RefreshCommand { get; }
    public ICommand ToggleSelectedOnSpace { get; }

    public List<string> Notes { get; }

    public ObservableCollection<ISelectable> Items { get; set; } = [];

    public bool CanEnforce { get; set; }

    public bool CanRefresh { get; set; }

    public bool CanSelectNone { get; set; }

    public double WindowHeight { get; set; } = 600;

    public double WindowWidth { get; set; } = 500;

    public ColumnConfig ColumnConfig { get; }

    public bool? DialogResult
    {
        get => _dialogResult;
        set => SetProperty(ref _dialogResult, value);
    }

    public string Documentation { get; set; }

    public ICommand DoubleClickCommand { get; }

    public bool Enforce
    {
        get => _enforce;
        set => SetProperty(ref _enforce, value);
    }

    public string Filter
    {
        get => _filter;
        set => SetProperty(ref _filter, value);
    }

    public string Header => $"Select {ItemType} for {Target}";
    public string ItemType { get; set; }

    public ISelectable SelectedItem
    {
        get => _selectedItem;
        set => SetProperty(ref _selectedItem, value);
    }

    public ICollection<string> SelectedItems
    {
        // Builds a new list of the checked items' Ids on each read, so editing the returned list
        // does not change the items.
        get => Items.Where(s => s.IsSelected).Select(s => s.Id).ToList();
        // Only checks items and never unchecks; Ids match case-insensitively, unknown Ids are
        // skipped, and an empty Items does nothing. For example, Ids ["a", "X"] against items A
        // and B checks only A.
        set
        {
            if (!Items.Any())
            { return; }

            foreach (var objectId in value)
            {
                if (Items.Any(s => s.Id.Equals(objectId, StringComparison.OrdinalIgnoreCase)))
                {
                    Items.First(s => s.Id.Equals(objectId, StringComparison.OrdinalIgnoreCase)).IsSelected = true;
                }
            }
        }
    }

    public string Target { get; set; }
    public string WindowTitle => $"Edit {ItemType}";

    public virtual async Task Load()
    {
        // The base implementation completes without doing any work.
        await Task.Run(() =>
        {
        }).ConfigureAwait(false);
    }

    public virtual void OnOkExecute()
    {
        DialogResult = true;
    }

    internal void Wrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        switch (e.PropertyName)
        {
            case nameof(ISelectable.IsSelected):
                ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
                break;

            case nameof(IsLoading):
                ((DelegateCommand)RefreshCommand).RaiseCanExecuteChanged();
                ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
                break;

            case nameof(Filter):
                // Reapplies ItemFilterCheck to every item after the filter text changes.
                _itemsView.Refresh();
                ((DelegateCommand)RefreshCommand).RaiseCanExecuteChanged();
                break;
        }
    }

    private static void ForceInteractivityTriggersAssemblyToBeResolvedTransitively()
    {
        // The typeof expression references a type from the Microsoft.Xaml.Behaviors assembly, and
        // the discard lambda ignores it.
        Action<Type> _ = _ => { };
        _(typeof(Microsoft.Xaml.Behaviors.Interaction));
    }

    /// <summary>
    /// Toggles highlighted rows as a group: if any is unchecked all become checked, otherwise all
    /// become unchecked. For one checked and one unchecked row, y is true and both end checked;
    /// with no highlighted rows, All is true, y is false and nothing changes.
    /// </summary>
    private void ToggleSelected()
    {
        var rows = Items.Where(ma => ma.IsRowSelected);
        var y = !rows.All(x => x.IsSelected);
        foreach (var item in rows)
        {
            item.IsSelected = y;
        }
    }

    public abstract bool ItemFilterCheck(object obj);

    public abstract void OnAddExecute();
}
