using Microsoft.Win32;
using TelleNo.Helpers;
using RallaTix_CsvFactory;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using static PelbeFen.Enums;
using TorriLor;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.Wrapper;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel.Intune;

/// <summary>
/// ViewModel for the Intune Applications scan tab. Queries Intune for managed application
/// data and displays detected apps with device counts in a grid.
/// </summary>
public class IntuneScanTabViewModel : ScanTabViewModelBase
{
    #region Fields

    private bool _noTenantSelected;
    private bool _tenantNotConfigured;
    private readonly IIntuneClient _intuneClient;
    private readonly ISubFormFactory _subFormFactory;
    private readonly ICoreSettingsService? _coreSettingsService;
    private Func<List<ManagedApp>>? _managedAppsFactory;
    private Tenant? _currentTenant;
    private readonly ScanTabTarget _target;

    #endregion Fields

    #region Constructor

    /// <summary>
    /// Initializes a new instance of <see cref="IntuneScanTabViewModel"/>.
    /// </summary>
    /// <param name="intuneClient">Client used to query Intune for managed application data.</param>
    /// <param name="subFormFactory">Factory used to create sub-form windows.</param>
    /// <param name="eventAggregator">Event aggregator passed to the base scan tab.</param>
    /// <param name="target">Intune platform target for this tab (Applications or Updates).</param>
    /// <param name="loggerFactory">Factory used to obtain a logger instance.</param>
    /// <param name="coreSettingsService">Optional settings service used to persist per-tenant Intune query settings.</param>
    /// <exception cref="ArgumentNullException">
    /// Thrown when <paramref name="intuneClient"/> or <paramref name="subFormFactory"/> is null.
    /// </exception>
    public IntuneScanTabViewModel(IIntuneClient intuneClient,
                                  ISubFormFactory subFormFactory,
                                  IEventAggregator eventAggregator,
                                  ScanTabTarget target,
                                  ILoggerFactory? loggerFactory = null,
                                  ICoreSettingsService? coreSettingsService = null)
        : base(eventAggregator, loggerFactory)
    {
        _intuneClient = intuneClient ?? throw new ArgumentNullException(nameof(intuneClient));
        _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
        _coreSettingsService = coreSettingsService;
        _target = target;

        Filter = new ManagedAppFilterWrapper(new ManagedAppFilter());
        Filter.PropertyChanged += Wrapper_PropertyChanged;

        // QueryCanExecute depends on IsLoading, tenant state and filter errors, so every change to
        // those raises CanExecuteChanged explicitly.
        QueryCommand = new DelegateCommand(async () => await OnQueryExecute(), QueryCanExecute);
        ShowDevicesWithAppCommand = new DelegateCommand<ManagedAppWrapper>(async (ManagedAppWrapper app) => await ShowDevicesWithAppAsync(app));
        ExportToCsvCommand = new DelegateCommand(OnExportToCsvExecute, () => HasQueried && Items.Any());
        ClearFilterCommand = new DelegateCommand(ClearFilterExecute);

        // A new tab starts with the placeholder shown and Query disabled until SetTenant receives
        // a configured tenant.
        NoTenantSelected = true;
    }

    #endregion Constructor

    #region IScanTab

    /// <summary>
    /// Tab header label.
    /// </summary>
    public override string DisplayName => "Scan Intune";

    /// <summary>
    /// Command that queries Intune for managed application data.
    /// </summary>
    public ICommand QueryCommand { get; }

    /// <summary>
    /// Command that shows which devices have the selected app installed.
    /// </summary>
    public ICommand ShowDevicesWithAppCommand { get; }

    /// <summary>
    /// Command that exports the current grid data to a CSV file.
    /// </summary>
    public ICommand ExportToCsvCommand { get; }

    /// <summary>
    /// Command that resets the filter criteria to defaults.
    /// </summary>
    public ICommand ClearFilterCommand { get; }

