/*
 * Lets a user pick Entra ID groups, plus the special All Users and All Devices targets, by loading
 * groups from the Intune client in pages linked by next links. Every result passes through
 * ResetPaging or LoadGroups, which rebuild the AzureGroups rows, skip groups the caller already
 * assigned and distribution groups, and reapply the local name and description filters. Checked
 * rows are copied into _selectedGroupsCache as they change and before each page swap, so
 * selections survive paging, searching and reloading. The special targets live only in boolean
 * flags, and fetched pages are kept in _pages so Previous never refetches.
 */
#nullable disable
using TelleNo.Helpers;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using static AlroRex.Intune.RequestFilter;
using AlroRex.Services.Interfaces;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;

namespace CalteVan.ViewModel.Intune.AssignmentManager {
    /// <summary>
    /// ViewModel for selecting Azure AD / Entra ID groups with Graph API pagination support
    /// </summary>
    public class EntraIDGroupSelectorViewModel : PickerViewModelBase<AzureGroupItemViewModel> {
        private readonly Guid _tenantId;
        private readonly IIntuneClient _intuneClient;
        private readonly ISubFormFactory _subFormFactory;
        private readonly ICoreSettingsService _coreSettingsService;
        /// <summary>
        /// IDs of groups the caller already assigned as included or excluded targets; LoadGroups
        /// skips them so the same group can't be picked twice.
        /// </summary>
        private readonly List<string> _alreadySelectedGroupIds;
        /// <summary>
        /// Set when the caller already targets All Users; it removes the All Users row and disables
        /// its checkbox. The All Devices flag below works the same way.
        /// </summary>
        private readonly bool _isAllUsersAlreadySelected;
        private readonly bool _isAllDevicesAlreadySelected;
        public override string FeatureUsageKey => "IntuneEntraIDGroupSelector";
        private string _searchText = string.Empty;
        /// <summary>
        /// 0 selects a starts-with search; any other value selects contains, both in
        /// SearchGroupsAsync and in ReloadCurrentQueryAsync.
        /// </summary>
        private int _searchOperatorIndex;
        private string _nameFilter = string.Empty;
        private string _descriptionFilter = string.Empty;
        /// <summary>
        /// Next link of the page last passed to LoadGroups, empty when the service reported no
        /// further page; NextPageAsync and LoadMoreGroupsAsync request it.
        /// </summary>
        private string _nextLink = string.Empty;
        private bool _hasMoreGroups;
        private AzureGroupItemViewModel _selectedGroup;
        private string _statusMessage = "Ready";
        private string _loadingMessage = "Loading groups...";
        private bool _isAllUserSelected;
        private bool _isAllDevicesSelected;

        /// <summary>
        /// Real Entra groups of the current page, or of appended pages, which FilteredGroups
        /// filters; the All Users and All Devices rows go into Items instead.
        /// </summary>
        private ObservableCollection<AzureGroupItemViewModel> _azureGroups;

        /// <summary>
        /// Creates a new instance of EntraIDGroupSelectorViewModel
        /// </summary>
        /// <param name="tenantId">The tenant ID</param>
        /// <param name="intuneClient">The Intune client for Graph API operations</param>
        /// <param name="subFormFactory">The subform factory for creating child ViewModels</param>
        /// <param name="alreadySelectedAssignments">List of already selected group assignments</param>
        public EntraIDGroupSelectorViewModel(Guid tenantId, IIntuneClient intuneClient, ISubFormFactory subFormFactory, List<MobileAppAssignment> alreadySelectedAssignments, ICoreSettingsService coreSettingsService = null, ILoggerFactory loggerFactory = null) : base(loggerFactory) {
            _tenantId = tenantId;
            _intuneClient = intuneClient;
            _subFormFactory = subFormFactory;
            _coreSettingsService = coreSettingsService;
            _alreadySelectedGroupIds = new List<string>();
            
            // Extract already selected group IDs
            foreach (var assignment in alreadySelectedAssignments ?? new List<MobileAppAssignment>()) {
                // Included and excluded group targets both add the group ID, so a group assigned
                // either way is hidden from the list. A null assignment list counts as empty, and
                // other target types are ignored.
                switch (assignment.target.TargetType) {
                    case deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup:
                    case deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup:
                        _alreadySelectedGroupIds.Add(assignment.target.groupId);
                        break;
                    case deviceAndAppManagementAssignmentTarget.GroupType.AllUsers:
                        _isAllUsersAlreadySelected = true;
                        break;
                    case deviceAndAppManagementAssignmentTarget.GroupType.AllDevices:
                        _isAllDevicesAlreadySelected = true;
                        break;
                }
            }

            // Order matters: the already-selected flags must be set before InitializeCollections
            // decides which special rows to add.
            InitializeCollections();
            InitializeCommands();
            SetupFiltering();
        }

        /// <summary>
        /// Selection changes reported by the base class only refresh command availability here.
        /// </summary>
        protected override void OnSelectionChanged() {
            UpdateCommandStates();
        }

