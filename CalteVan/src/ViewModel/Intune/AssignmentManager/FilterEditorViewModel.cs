/*
 * Drives a single-choice dialog for picking one device filter of a tenant. Filters are fetched
 * through IIntuneClient in three ways (full load, server search and next-page append), each
 * wrapped by ExecuteConfigApiCallAsync and passed to LoadFilters, which rebuilds or extends Items
 * on the UI thread and records the paging link. The local Filter text then narrows the visible
 * rows through ItemFilterCheck without another fetch. Because ShowLoadMoreButton, SelectedFilter
 * and command availability are computed, each path ends by re-announcing them so buttons stay in
 * step. OK or Cancel set DialogResult, and SelectedFilterObject hands the choice back as an
 * AzureFilterObject.
 */
using AlroRex.ConfigApi;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Intune;
using AlroRex.Services.Interfaces;
using TordeNia.Intune;
using CalteVan.UIResources;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel.Intune.AssignmentManager
{
    public class FilterEditorViewModel : PickerDialogViewModelBase<AzureFilterItem>
    {
        public override string FeatureUsageKey => "IntuneFilterEditor";
        private readonly Guid _tenantId;
        private readonly IIntuneClient _intuneClient;
        private readonly ICoreSettingsService _coreSettingsService;
        private string _searchText = string.Empty;
        /// <summary>
        /// Paging link from the last response; empty or null means no further page. Only
        /// LoadFilters writes it, and LoadMoreFiltersAsync sends it back to fetch the next page.
        /// </summary>
        private string _nextLink = string.Empty;
        private string _statusMessage = "Ready";
        private string _loadingMessage = "Loading filters...";
        private bool _hasMoreFilters;

        public FilterEditorViewModel(Guid tenantId, IIntuneClient intuneClient, ILoggerFactory loggerFactory = null, ICoreSettingsService coreSettingsService = null) : base(loggerFactory)
        {
            _tenantId = tenantId;
            _intuneClient = intuneClient;
            _coreSettingsService = coreSettingsService;
            MaxSelectionCount = 1;      // filters support only single selection.
            ShowCheckboxes = false;     // Setting as false, because our window OK,Cancel buttons are enough for a single selection.
            // Commands are built here so they exist before any view binds to them; their
            // enablement predicates read state that UpdateCommandStates later re-announces.
            InitializeCommands();
        }

        #region Properties

        public string SearchText
        {
            get => _searchText;
            set
            {
                // The search command re-checks only when SetProperty returns true, since its
                // enablement depends on this text being non-blank.
                if (SetProperty(ref _searchText, value))
                {
                    (SearchCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        public string StatusMessage
        {
            get => _statusMessage;
            set => SetProperty(ref _statusMessage, value);
        }

        public string LoadingMessage
        {
            get => _loadingMessage;
            set => SetProperty(ref _loadingMessage, value);
        }

        public bool HasMoreFilters
        {
            get => _hasMoreFilters;
            set => SetProperty(ref _hasMoreFilters, value);
        }
        /// <summary>
        /// Gets whether the "Load More" button should be shown to the user.
        /// It is shown while no data is loading and more filters are available.
        /// </summary>
        public bool ShowLoadMoreButton => !IsLoading && HasMoreFilters;

        /// <summary>
        /// Gets the configured Graph page size
        /// </summary>
        public int PageSize
        {
            get
            {
                // Falls back to 100 when no settings service was passed or it returns no settings.
                return _coreSettingsService?.GetCoreSettings()?.GraphItemsPerPage ?? 100;
            }
        }

        /// <summary>
        /// Gets the current page size as a display string
        /// </summary>
        public string PageSizeText
        {
            get
            {
                return $"Page size: {PageSize}";
            }
        }

        /// <summary>
        /// Recomputed on every read by scanning Items for the first row marked selected, so
        /// OnSelectionChanged has to announce its changes.
        /// </summary>
        public AzureFilterItem SelectedFilter => Items?.FirstOrDefault(i => i.IsSelected);
        public bool HasSelectedFilter => SelectedFilter != null;

        public AzureFilterObject SelectedFilterObject
        {
            get
            {
                if (SelectedFilter == null)
                    return null;

                // Builds a new AzureFilterObject on each read, taking the nullable PlatformEnum
                // rather than the Platform display text so a missing platform stays null instead
                // of becoming "Unknown".
                return new AzureFilterObject
                {
                    id = SelectedFilter.Id,
                    displayName = SelectedFilter.DisplayName,
                    description = SelectedFilter.Description,
                    rule = SelectedFilter.Rule,
                    platform = SelectedFilter.PlatformEnum,
                    createdDateTime = SelectedFilter.CreatedDateTime
                };
            }
        }
        #endregion

        #region Commands

        public ICommand SearchCommand { get; private set; }
        public ICommand LoadAllCommand { get; private set; }
        public ICommand LoadMoreCommand { get; private set; }
        public ICommand OkCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }

        #endregion

        protected override bool ItemFilterCheck(AzureFilterItem item)
        {
            if (string.IsNullOrWhiteSpace(Filter))
                return true;

            // Case-insensitive substring match on name, description or rule; a null field gives a
            // null comparison that is false, so it never matches. Example: Filter "win" keeps a
            // row whose DisplayName is "Windows 10".
            return item.DisplayName?.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0 ||
                   item.Description?.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0 ||
                   item.Rule?.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }
        private void ApplyFilters()
        {
            // Refreshing the view re-evaluates which loaded items are shown without fetching
            // anything.
            View?.Refresh();
        }

        private void InitializeCommands()
        {
            SearchCommand = new DelegateCommand(
                async () => await SearchFiltersAsync(),
                () => !string.IsNullOrWhiteSpace(SearchText));

            // Loads are blocked while IsLoading is true, and Load More further needs a known next
            // page.
            LoadAllCommand = new DelegateCommand(
                async () => await LoadAllFiltersAsync(refresh: false),
                () => !IsLoading);

            LoadMoreCommand = new DelegateCommand(
                async () => await LoadMoreFiltersAsync(),
                () => !IsLoading && HasMoreFilters);

            OkCommand = new DelegateCommand(
                AcceptSelection,
                () => !IsLoading && HasSelectedFilter);

            // Cancel stays available in every state, including mid-load.
            CancelCommand = new DelegateCommand(CancelSelection, () => true);
        }


        public override async Task LoadAsync()
        {
            await LoadAllFiltersAsync(refresh: false);
        }

        public override async Task RefreshAsync()
        {
            await LoadAllFiltersAsync(refresh: true);
        }

        private async Task LoadAllFiltersAsync(bool refresh = false)
        {
            LoadingMessage = "Loading all Azure device filters...";
            StatusMessage = "Loading...";
            // Clearing the search text marks this as an unfiltered listing and disables the search
            // command until new text is typed.
            SearchText = string.Empty;

            // A null paging link asks for the first page, and refresh is passed straight to the
            // client. A null result is treated as failure and leaves Items as they were.
            var filterCollection = await ExecuteConfigApiCallAsync(
                () => _intuneClient.GetFilterCollection(_tenantId, null, refresh),
                "loading filters",
                "Load Filters Failed");

            if (filterCollection != null)
            {
                LoadFilters(filterCollection, clearExisting: true);
                StatusMessage = $"Loaded {Items.Count} filters";
            }
            else
            {
                StatusMessage = "Failed to load filters";
            }
            // ShowLoadMoreButton is computed, so it must be re-announced after IsLoading and
            // HasMoreFilters may have changed.
            RaisePropertyChanged(nameof(ShowLoadMoreButton));
            UpdateCommandStates();
        }

        private async Task SearchFiltersAsync()
        {
            RaisePropertyChanged(nameof(ShowLoadMoreButton));
            LoadingMessage = "Searching Azure device filters...";
            StatusMessage = "Searching...";

            // Replaces the list with server-side matches for SearchText; the paging link in this
            // response is stored like any other, so Load More afterwards follows whatever link the
            // search returned.
            var filterCollection = await ExecuteConfigApiCallAsync(
                () => _intuneClient.SearchFilterGroup(_tenantId, SearchText),
                "searching Azure filters",
                "Search Filters Failed");

            if (filterCollection != null)
            {
                LoadFilters(filterCollection, clearExisting: true);
                StatusMessage = $"Found {Items.Count} filters matching '{SearchText}'";
            }
            else
            {
                StatusMessage = "Search failed";
            }

            RaisePropertyChanged(nameof(ShowLoadMoreButton));
            UpdateCommandStates();
        }

        private async Task LoadMoreFiltersAsync()
        {
            RaisePropertyChanged(nameof(ShowLoadMoreButton));
            LoadingMessage = "Loading more filters...";
            StatusMessage = "Loading more...";

            // Passes the stored link with refresh off and appends instead of clearing, so the
            // status reports the running total; 100 loaded plus a 40-item page gives "Loaded 140
            // total filters".
            var filterCollection = await ExecuteConfigApiCallAsync(
                () => _intuneClient.GetFilterCollection(_tenantId, _nextLink, false),
                "loading more filters",
                "Load More Filters Failed");

            if (filterCollection != null)
            {
                LoadFilters(filterCollection, clearExisting: false);
                StatusMessage = $"Loaded {Items.Count} total filters";
            }
            else
            {
                StatusMessage = "Failed to load more filters";
            }

            RaisePropertyChanged(nameof(ShowLoadMoreButton));
            UpdateCommandStates();
        }


        private void LoadFilters(AzureFilterObjectCollection filterCollection, bool clearExisting)
        {
            try
            {
                // Changes to Items and to bound properties are made inside this UI-thread
                // callback.
                InvokeOnUIThread(() =>
                {
                    if (clearExisting)
                    {
                        Items.Clear();
                    }

                    // The link is replaced even when appending, so each page carries the pointer
                    // to the one after it; a missing link turns HasMoreFilters off.
                    _nextLink = filterCollection.NextLink;
                    HasMoreFilters = !string.IsNullOrEmpty(_nextLink);
                    RaisePropertyChanged(nameof(ShowLoadMoreButton));
                    _uiLogger?.LogDebug($"{filterCollection.Items.Count} filters loaded.");

                    // Rows are appended in response order with no duplicate check, so a filter
                    // returned twice appears twice.
                    foreach (var filter in filterCollection.Items)
                    {
                        var filterItem = new AzureFilterItem
                        {
                            Id = filter.id,
                            DisplayName = filter.displayName,
                            Description = filter.description,
                            Platform = filter.platform?.ToString() ?? "Unknown",
                            PlatformEnum = filter.platform,
                            Rule = filter.rule,
                            CreatedDateTime = filter.createdDateTime
                        };
                        Items.Add(filterItem);
                    }
                    ApplyFilters();
                    UpdateCommandStates();
                });
            }
            catch (Exception ex)
            {
                // Errors that reach this handler are logged and not rethrown, so the calling load
                // method still goes on to set its status message.
                _uiLogger?.LogException("Error processing loaded filters", ex);
            }
        }

        /// <summary>
        /// Each command's CanExecute reads IsLoading, HasMoreFilters, SearchText or the selection,
        /// none of which the commands observe themselves, so this re-query is needed after each
        /// state change.
        /// </summary>
        private void UpdateCommandStates()
        {
            (SearchCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (LoadAllCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (LoadMoreCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (OkCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (CancelCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        }

        private void AcceptSelection()
        {
            // Marks the dialog as accepted; OK is only enabled while a filter is selected and
            // nothing is loading.
            DialogResult = true;
        }

        private void CancelSelection()
        {
            DialogResult = false;
        }

        protected override void OnSelectionChanged()
        {
            base.OnSelectionChanged();
            // SelectedFilter and HasSelectedFilter are derived from Items, so they are
            // re-announced here and OK re-checks whether it can run.
            RaisePropertyChanged(nameof(SelectedFilter));
            RaisePropertyChanged(nameof(HasSelectedFilter));
            (OkCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        }
    }
}