    /// <summary>
    /// Wrapper exposing the filter criteria used to narrow the grid results.
    /// </summary>
    public ManagedAppFilterWrapper Filter { get; }

    /// <summary>
    /// Wrapper for the currently selected Intune tenant scan settings.
    /// </summary>
    public IntuneScanSettingWrapper? IntuneTenant { get; private set; }

    /// <summary>
    /// Currently selected row in the managed apps grid, or <see langword="null"/> when nothing is selected.
    /// </summary>
    public ManagedAppWrapper? SelectedItem { get; set; }

    /// <summary>
    /// <see langword="true"/> when no Intune tenant is selected. Displays the placeholder message instead of the query form.
    /// </summary>
    public bool NoTenantSelected
    {
        get => _noTenantSelected;
        private set
        {
            if (SetProperty(ref _noTenantSelected, value))
            {
                RaisePropertyChanged(nameof(ShowPlaceholder));
                RaisePropertyChanged(nameof(PlaceholderMessage));
            }
        }
    }

    /// <summary>
    /// <see langword="true"/> when a tenant is selected but its authentication settings are incomplete.
    /// Displays a configuration prompt instead of the query form.
    /// </summary>
    public bool TenantNotConfigured
    {
        get => _tenantNotConfigured;
        private set
        {
            if (SetProperty(ref _tenantNotConfigured, value))
            {
                RaisePropertyChanged(nameof(ShowPlaceholder));
                RaisePropertyChanged(nameof(PlaceholderMessage));
            }
        }
    }

    /// <summary>
    /// <see langword="true"/> when either the placeholder or not-configured message should be displayed.
    /// </summary>
    public bool ShowPlaceholder => NoTenantSelected || TenantNotConfigured;

    /// <summary>
    /// Message shown when no Intune tenant is selected and no scan data is available.
    /// Changes depending on whether a tenant is selected but not configured.
    /// </summary>
    public string PlaceholderMessage => TenantNotConfigured
        ? "The selected tenant is not fully configured. Configure and save its authentication settings before scanning."
        : "No Intune tenant selected. Select a tenant from the Intune Apps or Intune Updates tab first.";

    /// <summary>
    /// Scan tab target this tab represents.
    /// </summary>
    protected override ScanTabTarget Target => _target;

    /// <summary>
    /// Delegates to the private <see cref="ManagedAppFilter"/> predicate for display filtering.
    /// </summary>
    protected override bool MatchesFilter(ManagedAppWrapper wrapper) => ManagedAppFilter(wrapper);

    /// <summary>
    /// Refreshes the Export to CSV state when the selection changes.
    /// </summary>
    /// <param name="wrapper">The newly selected item.</param>
    protected override void OnSelectionChanged(ManagedAppWrapper wrapper)
    {
        ((DelegateCommand)ExportToCsvCommand).RaiseCanExecuteChanged();
    }

    /// <summary>
    /// Assigns the Intune tenant whose managed applications will be queried.
    /// </summary>
    /// <param name="tenant">The tenant to query, or <see langword="null"/> to clear the selection.</param>
    /// <param name="managedAppsFactory">
    /// Optional factory that produces freshly-computed managed application entries for this tab.
    /// Called on tenant selection and before each query to replace the items.
    /// </param>
    /// <param name="sharedSettings">
    /// Optional shared settings wrapper to use for query settings. When provided, this instance is used
    /// so updates stay in sync with other tabs; otherwise a new wrapper is created from a clone of the tenant.
    /// </param>
    public void SetTenant(Tenant? tenant, Func<List<ManagedApp>>? managedAppsFactory, IntuneScanSettingWrapper? sharedSettings = null)
    {
        // The handler is detached from the previous wrapper so that a replaced tenant no longer
        // drives hash updates. A shared wrapper would otherwise collect duplicate subscriptions.
        if (IntuneTenant != null)
            IntuneTenant.PropertyChanged -= Wrapper_PropertyChanged;

        // Store tenant and factory for lazy initialization
        _currentTenant = tenant;
        // A null factory becomes one that returns an empty list, so later calls never need a null
        // check.
        _managedAppsFactory = managedAppsFactory ?? (() => []);

        // A tenant whose authentication settings are missing counts as not configured, the same as
        // settings that fail IsProperlyConfigured.
        if (tenant == null || tenant.AuthenticationSettings?.IsProperlyConfigured() != true)
        {
            NoTenantSelected = tenant == null;
            TenantNotConfigured = tenant != null && tenant.AuthenticationSettings?.IsProperlyConfigured() != true;
            IntuneTenant = null;
            RaisePropertyChanged(nameof(IntuneTenant));
            // The grid is emptied so rows from a previous tenant are never shown under the
            // placeholder.
            SetItems([]);
            ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ExportToCsvCommand).RaiseCanExecuteChanged();
            return;
        }

