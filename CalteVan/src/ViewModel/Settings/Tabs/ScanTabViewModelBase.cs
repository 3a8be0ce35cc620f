using AlroRex.Events;
using AlroRex.Factories;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using AlroRex.Repositories.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
using CalteVan.Wrapper;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Base for scan-target tabs. Wrapper selections are mirrored to and from the product tree
    /// through events tagged with Target. A suppress flag stops a change that arrived from the tree
    /// from being echoed back.
    /// </summary>
    public abstract class ScanTabViewModelBase : PickerViewModelBase<ManagedAppWrapper>
    {
        private ICollectionView _view;
        private readonly IEventAggregator _eventAggregator;
        private bool _suppressScanEvent;
        private bool _hasQueried;

        /// <summary>Identifies this tab for publishing selection events onto the shared EventAggregator.</summary>
        protected abstract ScanTabTarget Target { get; }

        // ---- Constructor ----

        protected ScanTabViewModelBase(IEventAggregator eventAggregator, ILoggerFactory? loggerFactory = null)
            : base(loggerFactory)
        {
            _eventAggregator = eventAggregator ?? throw new ArgumentNullException(nameof(eventAggregator));
            base.EventAggregator = eventAggregator;
            _view = CollectionViewSource.GetDefaultView(Items);
            _view.Filter = new Predicate<object>(ApplyFilter);
            // Sorting uses the property name as a string, so renaming ApplicationName on the
            // wrapper silently drops the sort.
            _view.SortDescriptions.Add(new SortDescription("ApplicationName", ListSortDirection.Ascending));

            _eventAggregator.Subscribe<TreeProductSelectionChangedEvent>(OnTreeProductSelectionChanged);
        }

        // ---- Public interface ----

        public override ICollectionView View => _view;

        /// <summary>
        /// True once query results have been resolved (see <see cref="MarkQueryComplete"/>).
        /// Reset by <see cref="SetItems"/> and <see cref="InvalidateQueryResults"/>.
        /// </summary>
        public bool HasQueried => _hasQueried;

        /// <summary>
        /// True once this tab has populated rows. Drives the View's empty-state panel.
        /// </summary>
        public bool HasItems => Items.Count > 0;

        public int NumberOfMatchedApps { get; private set; }

        public int NumberOfSelectedApps => SelectedCount;

        /// <summary>
        /// Wholesale replacement of the tab's contents.
        /// </summary>
        public void SetItems(List<ManagedApp> managedApps)
        {
            // New items mean earlier match results no longer apply, so the queried state is reset
            // before reloading.
            _hasQueried = false;
            RaisePropertyChanged(nameof(HasQueried));
            ReloadItems(managedApps ?? new List<ManagedApp>());
        }

        /// <summary>
        /// Syncs selection state from the shared ManagedApps list into wrapper IsSelected values.
        /// </summary>
        public void SyncSelectionFromTree(List<ManagedApp> managedApps)
        {
            if (managedApps is null) return;

            // Build a lookup of selected ProductIds from ManagedApps
            var selectedIds = managedApps
                .Where(a => a.ProductId.HasValue)
                .GroupBy(a => a.ProductId!.Value)
                .ToDictionary(g => g.Key, g => g.First().IsSelected);

            // Suppression stops each wrapper change below from publishing a
            // ScanProductSelectionChangedEvent back to the tree it came from. The finally block
            // guarantees the flag is cleared even if a setter throws.
            _suppressScanEvent = true;
            try
            {
                foreach (var wrapper in Items)
                {
                    var productId = wrapper.Model.ProductId;
                    if (productId.HasValue && selectedIds.TryGetValue(productId.Value, out var isSelected))
                    {
                        wrapper.IsSelected = isSelected;
                    }
                }
            }
            finally
            {
                _suppressScanEvent = false;
            }

            RefreshView();
        }

        public override Task LoadAsync()
        {
            // Scan data is owned by ManagedApps; nothing to load.
            IsLoading = false;
            return Task.CompletedTask;
        }

        protected override void OnItemPropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            base.OnItemPropertyChanged(sender, e);
            if (e.PropertyName == nameof(ManagedAppWrapper.IsSelected) && sender is ManagedAppWrapper wrapper)
            {
                RaisePropertyChanged(nameof(NumberOfSelectedApps));
                // The count and the subclass hook still run while suppressed. Only the outgoing
                // event is skipped.
                OnSelectionChanged(wrapper);

                // Rows without a ProductId are never published, because the tree can only match on
                // an id.
                if (!_suppressScanEvent
                    && wrapper.Model.ProductId.HasValue)
                {
                    _eventAggregator.Publish(
                        new ScanProductSelectionChangedEvent(
                            Target,
                            wrapper.Model.ProductId.Value,
                            wrapper.IsSelected));
                }
            }
        }

        // ---- Hooks for subclass-specific behavior ----

        /// <summary>
        /// Called when a wrapper's IsSelected value changes.
        /// </summary>
        protected virtual void OnSelectionChanged(ManagedAppWrapper wrapper) { }

        /// <summary>
        /// Called by the subclass after its query loop completes.
        /// Triggers a final RefreshView() and sets HasQueried so the View can show results.
        /// </summary>
        protected void MarkQueryComplete()
        {
            _hasQueried = true;
            RaisePropertyChanged(nameof(HasQueried));
            RefreshView();
        }

        /// <summary>
        /// Resets query-driven results (match counts) and returns to the "not yet queried"
        /// state. Selections are preserved.
        /// </summary>
        protected void InvalidateQueryResults()
        {
            // This is a no-op before any query has run, so match counts are not reset or refreshed
            // needlessly.
            if (!_hasQueried)
            {
                return;
            }

            _hasQueried = false;
            RaisePropertyChanged(nameof(HasQueried));
            foreach (var wrapper in Items)
            {
                wrapper.Count = 0;
            }
            RefreshView();
        }

        /// <summary>
        /// Re-evaluates the filter and updates both match counters.
        /// </summary>
        protected void RefreshView()
        {
            _view?.Refresh();
            // The matched count is the number of rows that pass the filter after the refresh, not
            // Items.Count.
            NumberOfMatchedApps = _view?.Cast<object>().Count() ?? 0;
            RaisePropertyChanged(nameof(NumberOfMatchedApps));
            RaisePropertyChanged(nameof(NumberOfSelectedApps));
        }

        // ---- Shared helper ----

        /// <summary>
        /// Clears the items, adds a wrapper per app and refreshes the view.
        /// </summary>
        protected void ReloadItems(IEnumerable<ManagedApp> apps)
        {
            Items.Clear();
            foreach (var app in apps)
                Items.Add(new ManagedAppWrapper(app));
            RefreshView();
        }

        // ---- Filter delegation ----

        private bool ApplyFilter(object obj) => obj is ManagedAppWrapper wrapper && MatchesFilter(wrapper);

        /// <summary>
        /// Per-tab filter logic used by the view's filter.
        /// </summary>
        protected abstract bool MatchesFilter(ManagedAppWrapper wrapper);

        /// <summary>
        /// Typed overload that delegates to MatchesFilter().
        /// </summary>
        private bool ApplyFilter(ManagedAppWrapper w) => MatchesFilter(w);

        // ---- Tree selection sync ----

        private void OnTreeProductSelectionChanged(TreeProductSelectionChangedEvent e)
        {
            if (e.Target != Target)
                return;

            SyncSingleItemFromTree(e.ProductId, e.IsSelected);
        }

        /// <summary>
        /// Updates a single wrapper item's IsSelected without re-syncing the entire list.
        /// Sets _suppressScanEvent to prevent circular publishing back to the source tree.
        /// </summary>
        private void SyncSingleItemFromTree(Guid productId, bool isSelected)
        {
            // Only the first wrapper with the id is updated. An unknown id is ignored.
            var wrapper = Items.FirstOrDefault(w =>
                w.Model.ProductId == productId);

            if (wrapper is null)
                return;

            _suppressScanEvent = true;
            try
            {
                wrapper.IsSelected = isSelected;
            }
            finally
            {
                _suppressScanEvent = false;
            }

            RefreshView();
        }
    }
}