        #region Search Properties
        public string SearchText {
            get => _searchText;
            set {
                if (SetProperty(ref _searchText, value)) {
                    // Don't trigger search automatically - wait for search button click
                    // Just update command states
                    UpdateCommandStates();
                    // The validation properties are computed, so they are raised by name to
                    // refresh their bindings whenever the text changes.
                    RaisePropertyChanged(nameof(IsSearchTextValid));
                    RaisePropertyChanged(nameof(SearchTextValidationMessage));
                }
            }
        }

        public int SearchOperatorIndex {
            get => _searchOperatorIndex;
            set {
                // ShowSearchNotice is computed from the index, so its binding is refreshed here.
                if (SetProperty(ref _searchOperatorIndex, value)) {
                    RaisePropertyChanged(nameof(ShowSearchNotice));
                }
            }
        }

        public bool ShowSearchNotice => SearchOperatorIndex == 0; // Starts with

        /// <summary>
        /// Empty or whitespace text counts as valid because searching with it falls back to loading
        /// the first page. Otherwise at least three characters are needed after trimming: "ab "
        /// trims to length 2 and disables SearchCommand, while "abc" enables it.
        /// </summary>
        public bool IsSearchTextValid => string.IsNullOrWhiteSpace(SearchText) || SearchText.Trim().Length >= 3;

        public string SearchTextValidationMessage {
            get {
                if (!string.IsNullOrWhiteSpace(SearchText) && SearchText.Trim().Length < 3) {
                    return "Search requires a minimum of 3 characters due to Graph API limitations.";
                }
                return string.Empty;
            }
        }

        /// <summary>
        /// The name and description filters work only on rows already loaded and never query the
        /// service.
        /// </summary>
        public string NameFilter {
            get => _nameFilter;
            set {
                if (SetProperty(ref _nameFilter, value)) {
                    ApplyFilters();
                }
            }
        }

        public string DescriptionFilter {
            get => _descriptionFilter;
            set {
                if (SetProperty(ref _descriptionFilter, value)) {
                    ApplyFilters();
                }
            }
        }
        #endregion

        #region Status Properties
        public string StatusMessage {
            get => _statusMessage;
            set => SetProperty(ref _statusMessage, value);
        }

        public string LoadingMessage {
            get => _loadingMessage;
            set => SetProperty(ref _loadingMessage, value);
        }

        /// <summary>
        /// Mirrors whether _nextLink is non-empty and gates LoadMoreCommand.
        /// </summary>
        public bool HasMoreGroups {
            get => _hasMoreGroups;
            set => SetProperty(ref _hasMoreGroups, value);
        }

        // Track pages for "Previous" support without invalidating Graph nextLink.
        private readonly List<AzureGroupCollection> _pages = new List<AzureGroupCollection>();
        /// <summary>
        /// Index into _pages of the page on screen; it is -1 until the first load and is reset to 0
        /// by every new query.
        /// </summary>
        private int _currentPageIndex = -1;

        /// <summary>
        /// Read from core settings on each access, falling back to 100 when there is no settings
        /// service or no settings. Here it only feeds button and label texts, and requests don't
        /// pass it.
        /// </summary>
        public int PageSize {
            get {
                return _coreSettingsService?.GetCoreSettings()?.GraphItemsPerPage ?? 100;
            }
        }

        public string PageSizeText => $"Page size: {PageSize}";

        public bool HasPages => _pages.Count > 0;
        /// <summary>
        /// One-based page number for display; 0 when nothing is loaded.
        /// </summary>
        public int CurrentPageNumber => _currentPageIndex >= 0 ? _currentPageIndex + 1 : 0;

        public bool CanGoPreviousPage => _currentPageIndex > 0;
        /// <summary>
        /// Next is possible when an already fetched page lies ahead or the page on screen has a
        /// next link. Example: with pages 1 to 3 fetched and page 2 shown, Next just moves to
        /// cached page 3. On page 3 with a next link, Next fetches page 4.
        /// </summary>
        public bool CanGoNextPage => (_currentPageIndex >= 0 && _currentPageIndex + 1 < _pages.Count) || (_currentPageIndex >= 0 && !string.IsNullOrEmpty(_nextLink));

        public string NextPageButtonText => CanGoNextPage ? $"Next ({PageSize})" : "Next";
        public string PreviousPageButtonText => CanGoPreviousPage ? $"Previous ({PageSize})" : "Previous";
        public string PageInfoText => HasPages ? $"Page {CurrentPageNumber}" : string.Empty;

        /// <summary>
        /// True when pages are loaded and there is no further page to show.
        /// </summary>
        public bool ShowEndOfResults => HasPages && !CanGoNextPage;

        /// <summary>
        /// End-of-results notice shown at the bottom of the group list when there are no further pages.
        /// </summary>
        public string EndOfResultsText => "End of results - no more groups to display.";

