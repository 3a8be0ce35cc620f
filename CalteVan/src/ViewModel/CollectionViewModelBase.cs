using AlroRex.Factories;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.ViewModel
{
    public abstract class CollectionViewModelBase<T> : SelectableViewModelBase, ISelectionHost
        where T : class, ISelectable
    {
        public event EventHandler SelectionCleared;

        public ObservableCollection<T> Items { get; }
        private readonly ICollectionView _view;
        protected ISelectable _currentItem;

        protected CollectionViewModelBase(ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            Items = new ObservableCollection<T>();
            // The default view is shared by every binding to Items through CollectionViewSource,
            // so the filter set here applies wherever this collection is bound without its own
            // view.
            _view = CollectionViewSource.GetDefaultView(Items);
            ApplyFilter();
        }

        /// <summary>
        /// Applies filtering to the collection view using FilterMethod.
        /// </summary>
        private void ApplyFilter() => _view.Filter = FilterItem;

        /// <summary>
        /// Refreshes the collection view and updates selection state.
        /// </summary>
        public void RefreshView()
        {
            // Refresh re-runs FilterMethod; items that become hidden keep their IsSelected flag
            // but drop out of SelectedItems and the counts, so the notifications must follow.
            _view.Refresh();
            OnSelectionChanged();
        }

        /// <summary>
        /// Determines whether an item should be visible in the collection view.
        /// </summary>
        public virtual bool FilterMethod(T item) => true;

        /// <summary>
        /// Gets the collection view for data binding.
        /// </summary>
        public ICollectionView View => _view;

        /// <summary>
        /// Gets the currently focused item.
        /// </summary>
        public ISelectable CurrentItem
        {
            get => _currentItem;
            protected set
            {
                _currentItem = value;
                RaisePropertyChanged(nameof(CurrentItem));
            }
        }

        /// <summary>
        /// Called when selection changes. Raises relevant property change notifications.
        /// </summary>
        protected virtual void OnSelectionChanged()
        {
            RaisePropertyChanged(nameof(SelectedItems));
            RaisePropertyChanged(nameof(SelectedItemsCount));
            RaisePropertyChanged(nameof(IsSingleSelection));
            RaisePropertyChanged(nameof(FilteredCount));
            UpdateCommandStates();
        }

        /// <summary>
        /// Gets the count of items currently in the collection view.
        /// </summary>
        public int FilteredCount => View.Cast<ISelectable>().Count();

        /// <summary>
        /// Gets the index of an item in the collection view.
        /// </summary>
        public int IndexOf(ISelectable item)
        {
            int i = 0;
            foreach (ISelectable current in View.Cast<ISelectable>())
            {
                if (ReferenceEquals(current, item))
                    return i;
                i++;
            }
            return -1;
        }

        private void ClearSelectionInternal()
        {
            // Only visible items are cleared, so an item hidden by the filter keeps IsSelected and
            // reappears still selected after a refresh.
            foreach (ISelectable item in View)
                item.IsSelected = false;
        }

        /// <summary>
        /// Toggles the selection state of an item.
        /// </summary>
        public void Toggle(ISelectable item)
        {
            if (item == null)
                return;

            item.IsSelected = !item.IsSelected;
            // The anchor is moved even when the toggle deselects the item; it is -1 if the item is
            // not in the view.
            SelectionAnchorIndex = IndexOf(item);
            CurrentItem = item;
            OnSelectionChanged();
        }

        /// <summary>
        /// Clears all selections and fires SelectionCleared event.
        /// </summary>
        public void ClearSelection()
        {
            ClearSelectionInternal();
            SelectionAnchorIndex = -1;
            OnSelectionChanged();
            // The event is raised last so handlers see the cleared state and updated
            // notifications.
            SelectionCleared?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Selects a single item and makes it the anchor for range selection.
        /// </summary>
        public void SelectSingle(ISelectable item)
        {
            if (item == null)
                return;

            ClearSelectionInternal();
            item.IsSelected = true;
            // An item not visible in the view still ends up selected, with an anchor of -1.
            SelectionAnchorIndex = IndexOf(item);
            CurrentItem = item;
            OnSelectionChanged();
        }

        /// <summary>
        /// Selects a range of items between start and end indices.
        /// </summary>
        /// <param name="start">The starting index</param>
        /// <param name="end">The ending index</param>
        public void SelectRange(int start, int end)
        {
            // The bounds may come in either order, such as from a range dragged upward; they are
            // swapped so the loop runs low to high.
            if (start > end)
            {
                int temp = end;
                end = start;
                start = temp;
            }

            var viewItems = View.Cast<ISelectable>().ToList();
            ClearSelectionInternal();

            // Indices are positions in the filtered view, not in Items. An end past the last item
            // is cut off; a negative start throws. Example: start 2, end 9 over 5 visible items
            // selects indices 2 to 4.
            for (int i = start; i <= end && i < viewItems.Count; i++)
            {
                viewItems[i].IsSelected = true;
            }

            // After a swap the anchor is the lower index, not the one passed as start.
            SelectionAnchorIndex = start;
            OnSelectionChanged();
        }

        /// <summary>
        /// Selects a range of items without clearing existing selections.
        /// </summary>
        public void SelectRangeAdditive(int start, int end)
        {
            if (start > end)
            {
                int temp = end;
                end = start;
                start = temp;
            }

            var viewItems = View.Cast<ISelectable>().ToList();

            // Don't clear existing selections - just add the range
            for (int i = start; i <= end && i < viewItems.Count; i++)
            {
                viewItems[i].IsSelected = true;
            }

            // Update anchor to new range start
            SelectionAnchorIndex = start;
            OnSelectionChanged();
        }

        /// <summary>
        /// Selects a single item by index and makes it the anchor for range selection.
        /// </summary>
        public void SelectSingleAt(int index)
        {
            var viewItems = View.Cast<ISelectable>().ToList();
            if (index < 0 || index >= viewItems.Count)
                return;

            ClearSelectionInternal();
            viewItems[index].IsSelected = true;
            SelectionAnchorIndex = index;
            CurrentItem = viewItems[index];
            OnSelectionChanged();
        }

        /// <summary>
        /// Selects all items in the collection view.
        /// </summary>
        public void SelectAll()
        {
            var visible = View.Cast<ISelectable>().ToList();
            if (!visible.Any())
                return;

            foreach (ISelectable item in visible)
                item.IsSelected = true;

            // CurrentItem is left unchanged here, unlike SelectSingle and SelectSingleAt.
            SelectionAnchorIndex = 0;
            OnSelectionChanged();
        }

        /// <summary>
        /// Clears all selections.
        /// </summary>
        public void SelectNone()
        {
            ClearSelectionInternal();
            SelectionAnchorIndex = -1;
            OnSelectionChanged();
            SelectionCleared?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Selection save and restore in the base class works only on visible items.
        /// </summary>
        protected override IEnumerable<ISelectable> GetSelectableItems()
            => View.Cast<ISelectable>();

        protected override void OnSelectionRestored()
        {
            OnSelectionChanged();
        }

        /// <summary>
        /// Removes an item from both the data source and the view.
        /// </summary>
        public void RemoveItem(T item)
        {
            if (item == null)
                return;

            // An item not in the view gets index -1, which also clears an anchor of -1; the net
            // result is the same.
            int index = IndexOf(item);
            // The anchor is an index, so removing an item before it shifts the items after it and
            // leaves the anchor on a different item; only an exact match is reset.
            if (index == SelectionAnchorIndex)
                SelectionAnchorIndex = -1;
            if (ReferenceEquals(CurrentItem, item))
                CurrentItem = null;

            Items.Remove(item);
            OnSelectionChanged();
        }

        /// <summary>
        /// Removes multiple items from both the data source and the view.
        /// </summary>
        public void RemoveItems(IEnumerable<T> items)
        {
            if (items == null || !items.Any())
                return;

            // The input is copied once so a lazy sequence is not enumerated again, and so a caller
            // passing SelectedItems is not changed while Items is changed.
            var itemsList = items.ToList();
            // Anchor and current item are checked against the view before any removal, because
            // each removal shifts later indices.
            foreach (T item in itemsList)
            {
                int index = IndexOf(item);
                if (index == SelectionAnchorIndex)
                    SelectionAnchorIndex = -1;
                if (ReferenceEquals(CurrentItem, item))
                    CurrentItem = null;
            }

            foreach (T item in itemsList)
                Items.Remove(item);

            OnSelectionChanged();
        }

        /// <summary>
        /// Removes all currently selected items.
        /// </summary>
        public void RemoveSelectedItems()
        {
            // Create a copy to avoid enumeration issues while removing
            var selectedItems = View.Cast<T>()
                                    .Where(item => item.IsSelected)
                                    .ToList();

            if (!selectedItems.Any())
                return;

            RemoveItems(selectedItems);
        }

        /// <summary>
        /// Adds an item to the collection.
        /// </summary>
        public void AddItem(T item)
        {
            if (item == null)
                return;

            // Adding does not raise OnSelectionChanged, so FilteredCount and command states stay
            // as they were until the next selection change or refresh.
            Items.Add(item);
        }

        /// <summary>
        /// Adds multiple items to the collection.
        /// </summary>
        public void AddItems(IEnumerable<T> items)
        {
            if (items == null)
                return;

            foreach (T item in items)
                Items.Add(item);
        }

        /// <summary>
        /// Clears all items from the collection.
        /// </summary>
        public void ClearItems()
        {
            // The anchor and current item are reset after Items is emptied; no SelectionCleared
            // event is raised here.
            Items.Clear();
            SelectionAnchorIndex = -1;
            CurrentItem = null;
            OnSelectionChanged();
        }

        /// <summary>
        /// Items that are not T are hidden from the view, so every Cast&lt;T&gt;() over View sees
        /// only T and does not throw.
        /// </summary>
        private bool FilterItem(object item)
            => item is T typed && FilterMethod(typed);

        /// <summary>
        /// Gets the collection of currently selected items.
        /// </summary>
        public IEnumerable<T> SelectedItems
            => View.Cast<T>().Where(i => i.IsSelected) ?? Enumerable.Empty<T>();

        /// <summary>
        /// Gets the count of selected items.
        /// </summary>
        public int SelectedItemsCount => SelectedItems.Count();

        /// <summary>
        /// Gets a value indicating whether exactly one item is selected.
        /// </summary>
        public bool IsSingleSelection => SelectedItemsCount == 1;

        /// <summary>
        /// Gets the index of the selection anchor point for range selection.
        /// </summary>
        public int SelectionAnchorIndex { get; set; } = -1;
    }
}
