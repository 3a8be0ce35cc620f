using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel.Settings.Tabs;
using TordeNia;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.ProductTree
{
    /// <summary>
    /// The advanced filter pane of a product tree: the tri-state filters (<see cref="Criteria"/>),
    /// the saved filter presets and the sort order. A product passes when every active filter agrees
    /// with the filter index built from the tree's vendors and its live selection.
    /// </summary>
    public class AdvancedFilterPaneViewModel : ViewModelBase
    {
        private const string NoPreset = "- select a preset -";

        /// <summary>Each tri-state filter with the index fact it tests.</summary>
        private static readonly (string Name, Func<ProductFilterCriteria, bool?> Criterion, Func<ProductFilterIndex, Guid, bool> Fact)[] Filters =
        {
            ("IsPaused", c => c.IsPaused, (i, id) => i.IsPaused(id)),
            ("HasConfigurations", c => c.HasConfigurations, (i, id) => i.HasConfigurations(id)),
            ("HasDependencies", c => c.HasDependencies, (i, id) => i.HasDependencies(id)),
            ("RequiresManualDownload", c => c.RequiresManualDownload, (i, id) => i.RequiresManualDownload(id)),
            ("McpDefaultEnabled", c => c.McpDefaultEnabled, (i, id) => i.McpDefaultEnabled(id)),
            ("Coexists", c => c.Coexists, (i, id) => i.Coexists(id)),
            ("InPublicCatalog", c => c.InPublicCatalog, (i, id) => i.InPublicCatalog(id)),
            ("IsExpired", c => c.IsExpired, (i, id) => i.IsExpired(id)),
            ("HasMissingCloudContent", c => c.HasMissingCloudContent, (i, id) => i.HasMissingCloudContent(id)),
            ("Msi", c => c.Msi, (i, id) => i.IsMsi(id)),
            ("Exe", c => c.Exe, (i, id) => i.IsExe(id)),
            ("Msp", c => c.Msp, (i, id) => i.IsMsp(id)),
            ("UpdateOnly", c => c.UpdateOnly, (i, id) => i.IsUpdateOnly(id)),
            ("InstallOnly", c => c.InstallOnly, (i, id) => i.IsInstallOnly(id)),
            ("UpdateAndInstall", c => c.UpdateAndInstall, (i, id) => i.IsUpdateAndInstall(id)),
            ("SystemContext", c => c.SystemContext, (i, id) => i.IsSystemContext(id)),
            ("UserContext", c => c.UserContext, (i, id) => i.IsUserContext(id)),
            ("HasCustomName", c => c.HasCustomName, (i, id) => i.HasCustomName(id)),
            ("HasPreScript", c => c.HasPreScript, (i, id) => i.HasPreScript(id)),
            ("HasPostScript", c => c.HasPostScript, (i, id) => i.HasPostScript(id)),
            ("HasPredefinedScripts", c => c.HasPredefinedScripts, (i, id) => i.HasPredefinedScripts(id)),
            ("HasTransformFile", c => c.HasTransformFile, (i, id) => i.HasTransformFile(id)),
            ("HasAdditionalArgs", c => c.HasAdditionalArgs, (i, id) => i.HasAdditionalArgs(id)),
            ("HasCategories", c => c.HasCategories, (i, id) => i.HasCategories(id)),
            ("HasConfigMgrSecurityScopes", c => c.HasConfigMgrSecurityScopes, (i, id) => i.HasConfigMgrSecurityScopes(id)),
            ("HasIntuneRoleScopeTags", c => c.HasIntuneRoleScopeTags, (i, id) => i.HasIntuneRoleScopeTags(id)),
            ("HasIntuneEsp", c => c.HasIntuneEsp, (i, id) => i.HasIntuneEsp(id)),
            ("HasAssignments", c => c.HasAssignments, (i, id) => i.HasAssignments(id)),
            ("IsFeatured", c => c.IsFeatured, (i, id) => i.IsFeatured(id)),
            ("HasLoggingEnabled", c => c.HasLoggingEnabled, (i, id) => i.HasLoggingEnabled(id)),
            ("HasBlockingProcessPolicy", c => c.HasBlockingProcessPolicy, (i, id) => i.HasBlockingProcessPolicy(id)),
            ("ExcludedFromAutoEnroll", c => c.ExcludedFromAutoEnroll, (i, id) => i.IsExcludedFromAutoEnroll(id)),
            ("DeletesShortcut", c => c.DeletesShortcut, (i, id) => i.DeletesShortcut(id)),
            ("DisablesSelfUpdater", c => c.DisablesSelfUpdater, (i, id) => i.DisablesSelfUpdater(id)),
            ("HasReturnCodes", c => c.HasReturnCodes, (i, id) => i.HasReturnCodes(id)),
            ("IsMetadataOnly", c => c.IsMetadataOnly, (i, id) => i.IsMetadataOnly(id)),
            ("RepublishProduct", c => c.RepublishProduct, (i, id) => i.IsRepublish(id)),
            ("PublishNow", c => c.PublishNow, (i, id) => i.IsPublishNow(id)),
            ("RecreateDetection", c => c.RecreateDetection, (i, id) => i.IsRecreateDetection(id))
        };

        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IViewPreferenceService _viewPreferenceService;
        private IList<Vendor> _vendors = new List<Vendor>();
        private GridSortMode _sortMode;
        private string _selectedSavedFilter = NoPreset;

        public AdvancedFilterPaneViewModel(
            ICoreSettingsService coreSettingsService,
            IViewPreferenceService viewPreferenceService = null,
            IEventAggregator eventAggregator = null,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _viewPreferenceService = viewPreferenceService;
            EventAggregator = eventAggregator;

            ClearFiltersCommand = new DelegateCommand(ClearFilters, () => HasActiveFilters);
            DeletePresetCommand = new DelegateCommand(DeleteSelectedPreset, () => _viewPreferenceService != null && SelectedSavedFilter != NoPreset);

            RefreshPresets();
            SubscribeToEvent<FilterPresetsChangedEvent>(_ => RefreshPresets());
        }

        /// <summary>A saved filter preset in the preset box.</summary>
        public class FilterPresetItem
        {
            public FilterPresetItem(string name)
            {
                Name = name;
            }

            public string Name { get; }

            public override string ToString() => Name;
        }

        /// <summary>Raised when the filters change; the tree then filters again.</summary>
        public event EventHandler<FilterChangedEventArgs> FilterChanged;

        /// <summary>Raised when the grid's sort order is changed here.</summary>
        public event EventHandler<GridSortMode> SortModeChanged;

        public ProductFilterCriteria Criteria { get; } = new ProductFilterCriteria();

        public ProductType ProductType { get; set; }

        /// <summary>The tenant id (Intune) whose product flags the index reads; null elsewhere.</summary>
        public string EnvironmentId { get; set; }

        public bool AllowMultipleConfigurations { get; set; }

        public bool SupportsSorting { get; set; }

        /// <summary>The index that the filters are tested against; null until the vendors are set.</summary>
        public ProductFilterIndex FilterIndex { get; private set; }

        /// <summary>The product ids currently checked in the tree.</summary>
        public Func<HashSet<Guid>> LiveEnabledProductIdsProvider { get; set; }

        /// <summary>A product's effective options, with the edits not yet saved.</summary>
        public Func<Guid, RightClickOptions> LiveRightClickOptionsProvider { get; set; }

        /// <summary>One configuration's options (group product id, configuration product id).</summary>
        public Func<Guid, Guid, RightClickOptions> LiveConfigurationRightClickOptionsProvider { get; set; }

        public bool HasActiveFilters => Criteria.HasAnyActive;

        /// <summary>Whether the result depends on what is checked (the enabled filter).</summary>
        public bool HasSelectionDependentFilters => Criteria.ByEnabled.HasValue;

        public ObservableCollection<FilterPresetItem> FilterPresets { get; } = new ObservableCollection<FilterPresetItem>();

        public ICommand ClearFiltersCommand { get; }
        public ICommand DeletePresetCommand { get; }

        /// <summary>
        /// One tri-state filter by its name (as in <see cref="ProductFilterCriteria.Capture"/>), for the
        /// pane's check boxes; setting it filters the tree again.
        /// </summary>
        public bool? this[string criterion]
        {
            get
            {
                IReadOnlyDictionary<string, string> values = Criteria.Capture(ProductType.ToString());
                return values.TryGetValue(criterion, out string text) && bool.TryParse(text, out bool value) ? value : (bool?)null;
            }
            set
            {
                var values = Criteria.Capture(ProductType.ToString()).ToDictionary(p => p.Key, p => p.Value);
                values[criterion] = value?.ToString() ?? string.Empty;
                Criteria.Apply(values);
                OnCriteriaChanged(criterion == nameof(ProductFilterCriteria.ByEnabled));
            }
        }

        public GridSortMode SortMode
        {
            get => _sortMode;
            set
            {
                if (SetProperty(ref _sortMode, value))
                {
                    SortModeChanged?.Invoke(this, value);
                }
            }
        }

        /// <summary>Choosing a preset applies its filters; the placeholder changes nothing.</summary>
        public string SelectedSavedFilter
        {
            get => _selectedSavedFilter;
            set
            {
                if (!SetProperty(ref _selectedSavedFilter, string.IsNullOrEmpty(value) ? NoPreset : value))
                {
                    return;
                }

                UpdateCommandStates(DeletePresetCommand);
                if (_selectedSavedFilter != NoPreset && _viewPreferenceService != null)
                {
                    IReadOnlyDictionary<string, string> values = _viewPreferenceService.LoadFilterPreset(_selectedSavedFilter);
                    if (values != null)
                    {
                        Criteria.Apply(values);
                        Criteria.StripInapplicableFilters(ProductType, AllowMultipleConfigurations);
                        OnCriteriaChanged(false);
                    }
                }
            }
        }

        /// <summary>
        /// Sets the tree's vendors and builds the index again; resetState clears the filter
        /// criteria and the chosen preset first.
        /// </summary>
        public void SetVendors(IList<Vendor> vendors, bool emitRefresh = false, bool resetState = false)
        {
            _vendors = vendors ?? new List<Vendor>();
            if (resetState)
            {
                Criteria.Clear();
                _selectedSavedFilter = NoPreset;
                RaisePropertyChanged(nameof(SelectedSavedFilter));
            }
            RebuildFilterIndexFromLiveState();
            if (emitRefresh)
            {
                FilterChanged?.Invoke(this, new FilterChangedEventArgs(false));
            }
        }

        /// <summary>
        /// Builds the index from the vendors and the live selection, options and product flags, so
        /// that unsaved edits are filtered as they are shown.
        /// </summary>
        public void RebuildFilterIndexFromLiveState()
        {
            HashSet<Guid> enabled = LiveEnabledProductIdsProvider?.Invoke() ?? new HashSet<Guid>();
            Guid? tenant = Guid.TryParse(EnvironmentId, out Guid tenantId) ? tenantId : (Guid?)null;
            try
            {
                FilterIndex = new ProductFilterIndexBuilder().Build(_vendors, enabled, _coreSettingsService, ProductType, tenant,
                    LiveRightClickOptionsProvider, AllowMultipleConfigurations, LiveConfigurationRightClickOptionsProvider);
            }
            catch (Exception ex)
            {
                // Without an index nothing is filtered out.
                _uiLogger?.LogException("Building the product filter index", ex);
                FilterIndex = null;
            }
        }

        /// <summary>
        /// Whether the product passes every active filter. Without filters or an index every product
        /// passes. "Enabled: no" also matches a product with an unchecked configuration.
        /// </summary>
        public bool ProductMatchesFiltersIndexed(Guid productId)
        {
            ProductFilterIndex index = FilterIndex;
            if (index == null || !Criteria.HasAnyActive)
            {
                return true;
            }

            bool? byEnabled = Criteria.ByEnabled;
            if (byEnabled == true && !index.IsEnabled(productId))
            {
                return false;
            }

            if (byEnabled == false && index.IsEnabled(productId) && !index.HasDisabled(productId))
            {
                return false;
            }

            return MatchesIndexedFacts(index, productId);
        }

        /// <summary>
        /// Whether one configuration row of a product passes the active filters. The enabled filter
        /// looks at the row's own check state; the other facts are indexed per product, so a row
        /// passes them when its product does. Without filters or an index every row passes.
        /// </summary>
        public bool ConfigurationMatchesFilters(Product product, ProductConfiguration configuration, bool selected)
        {
            ProductFilterIndex index = FilterIndex;
            if (index == null || !Criteria.HasAnyActive || product?.ProductId == null)
            {
                return true;
            }

            bool? byEnabled = Criteria.ByEnabled;
            if (byEnabled.HasValue && selected != byEnabled.Value)
            {
                return false;
            }

            return MatchesIndexedFacts(index, product.ProductId.Value);
        }

        private bool MatchesIndexedFacts(ProductFilterIndex index, Guid productId)
        {
            foreach (var filter in Filters)
            {
                bool? wanted = filter.Criterion(Criteria);
                if (wanted.HasValue && filter.Fact(index, productId) != wanted.Value)
                {
                    return false;
                }
            }

            return Criteria.SelectedLanguages.Count == 0 || index.MatchesLanguage(productId, Criteria.SelectedLanguages.ToList());
        }

        private void OnCriteriaChanged(bool selectionDependent)
        {
            RaisePropertyChanged("Item[]");
            RaisePropertyChanged(nameof(HasActiveFilters));
            RaisePropertyChanged(nameof(HasSelectionDependentFilters));
            UpdateCommandStates(ClearFiltersCommand);
            FilterChanged?.Invoke(this, new FilterChangedEventArgs(false, selectionDependent || HasSelectionDependentFilters, Criteria.HasFlagDependentActive));
        }

        private void ClearFilters()
        {
            Criteria.Clear();
            _selectedSavedFilter = NoPreset;
            RaisePropertyChanged(nameof(SelectedSavedFilter));
            OnCriteriaChanged(false);
        }

        private void RefreshPresets()
        {
            FilterPresets.Clear();
            FilterPresets.Add(new FilterPresetItem(NoPreset));
            foreach (string name in _viewPreferenceService?.GetSavedFilterNames() ?? Array.Empty<string>())
            {
                FilterPresets.Add(new FilterPresetItem(name));
            }
        }

        private void DeleteSelectedPreset()
        {
            _viewPreferenceService.DeleteFilterPreset(SelectedSavedFilter);
            SelectedSavedFilter = NoPreset;
        }
    }
}