        /// <summary>
        /// The paging properties are computed from _pages and _currentPageIndex, which raise
        /// nothing themselves, so every page change must call this to refresh their bindings.
        /// </summary>
        private void RaisePagingChanged() {
            RaisePropertyChanged(nameof(HasPages));
            RaisePropertyChanged(nameof(CurrentPageNumber));
            RaisePropertyChanged(nameof(CanGoPreviousPage));
            RaisePropertyChanged(nameof(CanGoNextPage));
            RaisePropertyChanged(nameof(NextPageButtonText));
            RaisePropertyChanged(nameof(PreviousPageButtonText));
            RaisePropertyChanged(nameof(PageInfoText));
            RaisePropertyChanged(nameof(ShowEndOfResults));
        }
        #endregion

        #region Selection Properties
        public AzureGroupItemViewModel SelectedGroup {
            get => _selectedGroup;
            set => SetProperty(ref _selectedGroup, value);
        }

        /// <summary>
        /// Built over Items from the base class, which holds the special All Users and All Devices
        /// rows; the Entra group rows are exposed separately through FilteredGroups.
        /// </summary>
        public override ICollectionView View =>
            CollectionViewSource.GetDefaultView(Items);

        public ObservableCollection<AzureGroupItemViewModel> AllGroups => Items;

        /// <summary>
        /// Loaded groups shown in the UI.
        /// </summary>
        public ObservableCollection<AzureGroupItemViewModel> AzureGroups {
            get => _azureGroups;
            set => SetProperty(ref _azureGroups, value);
        }

        /// <summary>
        /// Returns the default view of AzureGroups, the same shared instance that ApplyFilters
        /// refreshes, and reattaches the predicate on each read. With no collection, an empty
        /// throwaway view is returned.
        /// </summary>
        public ICollectionView FilteredGroups {
            get {
                if (AzureGroups == null) {
                    return CollectionViewSource.GetDefaultView(new ObservableCollection<AzureGroupItemViewModel>());
                }

                var view = CollectionViewSource.GetDefaultView(AzureGroups);
                view.Filter = GroupFilterPredicate;
                return view;
            }
        }

        /// <summary>
        /// Counts cached real groups plus one per special flag: two cached groups with All Users
        /// checked give 3.
        /// </summary>
        public int SelectedCount => _selectedGroupsCache.Count + (IsAllUserSelected ? 1 : 0) + (IsAllDevicesSelected ? 1 : 0);
        public bool HasAnySelection => _selectedGroupsCache.Count > 0 || IsAllUserSelected || IsAllDevicesSelected;

        // Cache for storing complete AzureGroup details (for real loaded groups only)
        private readonly Dictionary<string, AzureGroup> _selectedGroupsCache = new();
        
        /// <summary>
        /// Returns all selected groups as a list, taken from the cached AzureGroup objects
        /// </summary>
        public List<AzureGroup> SelectedGroupsList {
            // Builds a new list on each read, so callers can't change the cache through it. The
            // special targets are not included and must be read from their flags.
            get {
                var result = new List<AzureGroup>();
                // Add all cached groups (real Entra groups)
                result.AddRange(_selectedGroupsCache.Values);
                return result;
            }
        }

        /// <summary>
        /// The counts and OK availability derive from this flag, so they are refreshed when it
        /// changes. OnItemPropertyChanged sets it from the All Users row.
        /// </summary>
        public bool IsAllUserSelected {
            get => _isAllUserSelected;
            set {
                if (SetProperty(ref _isAllUserSelected, value)) {
                    RaisePropertyChanged(nameof(SelectedCount));
                    RaisePropertyChanged(nameof(HasAnySelection));
                    UpdateCommandStates();
                }
            }
        }

        public bool IsAllDevicesSelected {
            get => _isAllDevicesSelected;
            set {
                if (SetProperty(ref _isAllDevicesSelected, value)) {
                    RaisePropertyChanged(nameof(SelectedCount));
                    RaisePropertyChanged(nameof(HasAnySelection));
                    UpdateCommandStates();
                }
            }
        }
        #endregion

        #region Checkbox Enable Properties
        /// <summary>
        /// The checkbox is locked when the caller already targets All Users; the All Devices
        /// property below follows the same rule.
        /// </summary>
        public bool IsAllUsersCheckboxEnabled => !_isAllUsersAlreadySelected;

        public bool IsAllDevicesCheckboxEnabled => !_isAllDevicesAlreadySelected;
        #endregion

        #region Commands
        public ICommand SearchCommand { get; private set; }
        public ICommand LoadAllCommand { get; private set; }
        public ICommand LoadMoreCommand { get; private set; }
        public ICommand NextPageCommand { get; private set; }
        public ICommand PreviousPageCommand { get; private set; }
        public ICommand ReloadCommand { get; private set; }
        public ICommand OkCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }
        public ICommand ShowGroupMembers { get; private set; }
        #endregion