        // A shared wrapper is used as given so edits stay in sync with other tabs. Otherwise a
        // clone is wrapped, so edits here do not change the caller's tenant object.
        IntuneTenant = sharedSettings ?? new IntuneScanSettingWrapper(tenant.Clone());
        IntuneTenant.PropertyChanged += Wrapper_PropertyChanged;
        RaisePropertyChanged(nameof(IntuneTenant));

        // Initialize hash for per-tenant settings tracking
        InitializeTenantSettingsHash();

        NoTenantSelected = false;
        TenantNotConfigured = false;
        ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();

        // Set items from factory on tenant selection for immediate availability
        SetItems(_managedAppsFactory());
        ((DelegateCommand)ExportToCsvCommand).RaiseCanExecuteChanged();
    }

    /// <summary>
    /// Scan tabs are populated via <see cref="SetTenant"/>; no additional load is required.
    /// </summary>
    public override async Task LoadAsync()
    {
        IsLoading = false;
    }

    #endregion IScanTab

    #region Command Handlers

    /// <summary>
    /// Returns <see langword="true"/> when the query command is allowed to execute.
    /// Disabled while loading, when no tenant is selected, or when filter validation fails.
    /// </summary>
    private bool QueryCanExecute() => !IsLoading && !NoTenantSelected && !TenantNotConfigured && !Filter.HasErrors;

    /// <summary>
    /// Resets the filter criteria to their defaults and clears any validation errors.
    /// </summary>
    private void ClearFilterExecute()
    {
        Filter.Reset();
    }

    #endregion Command Handlers

    #region Private Methods

    /// <summary>
    /// Computes a hash of per-tenant query settings for change detection.
    /// </summary>
    private int CalculateTenantSettingsHash()
    {
        // A hash of 0 stands for "no tenant", which keeps change tracking defined after the
        // selection is cleared.
        if (IntuneTenant == null)
            return 0;

        // This is a standard 17/31 rolling hash over the four query settings. A change to any one
        // of them almost always changes the result. Int overflow wraps silently because the code
        // runs unchecked.
        var hash = 17;
        hash = hash * 31 + IntuneTenant.AutoEnrollUpdatesBasedOnScan.GetHashCode();
        hash = hash * 31 + IntuneTenant.UpdateThresholdBasedOnScan.GetHashCode();
        hash = hash * 31 + IntuneTenant.AutoEnrollApplicationsBasedOnScan.GetHashCode();
        hash = hash * 31 + IntuneTenant.ApplicationThresholdBasedOnScan.GetHashCode();
        return hash;
    }

    /// <summary>
    /// Initializes settings change tracking and resets the wrapper's change counter.
    /// </summary>
    private void InitializeTenantSettingsHash()
    {
        // The baseline hash is set first, and then the change counter is reset, so the current
        // values are recorded as the unchanged state.
        var hash = CalculateTenantSettingsHash();
        UpdateWrapperHash(hash);
        ResetWrapperChangeTracking();
    }

    /// <summary>
    /// Updates the settings hash when per-tenant query settings change.
    /// </summary>
    private void UpdateTenantSettingsHash()
    {
        UpdateWrapperHash(CalculateTenantSettingsHash());
    }

    /// <summary>
    /// Returns <see langword="true"/> when the tenant's current query settings differ from what is stored in core settings.
    /// </summary>
    private bool QuerySettingsChanged()
    {
        if (_coreSettingsService == null || IntuneTenant == null || _currentTenant == null)
            return false;

        var settings = _coreSettingsService.GetCoreSettings();
        var saved = settings.IntuneTenants?.FirstOrDefault(t => t.Id == _currentTenant.Id);
        if (saved == null)
            return false;

        return IntuneTenant.AutoEnrollUpdatesBasedOnScan != saved.AutoEnrollUpdatesBasedOnScan
            || IntuneTenant.UpdateThresholdBasedOnScan != saved.UpdateThresholdBasedOnScan
            || IntuneTenant.AutoEnrollApplicationsBasedOnScan != saved.AutoEnrollApplicationsBasedOnScan
            || IntuneTenant.ApplicationThresholdBasedOnScan != saved.ApplicationThresholdBasedOnScan;
    }

    /// <summary>
    /// Persists current wrapper values to core settings and reloads the wrapper to keep in sync.
    /// Returns <see langword="true"/> to allow the query to proceed.
    /// </summary>
    private bool SaveIfNeeded()
    {
        // When there is no settings service, or nothing differs from the saved tenant, the query
        // proceeds without a prompt.
        if (!(_coreSettingsService is not null && QuerySettingsChanged()))
        {
            return true;
        }

        var result = MessageDialogService.ShowQuestion(
            "The Intune scan configuration has unsaved changes. Do you want to save them before querying?\n\nChoosing 'No' will cancel the operation.",
            "Unsaved Changes",
            MessageDialogButton.YesNo);
        // Any answer other than Yes cancels the query. The unsaved values stay in the wrapper and
        // are not discarded.
        if (result != MessageDialogResult.Yes)
        {
            return false;
        }

        var settings = _coreSettingsService.GetCoreSettings();
        var model = settings.IntuneTenants?.FirstOrDefault(t => t.Id == _currentTenant!.Id);
        if (model != null)
        {
            model.AutoEnrollUpdatesBasedOnScan = IntuneTenant!.AutoEnrollUpdatesBasedOnScan;
            model.UpdateThresholdBasedOnScan = IntuneTenant.UpdateThresholdBasedOnScan;
            model.AutoEnrollApplicationsBasedOnScan = IntuneTenant.AutoEnrollApplicationsBasedOnScan;
            model.ApplicationThresholdBasedOnScan = IntuneTenant.ApplicationThresholdBasedOnScan;
            _coreSettingsService.SaveCoreSettings(settings);
        }

        // The settings are read back after saving so the wrapper holds the persisted values, and
        // not only the values it sent.
        var reloaded = _coreSettingsService.GetCoreSettings();
        var reloadedModel = reloaded.IntuneTenants?.FirstOrDefault(t => t.Id == _currentTenant!.Id);
        if (reloadedModel != null)
        {
            // The handler is detached while loading so that LoadFrom does not raise settings-hash
            // updates for every property. It is reattached in finally, even if LoadFrom throws.
            IntuneTenant!.PropertyChanged -= Wrapper_PropertyChanged;
            try
            {
                IntuneTenant.LoadFrom(reloadedModel);
            }
            finally
            {
                IntuneTenant.PropertyChanged += Wrapper_PropertyChanged;
            }
        }

        // The baseline is reset after the save so that the saved values count as unchanged.
        InitializeTenantSettingsHash();
        return true;
    }

    /// <summary>
    /// Copies the selected tenant's query settings into <paramref name="settings"/>.
    /// </summary>
    /// <param name="settings">The settings to update.</param>
    public override void SetSettings(CoreSettings settings)
    {
        if (settings == null || IntuneTenant == null || _currentTenant == null)
            return;

        // Apply to Intune tenants if available
        if (settings.IntuneTenants != null)
        {
            var model = settings.IntuneTenants.FirstOrDefault(t => t.Id == _currentTenant.Id);
            if (model != null)
            {
                model.AutoEnrollUpdatesBasedOnScan = IntuneTenant.AutoEnrollUpdatesBasedOnScan;
                model.UpdateThresholdBasedOnScan = IntuneTenant.UpdateThresholdBasedOnScan;
                model.AutoEnrollApplicationsBasedOnScan = IntuneTenant.AutoEnrollApplicationsBasedOnScan;
                model.ApplicationThresholdBasedOnScan = IntuneTenant.ApplicationThresholdBasedOnScan;
            }
        }
    }

    /// <summary>
    /// Re-establishes the settings hash baseline after the caller has read the wrapper's current values.
    /// </summary>
    public override void ResetChangeTracking()
    {
        InitializeTenantSettingsHash();
    }

    /// <summary>
    /// Returns <see langword="true"/> when the wrapper passes the "already enabled" filter.
    /// When the filter is disabled (default) already-enabled items are hidden.
    /// </summary>
    private bool FilterAlreadyEnabled(ManagedAppWrapper wrapper) =>
        Filter.AppEnabledFilter ||
            (!Filter.AppEnabledFilter && !wrapper.IsSelected);

    /// <summary>
    /// Returns <see langword="true"/> when the wrapper passes the device count filter using the applied comparison operator and threshold.
    /// </summary>
    private bool FilterProductCount(ManagedAppWrapper app)
    {
        // The threshold and operator come from the applied filter values and not the values being
        // edited, so the grid keeps matching the last applied criteria.
        var threshold = Filter.AppliedAppCountFilter;
        return Filter.AppliedComparisonOperator switch
        {
            ComparisonOperator.EqualTo => app.Count == threshold,
            ComparisonOperator.NotEqualTo => app.Count != threshold,
            ComparisonOperator.GreaterThan => app.Count > threshold,
            ComparisonOperator.GreaterThanOrEqual => app.Count >= threshold,
            ComparisonOperator.LessThan => app.Count < threshold,
            ComparisonOperator.LessThanOrEqual => app.Count <= threshold,
            _ => true,
        };
    }

    /// <summary>
    /// Returns <see langword="true"/> when the wrapper's application name matches the applied name filter, or when no name filter is set.
    /// </summary>
    private bool FilterProductName(ManagedAppWrapper app) =>
        string.IsNullOrWhiteSpace(Filter.AppNameFilter) ||
            app.ApplicationName.Contains(Filter.AppNameFilter, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Returns <see langword="true"/> when the wrapper's vendor name matches the applied vendor filter, or when no vendor filter is set.
    /// </summary>
    private bool FilterProductVendor(ManagedAppWrapper app) =>
        string.IsNullOrWhiteSpace(Filter.AppVendorFilter) ||
            app.VendorName.Contains(Filter.AppVendorFilter, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Combines all individual filter predicates. Returns <see langword="true"/> when the wrapper satisfies every active filter.
    /// </summary>
    private bool ManagedAppFilter(ManagedAppWrapper app) =>
        FilterAlreadyEnabled(app) &&
            FilterProductName(app) &&
            FilterProductVendor(app) &&
            FilterProductCount(app);

    /// <summary>
    /// Builds a list of <see cref="ExportedData"/> rows from either the currently filtered view or the full dataset.
    /// </summary>
    /// <param name="applyFilter">
    /// <see langword="true"/> to export only rows currently visible in the grid (respects filter);
    /// <see langword="false"/> to export all items regardless of filter.
    /// </param>
    private List<ExportedData> GetExportData(bool applyFilter)
    {
        var exportCollection = new List<ExportedData>();

        // The filtered choice exports rows in the current view order, and the other choice exports
        // every item in collection order.
        var items = applyFilter
            ? [.. View.Cast<ManagedAppWrapper>()]
            : Items.ToList();

        foreach (var item in items)
        {
            exportCollection.Add(new ExportedData
            {
                IsSelected = item.IsSelected,
                Product = item.ApplicationName,
                Vendor = item.VendorName,
                Count = item.Count
            });
        }

        return exportCollection;
    }

    /// <summary>
    /// Prompts the user to choose between exporting filtered or all items, then writes the chosen data to a CSV file.
    /// </summary>
    private void OnExportToCsvExecute()
    {
        // First, create a sub-form window using the factory.
        var subform = _subFormFactory.CreateMessageDialogView(
            "Only export products which match the filter?", "Export", MessageDialogButton.YesNoCancel, MessageDialogImage.Question);
        var viewModel = (MessageDialogViewModel)subform.DataContext;
        viewModel.YesButtonText = "_Export Currently Filtered";
        viewModel.NoButtonText = "_Export All";
        subform.ShowDialog();

        // Cancel stops the export before the save dialog opens. Yes exports the filtered rows, and
        // No exports all rows.
        if (viewModel.Result == MessageDialogResult.Cancel)
            return;

        bool filtered = viewModel.Result == MessageDialogResult.Yes;

        // The file name includes a second-resolution local timestamp, for example
        // RallaTix-IntuneScanWizard-2024-01-31_14-05-09.csv, so that repeated exports get distinct
        // default names.
        var timeStamp = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss");
        var fileName = $"RallaTix-IntuneScanWizard-{timeStamp}.csv";

        var saveFileDialog = new SaveFileDialog
        {
            Filter = "All Files|*.*|CSV Files|*.csv",
            FilterIndex = 2,
            FileName = fileName,
        };

        if (saveFileDialog.ShowDialog() == true)
        {
            var exportData = GetExportData(filtered);
            CsvHelper.ExportToCsv(exportData, saveFileDialog.FileName);
        }
    }

    /// <summary>
    /// Executes the Intune query: validates the filter, rebuilds the items from the managed-apps catalog,
    /// calls <see cref="IIntuneClient.GetDetectedApps"/> against the selected tenant, and updates
    /// the grid with detected app rows showing device count and catalog context (vendor, enabled
    /// state) without mutating shared configuration data.
    /// </summary>
    private async Task OnQueryExecute()
    {
        if (_currentTenant == null)
        {
            return;
        }

        // A count filter that fails to apply stops the query before loading starts.
        if (!Filter.ApplyCountFilter())
        {
            return;
        }

        if (!SaveIfNeeded())
        {
            return;
        }

        // IsLoading is set before the try block, so the finally block always clears it and
        // re-enables the commands.
        IsLoading = true;

        try
        {
            ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();

            // Holding either Alt key requests a fresh report instead of the cached one
            bool useCachedQuery = !System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftAlt) && !System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightAlt);

            _uiLogger?.LogInformation($"IntuneScanTab: Requesting {(useCachedQuery ? "cached" : "fresh")} detected apps report.");

            // Lazy initialization: check if resources are ready
            if (_managedAppsFactory == null)
            {
                _uiLogger?.LogDebug($"IntuneScanTab[{_target}]: ManagedApps factory is null; cannot rebuild catalog-backed item list. Tenant may not have finished initializing.");
                throw new InvalidOperationException("Intune scan tab is not fully initialized: managed apps factory is null. Ensure Intune options are configured and a tenant has been selected.");
            }

            if (IntuneTenant?.Model == null)
            {
                _uiLogger?.LogDebug($"IntuneScanTab[{_target}]: IntuneTenant wrapper or model is null; cannot query Intune for detected apps.");
                throw new InvalidOperationException("Intune scan tab is not fully initialized: IntuneTenant is null. Ensure Intune options are configured and a tenant has been selected.");
            }

            // Rebuild the catalog-backed items before applying detection results
            SetItems(_managedAppsFactory());

            // Re-run query against latest settings and refresh inventory data.
            var managedApps = await _intuneClient.GetDetectedApps(IntuneTenant.Model.Id, useCachedQuery, TargetToProductType());

            // Several report rows can share a name that differs only by case, so they are grouped
            // case-insensitively and the first one is kept. ToDictionary would throw on a
            // duplicate key without this grouping.
            var detected = managedApps.GroupBy(a => a.ApplicationName, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase);

            foreach (var item in Items)
            {
                // Items with no match in the detection report are reset to 0, so counts from an
                // earlier query never carry over into this one.
                if (!string.IsNullOrEmpty(item.ApplicationName) && detected.TryGetValue(item.ApplicationName, out var entry))
                {
                    item.Count = entry.Count;
                    // A null DetectedApps from the report is stored as an empty list. This lets
                    // the drill-down fall-back test its Count without a null check.
                    item.Model.DetectedApps = entry.DetectedApps ?? [];
                }
                else
                {
                    item.Count = 0;
                }
            }
        }
        catch (Exception ex)
        {
            // Errors are logged and shown in a dialog instead of being rethrown, because this runs
            // from an async command delegate.
            _uiLogger?.LogException("IntuneScanTab: while querying Intune for managed application data.", ex);
            MessageDialogService.ShowError("An error occurred while querying Intune for managed application data. Please review the log for more details.", "Intune Managed Application Query Error", MessageDialogButton.OK);
        }
        finally
        {
            // The query is marked complete even after an error, which lets Export become available
            // once items exist.
            MarkQueryComplete();
            IsLoading = false;
            ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ExportToCsvCommand).RaiseCanExecuteChanged();
        }
    }

    /// <summary>
    /// Loads cached device-level app instances via <see cref="IIntuneClient.GetCachedDeviceInstancesAsync"/>
    /// and opens <see cref="ManagedDeviceView"/> with all <see cref="TordeNia.ApplicationDiscovery.DeviceAppInstance"/> rows for full drill-down detail,
    /// falling back to the detected app rows or the managed app itself.
    /// </summary>
    private async Task ShowDevicesWithAppAsync(ManagedAppWrapper managedApp)
    {
        // Apps with a count of zero or less, or with no tenant, open nothing. Count is 0 for any
        // item the last query did not detect.
        if (managedApp == null || managedApp.Count <= 0 || _currentTenant == null)
        {
            return;
        }

        IsLoading = true;
        ManagedDeviceView view;

        try
        {
            var deviceInstances = await _intuneClient.GetCachedDeviceInstancesAsync(
                _currentTenant.Id, managedApp.ApplicationName, TargetToProductType())
                .ConfigureAwait(true);

            if (deviceInstances is not null && deviceInstances.Count > 0)
            {
                // Deduplicate by (DeviceName, AppName, Version) for display
                var distinctInstances = new List<TordeNia.ApplicationDiscovery.DeviceAppInstance>();
                // Keys are compared case-insensitively, so rows whose device, app or version
                // differ only by case are shown once.
                var seenKeys = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (var inst in deviceInstances)
                {
                    // The null character separates the parts so that different splits cannot build
                    // the same key. For example, device "a b" with app "c" stays distinct from
                    // device "a" with app "b c".
                    var key = $"{inst.DeviceName}\0{inst.ApplicationName}\0{inst.ApplicationVersion}";
                    if (seenKeys.Add(key))
                    {
                        distinctInstances.Add(inst);
                    }
                }
                view = _subFormFactory.CreateIntuneManagedDeviceView(
                    _currentTenant.Id, managedApp.ApplicationName,
                    managedApps: null,
                    prepopulatedData: distinctInstances);
            }
            else if (managedApp.Model.DetectedApps is { Count: > 0 } detectedApps
                && detectedApps.All(d => d is AppInventoryRowDataItem a && !string.IsNullOrEmpty(a.deviceName)))
            {
                var fromRows = new List<TordeNia.ApplicationDiscovery.DeviceAppInstance>();
                var seenKeys = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                // The cast in this foreach cannot fail, because the All check above has already
                // confirmed the type of every element.
                foreach (AppInventoryRowDataItem d in detectedApps)
                {
                    var key = $"{d.deviceName}\0{d.ApplicationName}\0{d.ApplicationVersion}";
                    if (seenKeys.Add(key))
                    {
                        fromRows.Add(new TordeNia.ApplicationDiscovery.DeviceAppInstance
                        {
                            ApplicationName = d.ApplicationName,
                            DeviceName = d.deviceName,
                            ApplicationVersion = d.ApplicationVersion,
                            DiscoveryCrumb = string.Empty,
                        });
                    }
                }

                view = _subFormFactory.CreateIntuneManagedDeviceView(
                    _currentTenant.Id, managedApp.ApplicationName,
                    managedApps: null,
                    prepopulatedData: fromRows);
            }
            else
            {
                // With no device-level data, the dialog shows the managed app itself with all
                // versions.
                view = _subFormFactory.CreateIntuneManagedDeviceView(
                    _currentTenant.Id, managedApp.ApplicationName, [managedApp.Model]);
            }
        }
        catch (Exception ex)
        {
            _uiLogger?.LogException("IntuneScanTab: while loading device instances for drill-down.", ex);

            // If loading fails, the same whole-app view is still opened instead of an error, so
            // the drill-down always shows a dialog.
            view = _subFormFactory.CreateIntuneManagedDeviceView(
                _currentTenant.Id, managedApp.ApplicationName, [managedApp.Model]);
        }
        finally
        {
            IsLoading = false;
        }

        // The view is assigned on every path through the try and catch, so it is always set when
        // execution reaches this point.
        view.OwnedBy(this);
        view.ShowDialog();
    }

    /// <summary>
    /// Maps the Intune scan tab's fixed <see cref="ScanTabTarget"/> to the corresponding
    /// <see cref="ProductType"/> value used by the Intune backend API.
    /// </summary>
    /// <returns>
    /// <see cref="ProductType.IntuneUpdate"/> when the target is Intune Updates;
    /// otherwise <see cref="ProductType.IntuneApp"/>.
    /// </returns>
    private ProductType TargetToProductType()
    {
        return _target == ScanTabTarget.IntuneUpdates
            ? ProductType.IntuneUpdate
            : ProductType.IntuneApp;
    }

    /// <summary>
    /// Handles <see cref="ManagedAppFilterWrapper"/> and <see cref="IntuneScanSettingWrapper"/> property changes.
    /// Refreshes the view when a filter value changes, updates command state when validation errors change,
    /// and updates the settings hash when a per-tenant query setting changes.
    /// </summary>
    private void Wrapper_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        var name = e.PropertyName;

        switch (name)
        {
            case nameof(ManagedAppFilterWrapper.AppNameFilter):
            case nameof(ManagedAppFilterWrapper.AppVendorFilter):
            case nameof(ManagedAppFilterWrapper.AppEnabledFilter):
            case nameof(ManagedAppFilterWrapper.AppliedAppCountFilter):
            case nameof(ManagedAppFilterWrapper.AppliedComparisonOperator):
                // Changes to the edited filter values also refresh the view, although matching
                // uses only the applied count and operator.
                RefreshView();
                ((DelegateCommand)ClearFilterCommand).RaiseCanExecuteChanged();
                break;

            case nameof(Filter.HasErrors):
                ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();
                break;

            case nameof(IntuneScanSettingWrapper.AutoEnrollUpdatesBasedOnScan):
            case nameof(IntuneScanSettingWrapper.UpdateThresholdBasedOnScan):
            case nameof(IntuneScanSettingWrapper.AutoEnrollApplicationsBasedOnScan):
            case nameof(IntuneScanSettingWrapper.ApplicationThresholdBasedOnScan):
                // Only the hash is updated here, and unsaved differences are detected against the
                // stored settings when a query runs.
                UpdateTenantSettingsHash();
                break;
        }
    }

    #endregion Private Methods
}
