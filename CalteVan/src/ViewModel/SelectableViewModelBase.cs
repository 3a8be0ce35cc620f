namespace CalteVan.ViewModel
{
    using AlroRex.Factories;
    using CalteVan.Wrapper.Interfaces;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Base class providing reusable selection persistence logic independent of presentation concerns.
    /// </summary>
    public abstract class SelectableViewModelBase : ViewModelBase
    {
        /// <summary>
        /// Gets the collection of selectable items that support selection persistence.
        /// </summary>
        /// <returns>Enumerable of items with selection capabilities.</returns>
        protected abstract IEnumerable<ISelectable> GetSelectableItems();

        /// <summary>
        /// Stores selected item IDs for persistence across data refreshes.
        /// </summary>
        private HashSet<string> _selectedIds = new HashSet<string>();

        /// <summary>
        /// Initializes a new instance of <see cref="SelectableViewModelBase"/>.
        /// </summary>
        protected SelectableViewModelBase(ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
        }

        /// <summary>
        /// Optional hook for derived types to update state after selection is restored.
        /// Base implementation does nothing.
        /// </summary>
        protected virtual void OnSelectionRestored()
        {
        }

        /// <summary>
        /// Persists the currently selected item IDs for later restoration.
        /// Should be called before data refresh operations.
        /// </summary>
        public void PersistSelection()
        {
            this._selectedIds = new HashSet<string>(
                this.GetSelectableItems()
                    .Where(i => i.IsSelected)
                    .Select(i => i.Id));
        }

        /// <summary>
        /// Restores selection state for items that were previously selected.
        /// Should be called after data refresh operations.
        /// </summary>
        public void RestoreSelection()
        {
            foreach (var item in this.GetSelectableItems())
            {
                item.IsSelected = this._selectedIds.Contains(item.Id);
            }

            // Allow derived types to reconcile any additional state
            this.OnSelectionRestored();
        }

        /// <summary>
        /// Gets count of persisted selected items.
        /// </summary>
        protected int PersistedSelectionCount => this._selectedIds.Count;
    }
}