        #region Private Methods
        /// <summary>
        /// AzureGroups is created first so later loads and filters have a collection to work on.
        /// Each special row is offered only when the caller doesn't already target it.
        /// </summary>
        private void InitializeCollections() {
            AzureGroups = new ObservableCollection<AzureGroupItemViewModel>();

            // Add special entries at the top
            if (!_isAllUsersAlreadySelected) {
                Items.Add(new AzureGroupItemViewModel {
                    DisplayName = "All Users",
                    Id = "AllUsers",
                    Description = "All users in the organization"
                });
            }
            if (!_isAllDevicesAlreadySelected) {
                Items.Add(new AzureGroupItemViewModel {
                    DisplayName = "All Devices",
                    Id = "AllDevices",
                    Description = "All devices in the organization"
                });
            }
        }

        private void SetupFiltering() {
            // Group filtering will be set up when AzureGroups is populated in LoadGroups
        }

        /// <summary>
        /// A row stays visible only when both filters match. A blank filter is skipped, and a null
        /// name or description is matched as an empty string. Non-group objects, and any exception
        /// thrown while matching, hide the row.
        /// </summary>
        private bool GroupFilterPredicate(object obj) {
            if (obj is not AzureGroupItemViewModel vm) {
                return false;
            }

            try {
                // Filter by name text using wildcard matcher (case-insensitive contains)
                if (!string.IsNullOrWhiteSpace(NameFilter)) {
                    var matchesName = WildcardMatcher.IsMatch(vm.DisplayName ?? string.Empty, NameFilter);
                    if (!matchesName) {
                        return false;
                    }
                }

                // Filter by description text using wildcard matcher (case-insensitive contains)
                if (!string.IsNullOrWhiteSpace(DescriptionFilter)) {
                    var matchesDescription = WildcardMatcher.IsMatch(vm.Description ?? string.Empty, DescriptionFilter);
                    if (!matchesDescription) {
                        return false;
                    }
                }

                return true;
            }
            catch {
                // If wildcard matching fails, filter this item out
                return false;
            }
        }

        private void ApplyFilters() {
            try {
                // This is the same default view that FilteredGroups hands out, so setting the
                // predicate and refreshing here updates the bound list in place.
                var view = CollectionViewSource.GetDefaultView(AzureGroups);
                if (view != null) {
                    // Ensure the filter is applied
                    view.Filter = GroupFilterPredicate;
                    view.Refresh();
                }

                // These notifications make the binding re-read the view and the count after rows
                // changed. Any filtering error is swallowed and leaves the previous view state.
                RaisePropertyChanged(nameof(FilteredGroups));
                RaisePropertyChanged(nameof(SelectedCount));
            } catch {
                // Ignore filtering errors
            }
        }

        /// <summary>
        /// The can-execute checks read IsLoading and paging state, which don't notify the commands,
        /// so availability updates only when UpdateCommandStates raises CanExecuteChanged. Cancel
        /// is always available.
        /// </summary>
        private void InitializeCommands() {
            SearchCommand = new DelegateCommand(async () => await SearchGroupsAsync(),
                () => IsSearchTextValid && !IsLoading);

            LoadAllCommand = new DelegateCommand(async () => await LoadAllGroupsAsync(),
                () => !IsLoading);

            ReloadCommand = new DelegateCommand(async () => await ReloadCurrentQueryAsync(),
                () => !IsLoading);

            LoadMoreCommand = new DelegateCommand(async () => await LoadMoreGroupsAsync(),
                () => !IsLoading && HasMoreGroups);

            NextPageCommand = new DelegateCommand(async () => await NextPageAsync(),
                () => !IsLoading && CanGoNextPage);

            PreviousPageCommand = new DelegateCommand(async () => await PreviousPageAsync(),
                () => !IsLoading && CanGoPreviousPage);

            ShowGroupMembers = new DelegateCommand<AzureGroupItemViewModel>(async group => await ShowGroupMembersAsync(group),
                group => group != null && !IsLoading);

            OkCommand = new DelegateCommand(AcceptSelection,
                () => !IsLoading && HasAnySelection);

            CancelCommand = new DelegateCommand(CancelSelection,
                () => true);
        }

        /// <summary>
        /// Shows the members of the specified group
        /// </summary>
        private async Task ShowGroupMembersAsync(AzureGroupItemViewModel group) {
            // Falls back to SelectedGroup when no row is passed; with neither, nothing happens.
            var targetGroup = group ?? SelectedGroup;
            if (targetGroup == null) return;

            LoadingMessage = $"Loading members of group '{targetGroup.DisplayName}'...";
            StatusMessage = "Loading group members...";

            // A null result counts as failure here and only changes the status text.
            var members = await ExecuteConfigApiCallAsync(
                () => _intuneClient.GetGroupMembers(_tenantId, targetGroup.Id),
                "loading group members",
                "Load Group Members Failed");

            if (members != null) {
                // Create and show the group member view - pass this ViewModel as owner
                var memberViewModel = _subFormFactory.CreateIntuneGroupMemberViewModel(
                    targetGroup.DisplayName, members);
                // The member view is created with this view model as owner, and the status returns
                // to Ready once ShowDialog returns.
                var memberDialog = memberViewModel.OwnedBy<PickerDialogView>(this);
                memberDialog.ShowDialog();
                
                StatusMessage = "Ready";
            } 
            else {
                StatusMessage = "Failed to load group members";
            }
        }

