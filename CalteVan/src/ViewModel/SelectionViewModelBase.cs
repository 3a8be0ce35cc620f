namespace CalteVan.ViewModel
{
    using AlroRex.Factories;
    using CalteVan.Wrapper.Interfaces;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;

    /// <summary>
    /// Base class for managing collection selection in Views and Dialogs.
    /// </summary>
    public abstract class SelectionViewModelBase : SelectableViewModelBase, ISelectionHost
    {
        /// <summary>
        /// Gets the collection view for the items.
        /// </summary>
        /// <value>
        /// The collection view.
        /// </value>
        public abstract ICollectionView View { get; }
        /// <summary>
        /// Gets or sets the index anchor used for range selection operations.
        /// </summary>
        public int SelectionAnchorIndex { get; set; } = -1;

        /// <summary>
        /// Initializes a new instance of <see cref="SelectionViewModelBase"/>.
        /// </summary>
        protected SelectionViewModelBase(ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
        }

        /// <summary>
        /// Backing field for <see cref="CurrentItem"/>.
        /// </summary>
        protected ISelectable _currentItem;

        /// <summary>
        /// Raised when all selections are cleared.
        /// Subscribe to this event to reset UI selection state without direct View coupling.
        /// </summary>
        public event EventHandler SelectionCleared;

        /// <summary>
        /// Gets the currently active item (cursor position).
        /// </summary>
        public ISelectable CurrentItem
        {
            get => this._currentItem;
            protected set
            {
                this._currentItem = value;
                this.RaisePropertyChanged(nameof(this.CurrentItem));
            }
        }

        /// <summary>
        /// Optional: Override to recalculate state when selection changes.
        /// </summary>
        protected virtual void OnSelectionChanged()
        {
        }

        /// <summary>
        /// Gets the count of items matching the current filter.
        /// </summary>
        public int FilteredCount => this.View.Cast<ISelectable>().Count();

        /// <summary>
        /// Gets the index of the specified item within the current filtered view.
        /// </summary>
        public int IndexOf(ISelectable item)
        {
            var i = 0;
            foreach (var current in this.View.Cast<ISelectable>())
            {
                if (ReferenceEquals(current, item))
                {
                    return i;
                }
                i++;
            }
            return -1;
        }

        /// <summary>
        /// Clears selection on all items.
        /// </summary>
        private void ClearSelectionInternal()
        {
            foreach (ISelectable child in this.View)
            {
                child.IsSelected = false;
            }
        }

        /// <summary>
        /// Toggles the selection state of a specific item.
        /// </summary>
        public void Toggle(ISelectable item)
        {
            if (item == null) return;

            item.IsSelected = !item.IsSelected;
            this.SelectionAnchorIndex = this.IndexOf(item);
            this.CurrentItem = item;
            this.OnSelectionChanged();
        }

        /// <summary>
        /// Clears selection on all items and invokes <see cref="SelectionCleared"/>.
        /// </summary>
        public void ClearSelection()
        {
            this.ClearSelectionInternal();
            this.SelectionAnchorIndex = -1;
            this.OnSelectionChanged();
            this.SelectionCleared?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Clears all and selects the specified item.
        /// </summary>
        public void SelectSingle(ISelectable item)
        {
            if (item == null) return;

            this.ClearSelectionInternal();
            item.IsSelected = true;
            this.SelectionAnchorIndex = this.IndexOf(item);
            this.CurrentItem = item;
            this.OnSelectionChanged();
        }

        /// <summary>
        /// Selects items in the specified range, clearing prior selections.
        /// </summary>
        public void SelectRange(int start, int end)
        {
            if (start > end)
            {
                var temp = end;
                end = start;
                start = temp;
            }

            var itemsInView = this.View.Cast<ISelectable>().ToList();

            this.ClearSelectionInternal();

            for (var i = start; i <= end && i < itemsInView.Count; i++)
            {
                itemsInView[i].IsSelected = true;
            }

            this.SelectionAnchorIndex = start;
            this.OnSelectionChanged();
        }

        /// <summary>
        /// Additively selects items in the specified range (preserving all prior selections).
        /// </summary>
        public void SelectRangeAdditive(int start, int end)
        {
            if (start > end)
            {
                var temp = end;
                end = start;
                start = temp;
            }

            var itemsInView = this.View.Cast<ISelectable>().ToList();
            for (var i = start; i <= end && i < itemsInView.Count; i++)
            {
                itemsInView[i].IsSelected = true;
            }

            this.SelectionAnchorIndex = start;
            this.OnSelectionChanged();
        }

        /// <summary>
        /// Selects a single item by index, clearing all prior selections.
        /// </summary>
        public void SelectSingleAt(int index)
        {
            var itemsInView = this.View.Cast<ISelectable>().ToList();
            if (index < 0 || index >= itemsInView.Count) return;

            this.ClearSelectionInternal();
            itemsInView[index].IsSelected = true;
            this.SelectionAnchorIndex = index;
            this.CurrentItem = itemsInView[index];
            this.OnSelectionChanged();
        }

        /// <summary>
        /// Selects all items.
        /// </summary>
        public void SelectAll()
        {
            var itemsInView = this.View.Cast<ISelectable>().ToList();
            if (!itemsInView.Any()) return;

            foreach (var child in itemsInView)
            {
                child.IsSelected = true;
            }

            this.SelectionAnchorIndex = 0;
            this.OnSelectionChanged();
        }

        /// <summary>
        /// Clears all selections and invokes <see cref="SelectionCleared"/>.
        /// </summary>
        public void SelectNone()
        {
            this.ClearSelectionInternal();
            this.SelectionAnchorIndex = -1;
            this.OnSelectionChanged();
            this.SelectionCleared?.Invoke(this, EventArgs.Empty);
        }

        /// <inheritdoc />
        protected override IEnumerable<ISelectable> GetSelectableItems()
        {
            // Cast the collection view items to ISelectable
            return this.View.Cast<ISelectable>();
        }

        /// <inheritdoc />
        protected override void OnSelectionRestored()
        {
            // Recalculate aggregates
            this.OnSelectionChanged();
        }
    }
}
