namespace CalteVan.ViewModel
{
    using AlroRex.Factories;
    using CalteVan.Wrapper.Interfaces;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.ComponentModel;
    using System.Linq;

    /// <summary>
    /// Base class for managing collections of selectable items with multi-selection support.
    /// </summary>
    /// <typeparam name="T">The type of item being managed, must implement ISelectable.</typeparam>
    public abstract class PickerViewModelBase<T> : SelectionViewModelBase where T : ISelectable
    {
        /// <summary>
        /// Gets the collection of items available for selection.
        /// </summary>
        public ObservableCollection<T> Items { get; } = new ObservableCollection<T>();

        /// <summary>
        /// Maximum number of items that can be selected simultaneously.
        /// </summary>
        private int _maxSelectionCount = int.MaxValue;

        /// <summary>
        /// Number of currently selected items.
        /// </summary>
        private int _selectedCount;

        /// <summary>
        /// Gets the count of currently selected items.
        /// </summary>
        public int SelectedCount
        {
            get => this._selectedCount;
            private set => this.SetProperty(ref this._selectedCount, value);
        }

        /// <summary>
        /// Gets or sets the maximum number of items that can be selected simultaneously.
        /// When a new selection would exceed this limit, other selections are automatically deselected.
        /// </summary>
        public int MaxSelectionCount
        {
            get => this._maxSelectionCount;
            set
            {
                if (this.SetProperty(ref this._maxSelectionCount, value))
                {
                    this.EnforceMaxSelectionCount();
                    this.UpdateSelectedCount();
                    this.OnSelectionChanged();
                }
            }
        }

        /// <summary>
        /// Gets queryable collection of currently selected items.
        /// </summary>
        protected IQueryable<T> SelectedItems => this.Items.Where(i => i.IsSelected).AsQueryable();

        /// <summary>
        /// Initializes a new instance of <see cref="PickerViewModelBase{T}"/>.
        /// </summary>
        protected PickerViewModelBase(ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            // Subscribe to collection changes
            this.Items.CollectionChanged += (_, e) =>
            {
                // Subscribe to new items
                if (e.NewItems != null)
                {
                    foreach (T item in e.NewItems)
                    {
                        item.PropertyChanged += this.OnItemPropertyChanged;
                    }
                }

                // Unsubscribe from removed items
                if (e.OldItems != null)
                {
                    foreach (T item in e.OldItems)
                    {
                        item.PropertyChanged -= this.OnItemPropertyChanged;
                    }
                }

                this.UpdateSelectedCount();
            };
        }

        /// <summary>
        /// Gets all items that implement ISelectable for selection management.
        /// </summary>
        /// <returns>Enumerable of items supporting selection.</returns>
        protected override IEnumerable<ISelectable> GetSelectableItems()
        {
            return this.Items.Cast<ISelectable>();
        }

        /// <summary>
        /// Updates derived state after selection restoration.
        /// </summary>
        protected override void OnSelectionRestored()
        {
            this.UpdateSelectedCount();
            base.OnSelectionRestored();
        }

        /// <summary>
        /// Handles property change events for individual items.
        /// </summary>
        /// <param name="sender">The sender of the property change event.</param>
        /// <param name="e">Property change event arguments.</param>
        protected virtual void OnItemPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(ISelectable.IsSelected))
            {
                if (sender is T item && item.IsSelected)
                {
                    this.EnforceMaxSelectionCount(item);
                }

                this.UpdateSelectedCount();
                this.OnSelectionChanged();
            }
        }

        /// <summary>
        /// Enforces the maximum selection count by deselecting excess items.
        /// </summary>
        private void EnforceMaxSelectionCount(T mostRecentSelection = default)
        {
            if (this.MaxSelectionCount >= this.Items.Count(i => i.IsSelected)) return;

            var excessSelections = this.Items.Where(i => i.IsSelected && !ReferenceEquals(i, mostRecentSelection)).ToList();
            var countNeedingDeselection = this.Items.Count(i => i.IsSelected) - this.MaxSelectionCount;

            for (int i = 0; i < countNeedingDeselection && i < excessSelections.Count; i++)
            {
                excessSelections[i].PropertyChanged -= this.OnItemPropertyChanged;
                excessSelections[i].IsSelected = false;
                excessSelections[i].PropertyChanged += this.OnItemPropertyChanged;
            }
        }

        /// <summary>
        /// Updates the selected count based on current item states.
        /// </summary>
        protected void UpdateSelectedCount()
        {
            this.SelectedCount = this.Items.Count(item => item.IsSelected);
        }
    }
}
