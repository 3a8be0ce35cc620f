using System.Collections.Generic;
using System.Linq;
using AlroRex.Factories;
using CalteVan.Wrapper.ConfigMgr;
using TordeNia.ConfigMgr;

namespace CalteVan.ViewModel.ConfigMgr
{
    /// <summary>
    /// The review of a ConfigMgr duplicate resolution run: its entries, filtered by the reason
    /// that the view's filter buttons choose. No Config API route produces such a run, so its
    /// caller hands it in through <see cref="Result"/>.
    /// </summary>
    public class DuplicateResolutionViewModel : ViewModelBase
    {
        private ResolveDuplicatesResultWrapper _result;
        private ResolveReason _selectedFilter;

        public DuplicateResolutionViewModel(ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            Title = "ConfigMgr Duplicate Resolution";
        }

        public ResolveDuplicatesResultWrapper Result
        {
            get => _result;
            set
            {
                if (SetProperty(ref _result, value))
                {
                    RaisePropertyChanged(nameof(FilteredEntries));
                }
            }
        }

        public ResolveReason SelectedFilter
        {
            get => _selectedFilter;
            set
            {
                if (SetProperty(ref _selectedFilter, value))
                {
                    RaisePropertyChanged(nameof(FilteredEntries));
                }
            }
        }

        /// <summary>The entries of the run whose reason is the selected filter.</summary>
        public IEnumerable<DuplicatesEntryWrapper> FilteredEntries =>
            Result?.Entries.Where(entry => entry.Reason == SelectedFilter) ?? Enumerable.Empty<DuplicatesEntryWrapper>();
    }
}