        /// <summary>
        /// The initial load fetches only the first page, not every group in the tenant.
        /// </summary>
        public override async Task LoadAsync() { await LoadFirstPageAsync(); }

        private async Task LoadFirstPageAsync() {
            LoadingMessage = "Loading groups...";
            StatusMessage = "Loading...";

            // A null link asks for the first page. On failure the status says no groups were
            // found, and the pages already shown are kept.
            var groupCollection = await ExecuteConfigApiCallAsync(
                () => _intuneClient.GetSecurityGroupCollection(_tenantId, null),
                "loading security groups",
                "Load Groups Failed");

            if (groupCollection == null) {
                StatusMessage = "No groups found";
                return;
            }

            ResetPaging(groupCollection);
            StatusMessage = $"Showing {AzureGroups.Count} groups (page {CurrentPageNumber})";
        }

        /// <summary>
        /// Follows next links until the service returns none, then shows everything as one page.
        /// Example: pages of 100, 100 and 37 groups become a single page of 237 items, less any
        /// already-assigned or distribution groups that LoadGroups skips.
        /// </summary>
        private async Task LoadAllGroupsAsync() {
            LoadingMessage = "Loading all Entra groups...";
            StatusMessage = "Loading...";

            var groupCollection = await ExecuteConfigApiCallAsync(
                () => _intuneClient.GetSecurityGroupCollection(_tenantId, null),
                "loading security groups",
                "Load Groups Failed");

            if (groupCollection == null) {
                StatusMessage = "No groups found";
                return;
            }

            var allItems = new List<AzureGroup>(groupCollection.Items ?? new List<AzureGroup>());
            string nextLink = groupCollection.NextLink;

            while (!string.IsNullOrEmpty(nextLink)) {
                LoadingMessage = $"Loading all Entra groups... ({allItems.Count} so far)";
                StatusMessage = $"Loading ({allItems.Count} so far)...";

                // Copied into a local declared inside the loop so the lambda captures this
                // iteration's link rather than the variable reassigned below.
                var linkToLoad = nextLink;
                var nextPage = await ExecuteConfigApiCallAsync(
                    () => _intuneClient.GetSecurityGroupCollection(_tenantId, linkToLoad),
                    "loading security groups",
                    "Load Groups Failed");

                // A failed page stops the loop but keeps the groups gathered so far.
                if (nextPage == null) {
                    StatusMessage = $"Loaded {allItems.Count} groups (stopped early due to error)";
                    break;
                }

                if (nextPage.Items != null) {
                    allItems.AddRange(nextPage.Items);
                }
                nextLink = nextPage.NextLink;
            }

            // Treat load-all as a separate page set.
            ResetPaging(new AzureGroupCollection { Items = allItems, NextLink = string.Empty });
            StatusMessage = $"Loaded {AzureGroups.Count} groups";
        }

        private async Task SearchGroupsAsync() {
            LoadingMessage = "Searching Entra groups...";
            StatusMessage = "Searching...";

            // Blank search text falls back to the unfiltered first page.
            if (string.IsNullOrWhiteSpace(SearchText)) {
                // If search is empty, load first page
                await LoadFirstPageAsync();
                return;
            }

            // Operator index 0 maps to a starts-with search; any other index uses contains.
            var searchOperator = SearchOperatorIndex == 0                ? FilterDisplayName.Operator.StartsWith 
                : FilterDisplayName.Operator.Contains;

            var groupCollection = await ExecuteConfigApiCallAsync(
                () => _intuneClient.SearchSecurityGroup(_tenantId, SearchText, searchOperator),
                "searching Entra groups",
                "Search Groups Failed");

            // A successful search replaces all cached pages, so Previous can't return to the list
            // from before the search. On failure the current pages stay.
            if (groupCollection != null) {
                ResetPaging(groupCollection);
                StatusMessage = $"Found {AzureGroups.Count} groups matching '{SearchText}' (page {CurrentPageNumber})";
            } else {
                StatusMessage = "Search failed";
            }
        }

        private async Task NextPageAsync() {
            // If we've already fetched the next page, just navigate.
            if (_currentPageIndex + 1 < _pages.Count) {
                _currentPageIndex++;
                DisplayCurrentPage();
                StatusMessage = $"Showing {AzureGroups.Count} groups (page {CurrentPageNumber})";
                return;
            }

            // Otherwise, try to fetch the next page from Graph using nextLink.
            if (string.IsNullOrEmpty(_nextLink)) {
                return;
            }

            LoadingMessage = "Loading next page...";
            StatusMessage = "Loading next page...";

            // Copied to a local so the lambda captures the link as it is now rather than reading
            // the field later.
            var linkToLoad = _nextLink;
            var page = await ExecuteConfigApiCallAsync(
                () => _intuneClient.GetSecurityGroupCollection(_tenantId, linkToLoad),
                "loading next page of groups",
                "Load Groups Failed");

            // On failure the index stays put and the page on screen is unchanged.
            if (page == null) {
                StatusMessage = "Failed to load next page";
                return;
            }

            // This branch runs only when the current index is the last cached page, so appending
            // the new page at the end keeps the index and the list aligned.
            _pages.Add(page);
            _currentPageIndex++;
            DisplayCurrentPage();
            StatusMessage = $"Showing {AzureGroups.Count} groups (page {CurrentPageNumber})";
        }

        /// <summary>
        /// Moves back only through pages already fetched and never calls the service. On the first
        /// page, or with nothing loaded, it returns without change.
        /// </summary>
        private async Task PreviousPageAsync() {
            if (_currentPageIndex <= 0) {
                return;
            }

            _currentPageIndex--;
            DisplayCurrentPage();
            StatusMessage = $"Showing {AzureGroups.Count} groups (page {CurrentPageNumber})";
            // Nothing else is awaited; this keeps the method usable as an async command action.
            await System.Threading.Tasks.Task.CompletedTask;
        }

        /// <summary>
        /// Every new query or load-all starts a fresh page set with the given result as page 1,
        /// dropping all earlier pages.
        /// </summary>
        private void ResetPaging(AzureGroupCollection firstPage) {
            _pages.Clear();
            _pages.Add(firstPage);
            _currentPageIndex = 0;
            DisplayCurrentPage();
        }

        /// <summary>
        /// An out-of-range index does nothing, which covers the -1 state before any load.
        /// LoadGroups also sets _nextLink from the shown page, so going back to page 1 points
        /// _nextLink at page 2, which NextPageAsync then finds already cached.
        /// </summary>
        private void DisplayCurrentPage() {
            if (_currentPageIndex < 0 || _currentPageIndex >= _pages.Count) {
                return;
            }

            LoadGroups(_pages[_currentPageIndex], clearExisting: true);
            RaisePagingChanged();
        }

        /// <summary>
        /// Appends the page behind _nextLink to the rows already shown instead of replacing them.
        /// The result is not added to _pages, while _nextLink moves on to the appended page's link.
        /// </summary>
        private async Task LoadMoreGroupsAsync() {
            LoadingMessage = "Loading more groups...";
            StatusMessage = "Loading more...";

            var groupCollection = await ExecuteConfigApiCallAsync(
                () => _intuneClient.GetSecurityGroupCollection(_tenantId, _nextLink),
                "loading more groups",
                "Load More Groups Failed");

            if (groupCollection != null) {
                LoadGroups(groupCollection, clearExisting: false);
                StatusMessage = $"Loaded {AzureGroups.Count} total groups";
            }
            else {
                StatusMessage = "Failed to load more groups";
            }
        }

        /// <summary>
        /// Repeats the search when the search box holds text, using its current value and operator;
        /// otherwise it reloads the first page of all groups. Either way the result replaces all
        /// cached pages.
        /// </summary>
        private async Task ReloadCurrentQueryAsync() {
            if (!string.IsNullOrWhiteSpace(SearchText)) {
                // Reload current search
                LoadingMessage = $"Reloading search results for '{SearchText}'...";
                StatusMessage = "Reloading search...";

                var searchOperator = SearchOperatorIndex == 0                    ? FilterDisplayName.Operator.StartsWith 
                    : FilterDisplayName.Operator.Contains;

                // Snapshot of the search text, so the lambda uses the value as it is now.
                var searchTerm = SearchText;
                var groupCollection = await ExecuteConfigApiCallAsync(
                    () => _intuneClient.SearchSecurityGroup(_tenantId, searchTerm, searchOperator),
                    "reloading search results",
                    "Reload Search Failed");

                if (groupCollection != null) {
                    ResetPaging(groupCollection);
                    StatusMessage = $"Reloaded {AzureGroups.Count} groups matching '{SearchText}' (page {CurrentPageNumber})";
                }
                else {
                    StatusMessage = "Failed to reload groups";
                }
            }
            else {
                // Reload all groups
                LoadingMessage = "Reloading Entra groups...";
                StatusMessage = "Reloading...";

                var groupCollection = await ExecuteConfigApiCallAsync(
                    () => _intuneClient.GetSecurityGroupCollection(_tenantId, null),
                    "reloading groups",
                    "Reload Groups Failed");

                if (groupCollection != null) {
                    ResetPaging(groupCollection);
                    StatusMessage = $"Reloaded {AzureGroups.Count} groups (page {CurrentPageNumber})";
                }
                else {
                    StatusMessage = "Failed to reload groups";
                }
            }
        }

        /// <summary>
        /// Central place where a page becomes rows, and every load, search and page move ends here.
        /// When clearExisting is true the rows are replaced; when false the new rows are appended
        /// and IDs already present are skipped.
        /// </summary>
        private void LoadGroups(AzureGroupCollection groupCollection, bool clearExisting) {
            try {
                // Cache current selections BEFORE clearing items (important for "Load More" to preserve selections from search results)
                if (AzureGroups?.Count > 0) {
                    // Call PersistSelection first to capture any selections in the current items
                    PersistSelection();
                    
                    // Then call CacheCurrentSelections to ensure selections are in the cache
                    CacheCurrentSelections();
                }
                
                // Handlers come off the old rows so that rows no longer shown can't change the
                // cache.
                if (clearExisting) {
                    // Unsubscribe from property changes before clearing
                    foreach (var existingItem in AzureGroups) {
                        existingItem.PropertyChanged -= OnItemPropertyChanged;
                    }
                    AzureGroups.Clear();
                }

                // The next link always comes from the page just loaded, including appended pages.
                _nextLink = groupCollection.NextLink;
                HasMoreGroups = !string.IsNullOrEmpty(_nextLink);
                _uiLogger?.LogDebug($"Loading {groupCollection.Items.Count} groups. Cached selections: {_selectedGroupsCache.Count}");

                // Three kinds of groups never get a row: groups the caller already assigned,
                // distribution groups and, when appending, IDs already shown.
                foreach (var group in groupCollection.Items) {
                    // Skip groups already selected in the calling view model
                    if (_alreadySelectedGroupIds.Contains(group.id)) continue;
                    
                    // Skip distribution groups
                    if (group.GroupType == AzureGroup.AzureGroupType.Distribution) {
                        continue;
                    }

                    // Skip if item already exists (only matters for non-clear loads)
                    if (!clearExisting && AzureGroups.Any(g => g.Id == group.id)) continue;

                    // Check if this group was previously selected
                    bool isSelected = _selectedGroupsCache.ContainsKey(group.id);

                    // IsSelected is set in the initializer before the handler is attached, so
                    // restoring a checkmark from the cache doesn't fire OnItemPropertyChanged.
                    var viewModel = new AzureGroupItemViewModel {
                        Id = group.id,
                        DisplayName = group.displayName,
                        Description = group.description,
                        CreatedDateTime = group.createdDateTime,
                        GroupType = FormatGroupType(group.GroupType),
                        IsSelected = isSelected
                    };

                    // Subscribe to property changes to update cache when selection changes
                    viewModel.PropertyChanged += OnItemPropertyChanged;
                    
                    AzureGroups.Add(viewModel);
                }

                // Restore selection state after reloading
                RestoreSelection();
                
                // Ensure all selected items are in the cache
                foreach (var selectedItem in AzureGroups.Where(g => g.IsSelected)) {
                    if (!_selectedGroupsCache.ContainsKey(selectedItem.Id)) {
                        // If selected but not in cache, add it (shouldn't happen after CacheCurrentSelections, but just in case)
                        _selectedGroupsCache[selectedItem.Id] = new AzureGroup {
                            id = selectedItem.Id,
                            displayName = selectedItem.DisplayName,
                            description = selectedItem.Description,
                            createdDateTime = selectedItem.CreatedDateTime
                        };
                    }
                }

                // Update filtered view
                ApplyFilters();
                // The row set and _nextLink changed, so command availability is refreshed.
                UpdateCommandStates();
                
                var selectedCount = AzureGroups?.Count(g => g.IsSelected) ?? 0;
                _uiLogger?.LogDebug($"LoadGroups completed: {AzureGroups?.Count} total groups loaded, {selectedCount} groups selected, {_selectedGroupsCache.Count} groups in cache");
            }
            catch (Exception ex) {
                // Errors while building rows are logged and swallowed; rows added before the
                // failure stay in place.
                _uiLogger?.LogException("Error processing loaded groups", ex);
            }
        }
        
        /// <summary>
        /// Maps the group type to its display label. Distribution has a label although LoadGroups
        /// never shows such groups, and any other value reads Unknown.
        /// </summary>
        private static string FormatGroupType(AzureGroup.AzureGroupType groupType) {
            return groupType switch {
                AzureGroup.AzureGroupType.Microsoft365 => "Microsoft 365",
                AzureGroup.AzureGroupType.Security => "Security",
                AzureGroup.AzureGroupType.MailEnabledSecurity => "Mail-enabled security",
                AzureGroup.AzureGroupType.Distribution => "Distribution",
                _ => "Unknown"
            };
        }
        
        /// <summary>
        /// Caches current selections only if items are loaded
        /// </summary>
        private void CacheCurrentSelections() {
            // Syncs the cache with the rows on screen only: checked rows are added and unchecked
            // ones removed, while cached groups from other pages are left untouched, which keeps
            // selections across pages.
            try {
                // Only cache if items are actually loaded
                if (AzureGroups == null || AzureGroups.Count == 0) {
                    _uiLogger?.LogDebug("CacheCurrentSelections: No groups loaded, skipping cache update");
                    return;
                }
                
                // First, add selected items
                var selectedItems = AzureGroups.Where(g => g.IsSelected).ToList();
                var deselectedItems = AzureGroups.Where(g => !g.IsSelected).ToList();
                
                foreach (var selectedGroup in selectedItems) {
                    // Add to cache if missing
                    if (!_selectedGroupsCache.ContainsKey(selectedGroup.Id)) {
                        // Entries built from a row carry only the ID, name, description and
                        // creation time; the group type is not copied.
                        _selectedGroupsCache[selectedGroup.Id] = new AzureGroup {
                            id = selectedGroup.Id,
                            displayName = selectedGroup.DisplayName,
                            description = selectedGroup.Description,
                            createdDateTime = selectedGroup.CreatedDateTime
                        };
                        _uiLogger?.LogDebug($"Added to full details cache: {selectedGroup.DisplayName} ({selectedGroup.Id})");
                    }
                }
                
                // Then, remove deselected items from cache
                foreach (var deselectedGroup in deselectedItems) {
                    if (_selectedGroupsCache.ContainsKey(deselectedGroup.Id)) {
                        _selectedGroupsCache.Remove(deselectedGroup.Id);
                        _uiLogger?.LogDebug($"Removed from full details cache: {deselectedGroup.DisplayName} ({deselectedGroup.Id})");
                    }
                }
                
                // Special groups (All Users, All Devices) are tracked by their flags, never in the cache
                _selectedGroupsCache.Remove("AllUsers");
                _selectedGroupsCache.Remove("AllDevices");
                
                _uiLogger?.LogDebug($"Full details cache updated. Total cached: {_selectedGroupsCache.Count} groups");
            }
            catch (Exception ex) {
                _uiLogger?.LogException("Error caching current selections", ex);
            }
        }
        
        /// <summary>
        /// Only IsSelected changes are handled; other property changes return without calling the
        /// base handler.
        /// </summary>
        protected override void OnItemPropertyChanged(object sender, PropertyChangedEventArgs e) {
            if (e.PropertyName == nameof(AzureGroupItemViewModel.IsSelected)) {
                if (sender is AzureGroupItemViewModel item) {
                    _uiLogger?.LogDebug($"OnItemPropertyChanged fired for: {item.DisplayName} ({item.Id}), IsSelected={item.IsSelected}");
                    
                    // Checking a row stores its details so the selection still exists after the
                    // row has left the page. The special entries are tracked by their flags only.
                    bool isSpecialEntry = string.Equals(item.Id, "AllUsers", StringComparison.OrdinalIgnoreCase) || string.Equals(item.Id, "AllDevices", StringComparison.OrdinalIgnoreCase);
                    // A checked real group is added once by ID. Unchecking, or any change on a
                    // special row, removes the ID if it is cached. The special IDs are compared
                    // ignoring case.
                    if (item.IsSelected && !isSpecialEntry) {
                        // Cache the selected group
                        if (!_selectedGroupsCache.ContainsKey(item.Id)) {
                            _selectedGroupsCache[item.Id] = new AzureGroup {
                                id = item.Id,
                                displayName = item.DisplayName,
                                description = item.Description,
                                createdDateTime = item.CreatedDateTime
                            };
                            _uiLogger?.LogDebug($"Group selected (added to cache): {item.DisplayName} ({item.Id})");
                        }
                    } else {
                        // Remove from cache if deselected
                        if (_selectedGroupsCache.ContainsKey(item.Id)) {
                            _selectedGroupsCache.Remove(item.Id);
                            _uiLogger?.LogDebug($"Group deselected (removed from cache): {item.DisplayName} ({item.Id})");
                        }
                    }
                    
                    // Handle special groups
                    if (string.Equals(item.Id, "AllUsers", StringComparison.OrdinalIgnoreCase)) {
                        // The flag follows the row's checkbox, and its setter also refreshes the
                        // counts and commands.
                        IsAllUserSelected = item.IsSelected;
                    } else if (string.Equals(item.Id, "AllDevices", StringComparison.OrdinalIgnoreCase)) {
                        IsAllDevicesSelected = item.IsSelected;
                    }
                }
                
                // The base handler runs after the cache and flags are updated, so it sees the new
                // selection state.
                base.OnItemPropertyChanged(sender, e);
                
                // Notify that the selection counts changed
                RaisePropertyChanged(nameof(SelectedCount));
                RaisePropertyChanged(nameof(HasAnySelection));
                _uiLogger?.LogDebug($"Cache now contains {_selectedGroupsCache.Count} groups, HasAnySelection={HasAnySelection}");
                UpdateCommandStates();
                
                // Log cache status
                _uiLogger?.LogDebug($"Selection cache now contains {_selectedGroupsCache.Count} groups");
            }
        }

        /// <summary>
        /// Raises CanExecuteChanged on each plain command. Call it after any change to the loading,
        /// paging or selection state that the can-execute checks read.
        /// </summary>
        private void UpdateCommandStates() {
            (SearchCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (LoadAllCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (ReloadCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (LoadMoreCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (NextPageCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (PreviousPageCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (OkCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (CancelCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Sets DialogResult to true. The chosen groups remain in the cache, read through
        /// SelectedGroupsList, and the special targets remain in their flags.
        /// </summary>
        private void AcceptSelection() {
            DialogResult = true;
        }

        /// <summary>
        /// Sets DialogResult to false without clearing the cache or the flags.
        /// </summary>
        private void CancelSelection() {
            DialogResult = false;
        }
        #endregion
    }
}
