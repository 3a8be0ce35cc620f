/*
 * Backs a scan tab that edits connection and auto-publishing settings for a ConfigMgr or WSUS
 * target, queries device counts for a list of managed applications, filters the results and
 * exports them to CSV. The Settings and Filter wrappers both feed Wrapper_PropertyChanged, which
 * dispatches by property name to SQL validation, auto-publishing validation, the change-tracking
 * hash, result invalidation or a view refresh. SQL validation stays silent until
 * SetSqlValidationActive(true) is called, and it is re-run when feature visibility events arrive
 * or the connection method changes. The query and collection-picker actions first call
 * SaveIfNeeded, which compares the edited connection fields with the stored core settings and may
 * save them before continuing. Counts come from the SQL repository when InteractiveScan is on and
 * from the ConfigMgr service otherwise.
 */
using CalteVan.Wrapper;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View;
using CalteVan.ViewModel.Settings.Tabs;

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.ConstrainedExecution;
using System.Threading.Tasks;
using System.Windows.Input;
using System.Xaml.Schema;

using RallaTix_CsvFactory;
using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.Services;
using velveren.Logger.Extensions;
using static TorriLor.StringExtension;
namespace CalteVan.ViewModel.ConfigMgr;

public class ConfigMgrBaseScanTabViewModel : ScanTabViewModelBase
{
    /// <summary>
    /// Category name shared by both threshold rules, and the category whose messages feed
    /// ValidationErrorSummary and AutoPublishingValidationErrors.
    /// </summary>
    private const string AutoPublishingValidationCategory = "Auto-Publishing Rules";

    private readonly IConfigMgrService _configMgrService;
    private readonly ConfigMgrSqlDbRepository _configMgrSqlDbRepository;
    private readonly ICoreSettingsService _coreSettingsService;
    private readonly ISubFormFactory _subFormFactory;
    /// <summary>
    /// Chooses the log and CSV prefixes set in the constructor: ScanTabTarget.ConfigMgr gives the
    /// ConfigMgr prefixes, and any other target gives the WSUS ones.
    /// </summary>
    private readonly ScanTabTarget _target;
    /// <summary>
    /// Set only when no shared settings wrapper is passed to the constructor; otherwise it stays
    /// null, and the constructor reads the core settings again for the feature flags.
    /// </summary>
    private readonly CoreSettings? _coreSettings;
    private readonly string _logPrefix;
    private readonly string _csvPrefix;

    /// <summary>
    /// Selects the data source for queries and dialogs: true uses the SQL repository, false uses
    /// the ConfigMgr service.
    /// </summary>
    private bool _interactiveScan;
    /// <summary>
    /// Model list last given to SetItems, never null because SetItems swaps null for an empty list.
    /// The query zeroes and sends this list, while results are written back through Items.
    /// </summary>
    private List<ManagedApp> _currentManagedApps = new List<ManagedApp>();
    /// <summary>
    /// Starts false, so no SQL configuration errors are raised until SetSqlValidationActive(true)
    /// is called.
    /// </summary>
    private bool _isSqlValidationActive;
    /// <summary>
    /// These two flags mirror the feature switches from core settings at construction, are then
    /// updated by UpdateTabVisibilityEvent, and are read by ValidateSqlConfiguration.
    /// </summary>
    private bool _sccmFeatureDisabled;
    private bool _wsusFeatureDisabled;

    public ConfigMgrBaseScanTabViewModel(
        ScanTabTarget target,
        ICoreSettingsService coreSettingsService,
        IConfigMgrService configMgrService,
        ConfigMgrSqlDbRepository configMgrSqlDbRepository,
        ISubFormFactory subFormFactory,
        IEventAggregator eventAggregator,
        IValidationService? validationService = null,
        IMessageDialogService? messageDialogService = null,
        DbScanSettingWrapper? sharedSettings = null,
        ILoggerFactory? loggerFactory = null) : base(eventAggregator, loggerFactory)
    {
        _target = target;
        _logPrefix = target == ScanTabTarget.ConfigMgr ? "ConfigMgrScanTab" : "WsusScanTab";
        _csvPrefix = target == ScanTabTarget.ConfigMgr ? "RallaTix-ConfigMgrScan" : "RallaTix-WsusScan";
        _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
        _configMgrService = configMgrService ?? throw new ArgumentNullException(nameof(configMgrService));
        _configMgrSqlDbRepository = configMgrSqlDbRepository ?? throw new ArgumentNullException(nameof(configMgrSqlDbRepository));
        _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
        ValidationService = validationService;
        MessageDialogService = messageDialogService;
        // Use the shared settings wrapper when one is passed in; otherwise build
        // a standalone wrapper around a copy of the stored core settings.
        if (sharedSettings is not null)
        {
            Settings = sharedSettings;
        }
        else
        {
            _coreSettings = _coreSettingsService.GetCoreSettings();
            var tempSettings = CreateTempSettings(_coreSettings);
            Settings = new DbScanSettingWrapper(tempSettings);
        }

        // Initialize dirty tracking subscription
        Settings.PropertyChanged += Wrapper_PropertyChanged;
        // Filter changes go to the same handler as settings changes; their property names fall
        // into the last group of cases there.
        Filter = new ManagedAppFilterWrapper(new ManagedAppFilter());
        Filter.PropertyChanged += Wrapper_PropertyChanged;

        // Selecting a collection needs an idle tab and a valid database configuration, while
        // clearing one needs only a non-blank DeviceCollection.
        SelectCollectionCommand = new DelegateCommand(OnSelectCollectionExecute, CanExecuteWithValidSettings);
        ClearCollectionCommand = new DelegateCommand(
            () => Settings.DeviceCollection = string.Empty,
            () => !string.IsNullOrWhiteSpace(Settings.DeviceCollection));
        // CanExecuteQuery checks IsLoading, which OnQueryExecuteAsync sets for the duration of the
        // search.
        QueryCommand = new DelegateCommand(async () => await OnQueryExecuteAsync(), CanExecuteQuery);
        ShowDevicesWithAppCommand = new DelegateCommand<ManagedAppWrapper>(
            app => ShowDevicesWithApp(app),
            app => DatabaseInfoPopulated());
        // Export is offered only after a query has completed and there is at least one item.
        ExportToCsvCommand = new DelegateCommand(OnExportToCsvExecute, () => HasQueried && Items.Any());
        ClearFilterCommand = new DelegateCommand(ClearFilterExecute);
        // When a shared wrapper was used, _coreSettings is null, and the stored settings are read
        // here only for the two feature flags.
        var coreSettings = _coreSettings ?? _coreSettingsService.GetCoreSettings();
        _sccmFeatureDisabled = coreSettings.DisableSccmFeature;
        _wsusFeatureDisabled = coreSettings.DisableWsusFeature;

        // Feature visibility events keep the two disabled flags current and re-run SQL validation.
        eventAggregator.Subscribe<UpdateTabVisibilityEvent>(OnFeatureVisibilityChanged);

        // Both validations run first, and InitializeSettingsHash comes last, so the starting
        // values become the change-tracking baseline.
        ValidateAutoPublishingRules();
        ValidateSqlConfiguration();
        InitializeSettingsHash();
    }

    public override string DisplayName => "Scan ConfigMgr";

    /// <summary>
    /// Covers only the auto-publishing threshold rules: an enabled rule whose threshold is 0 or
    /// negative. For example, AutoEnrollUpdatesBasedOnSCCM = true with AutoEnrollUpdatesThreshold =
    /// 0 gives true. SQL configuration errors are reported through
    /// HasSqlConfigurationValidationErrors.
    /// </summary>
    public override bool HasErrors => (Settings.AutoEnrollUpdatesBasedOnSCCM && Settings.AutoEnrollUpdatesThreshold <= 0)
                                       || (Settings.AutoEnrollApplicationsBasedOnSCCM && Settings.AutoEnrollApplicationsThreshold <= 0);

    /// <summary>
    /// Summarizes only the auto-publishing category; when HasErrors is false, the fixed text is
    /// returned without reading stored errors.
    /// </summary>
    public override string ValidationErrorSummary => HasErrors ? GetValidationErrorsByCategory(AutoPublishingValidationCategory) : "No validation errors";

    public bool HasAutoPublishingValidationErrors => HasErrors;

    public string AutoPublishingValidationErrors => GetValidationErrorsByCategory(AutoPublishingValidationCategory);

    public ICommand QueryCommand { get; }

    public ICommand SelectCollectionCommand { get; }

    public ICommand ClearCollectionCommand { get; }

    public ICommand ShowDevicesWithAppCommand { get; }

    public ICommand ExportToCsvCommand { get; }

    public ICommand ClearFilterCommand { get; }

    public DbScanSettingWrapper Settings { get; private set; }

    public ManagedAppFilterWrapper Filter { get; }

    public ManagedAppWrapper? SelectedItem { get; set; }

    public bool InteractiveScan
    {
        get => _interactiveScan;
        set => SetProperty(ref _interactiveScan, value);
    }

    /// <summary>
    /// Read from the current connection method. Setting false does nothing, so switching away
    /// happens only when UseSqlAuthentication is set to true, and the same holds the other way
    /// round.
    /// </summary>
    public bool UseWindowsServiceAccount
    {
        get => Settings.ScanSccmConnectionMethod == ScanSccmAuthMethod.CurrentUser;
        set { if (value) SetConnectionMethod(ScanSccmAuthMethod.CurrentUser); }
    }

    public bool UseSqlAuthentication
    {
        get => Settings.ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser;
        set { if (value) SetConnectionMethod(ScanSccmAuthMethod.SqlUser); }
    }

    /// <summary>
    /// Turns SQL validation on or off and re-runs it at once, so turning it off removes any SQL
    /// errors already recorded.
    /// </summary>
    public void SetSqlValidationActive(bool isActive)
    {
        _isSqlValidationActive = isActive;
        RefreshSqlConfigurationValidation();
        //re run the has errors property to make sure it is always up to date
        RaisePropertyChanged(nameof(HasErrors));
    }

    /// <summary>
    /// Filters the base error list by category text, which must match the category string passed in
    /// ValidateSqlConfiguration.
    /// </summary>
    public bool HasSqlConfigurationValidationErrors => _validationErrors.Any(e => e.Category == "SQL Configuration");

    public string SqlValildationErrors => GetValidationErrorsByCategory("SQL Configuration");

    protected override ScanTabTarget Target => _target;

    /// <summary>
    /// The same predicate filters the view and the filtered CSV export.
    /// </summary>
    protected override bool MatchesFilter(ManagedAppWrapper wrapper)
    {
        return ManagedAppFilter(wrapper);
    }

    /// <summary>
    /// Performs no data fetch; it only refreshes SQL validation and clears IsLoading.
    /// </summary>
    public override Task LoadAsync()
    {
        // Re-run SQL validation against the current settings before the next query.
        RefreshSqlConfigurationValidation();

        IsLoading = false;
        return Task.CompletedTask;
    }

    /// <summary>
    /// Re-runs SQL configuration validation and republishes the validation state.
    /// </summary>
    public void RefreshSqlConfigurationValidation()
    {
        ValidateSqlConfiguration();
        RepublishValidationState();
    }

    /// <summary>Raises the tab-level validation properties that summarize the SQL errors.</summary>
    private void RepublishValidationState()
    {
        RaisePropertyChanged(nameof(HasErrors));
        RaisePropertyChanged(nameof(ValidationErrorSummary));
    }

    /// <summary>
    /// Replaces the item list and rebuilds the language choices offered by the filter from the new
    /// models, treating null as an empty list.
    /// </summary>
    public void SetItems(List<ManagedApp> managedApps)
    {
        _currentManagedApps = managedApps ?? new List<ManagedApp>();
        base.SetItems(_currentManagedApps);

        Filter.SetLanguageOptions(_currentManagedApps.Select(a => a.Language));

        ((DelegateCommand)ExportToCsvCommand).RaiseCanExecuteChanged();
    }

    /// <summary>
    /// Besides the base handling, an IsSelected change re-evaluates the query, select-collection
    /// and show-devices commands.
    /// </summary>
    protected override void OnItemPropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        base.OnItemPropertyChanged(sender, e);
        if (e.PropertyName == nameof(ManagedAppWrapper.IsSelected))
        {
            RaiseCommandsCanExecuteChanged();
        }
    }

    /// <summary>
    /// Writes this tab's values into a caller-supplied settings object and ignores null; it copies
    /// the same eleven fields that CreateTempSettings reads.
    /// </summary>
    public override void SetSettings(AlroRex.Settings.CoreSettings settings)
    {
        if (settings == null) return;
        // Copy all settings including username and password into the given settings
        settings.ScanSccmServerName = Settings.ScanSccmServerName;
        settings.ScanSccmDatabaseName = Settings.ScanSccmDatabaseName;
        settings.ScanSccmConnectionMethod = Settings.ScanSccmConnectionMethod;
        settings.ScanSccmUsername = Settings.ScanSccmUsername;
        settings.ScanSccmPassword = Settings.ScanSccmPassword;
        settings.DeviceCollection = Settings.DeviceCollection;
        settings.AutoEnrollUpdatesBasedOnSCCM = Settings.AutoEnrollUpdatesBasedOnSCCM;
        settings.AutoEnrollUpdatesThreshold = Settings.AutoEnrollUpdatesThreshold;
        settings.AutoEnrollApplicationsBasedOnSCCM = Settings.AutoEnrollApplicationsBasedOnSCCM;
        settings.AutoEnrollApplicationsThreshold = Settings.AutoEnrollApplicationsThreshold;
        settings.AutoEnrollUnderThresholdAsMetadataOnly = Settings.AutoEnrollUnderThresholdAsMetadataOnly;
    }

    /// <summary>
    /// Makes the current values the new baseline, so later edits are measured against them.
    /// </summary>
    public override void ResetChangeTracking()
    {
        InitializeSettingsHash();
    }

    /// <summary>
    /// Only the WSUS updates and ConfigMgr applications tabs matter. A null event, an event for
    /// another tab, or a flag that already matches returns without revalidating. For example,
    /// IsVisible = false for WsusUpdates while _wsusFeatureDisabled is false sets the flag to true,
    /// logs, and re-runs SQL validation.
    /// </summary>
    private void OnFeatureVisibilityChanged(UpdateTabVisibilityEvent evt)
    {
        if (evt == null)
        {
            return;
        }

        var isDisabled = !evt.IsVisible;

        switch (evt.Tab)
        {
            case MainFormTab.WsusUpdates:
                if (isDisabled == _wsusFeatureDisabled)
                {
                    return;
                }

                _wsusFeatureDisabled = isDisabled;
                break;
            case MainFormTab.ConfigMgrApplications:
                if (isDisabled == _sccmFeatureDisabled)
                {
                    return;
                }

                _sccmFeatureDisabled = isDisabled;
                break;
            default:
                return;
        }

        _uiLogger?.LogDebug($"{_logPrefix}: {evt.Tab} feature {(isDisabled ? "disabled" : "enabled")}; re-evaluating SQL configuration validation.");

        RefreshSqlConfigurationValidation();
    }

    /// <summary>
    /// Server and database names are required when validation is active and either feature is
    /// enabled or SQL authentication is chosen. Username and password are required only when
    /// validation is active and SQL authentication is chosen. For example, with both features
    /// disabled and CurrentUser authentication, all four SQL errors are removed.
    /// </summary>
    private void ValidateSqlConfiguration()
    {
        var isFeatureEnabled = !_wsusFeatureDisabled || !_sccmFeatureDisabled;
        var usesSqlAuthentication = Settings.ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser;

        if (_isSqlValidationActive && (isFeatureEnabled || usesSqlAuthentication))
        {
            ValidateAndUpdateRequired(
                "SQL Configuration",
                "Server Name",
                nameof(DbScanSettingWrapper.ScanSccmServerName),
                "Server Name",
                Settings.ScanSccmServerName,
                ValidationSeverity.Error);

            ValidateAndUpdateRequired(
                "SQL Configuration",
                "Database Name",
                nameof(DbScanSettingWrapper.ScanSccmDatabaseName),
                "Database Name",
                Settings.ScanSccmDatabaseName,
                ValidationSeverity.Error);
        } else
        {
            // Each removed key is built from the same category, name and property name passed to
            // ValidateAndUpdateRequired above, joined by '|'.
            RemoveValidationError("SQL Configuration|Server Name|ScanSccmServerName");          
            RemoveValidationError("SQL Configuration|Database Name|ScanSccmDatabaseName");
        }
        
        if (_isSqlValidationActive && usesSqlAuthentication)
        {
            ValidateAndUpdateRequired(
                "SQL Configuration",
                "SQL Username",
                nameof(DbScanSettingWrapper.ScanSccmUsername),
                "SQL Username",
                Settings.ScanSccmUsername,
                ValidationSeverity.Error);

            ValidateAndUpdateRequired(
                "SQL Configuration",
                "SQL Password",
                nameof(DbScanSettingWrapper.ScanSccmPassword),
                "SQL Password",
                Settings.ScanSccmPassword,
                ValidationSeverity.Error);
        } else
        {
            RemoveValidationError("SQL Configuration|SQL Username|ScanSccmUsername");           
            RemoveValidationError("SQL Configuration|SQL Password|ScanSccmPassword");
        }

        // Command availability depends on HasSqlConfigurationValidationErrors through
        // DatabaseInfoPopulated, so the commands are re-evaluated after every run.
        RaisePropertyChanged(nameof(HasSqlConfigurationValidationErrors));
        RaisePropertyChanged(nameof(SqlValildationErrors));
        RaisePropertyChanged(nameof(HasAnyValidationErrors));
        RaiseCommandsCanExecuteChanged();
    }

    /// <summary>
    /// Each rule passes a message when it is enabled and its threshold is 0 or less, and null
    /// otherwise. For example, AutoEnrollApplicationsBasedOnSCCM = false with threshold -1 passes
    /// null.
    /// </summary>
    private void ValidateAutoPublishingRules()
    {
        ValidateAndUpdateError(AutoPublishingValidationCategory, "Updates", "AutoEnrollUpdatesThreshold", "Update device threshold", Settings.AutoEnrollUpdatesBasedOnSCCM && Settings.AutoEnrollUpdatesThreshold <= 0 ? "The update device threshold must be greater than 0." : null, ValidationSeverity.Error);
        ValidateAndUpdateError(AutoPublishingValidationCategory, "Applications", "AutoEnrollApplicationsThreshold", "Application device threshold", Settings.AutoEnrollApplicationsBasedOnSCCM && Settings.AutoEnrollApplicationsThreshold <= 0 ? "The application device threshold must be greater than 0." : null, ValidationSeverity.Error);

        RaisePropertyChanged(nameof(HasErrors));
        RaisePropertyChanged(nameof(ValidationErrorSummary));
        RaisePropertyChanged(nameof(HasAutoPublishingValidationErrors));
        RaisePropertyChanged(nameof(AutoPublishingValidationErrors));
    }

    /// <summary>
    /// Builds a fresh CoreSettings holding only the scan-related fields, so the wrapper is given an
    /// object separate from the one the service returned; fields not listed keep their defaults.
    /// </summary>
    private CoreSettings CreateTempSettings(CoreSettings settings)
    {
        return new CoreSettings
        {
            AutoEnrollApplicationsBasedOnSCCM = settings.AutoEnrollApplicationsBasedOnSCCM,
            AutoEnrollApplicationsThreshold = settings.AutoEnrollApplicationsThreshold,
            AutoEnrollUnderThresholdAsMetadataOnly = settings.AutoEnrollUnderThresholdAsMetadataOnly,
            AutoEnrollUpdatesBasedOnSCCM = settings.AutoEnrollUpdatesBasedOnSCCM,
            AutoEnrollUpdatesThreshold = settings.AutoEnrollUpdatesThreshold,
            DeviceCollection = settings.DeviceCollection,
            ScanSccmConnectionMethod = settings.ScanSccmConnectionMethod,
            ScanSccmDatabaseName = settings.ScanSccmDatabaseName,
            ScanSccmPassword = settings.ScanSccmPassword,
            ScanSccmServerName = settings.ScanSccmServerName,
            ScanSccmUsername = settings.ScanSccmUsername
        };
    }

    /// <summary>
    /// Commands that talk to the database need authentication configured on the wrapper and no SQL
    /// configuration errors.
    /// </summary>
    private bool DatabaseInfoPopulated() =>
        Settings.AuthConfigured && !HasSqlConfigurationValidationErrors;

    private bool CanExecuteWithValidSettings() => !IsLoading && DatabaseInfoPopulated();

    /// <summary>
    /// The query additionally requires the filter to be free of errors.
    /// </summary>
    private bool CanExecuteQuery() =>
        !IsLoading && DatabaseInfoPopulated() && !Filter.HasErrors;

    /// <summary>
    /// Query, select-collection and show-devices share DatabaseInfoPopulated, so they are refreshed
    /// together; clear, export and clear-filter are refreshed separately where their own conditions
    /// change.
    /// </summary>
    private void RaiseCommandsCanExecuteChanged()
    {
        ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();
        ((DelegateCommand)SelectCollectionCommand).RaiseCanExecuteChanged();
        ((DelegateCommand<ManagedAppWrapper>)ShowDevicesWithAppCommand).RaiseCanExecuteChanged();
    }

    private void ClearFilterExecute()
    {
        Filter.Reset();
    }

    /// <summary>
    /// With AppEnabledFilter on, every item passes; with it off, only unselected items pass. For
    /// example, AppEnabledFilter = false and IsSelected = true excludes the item.
    /// </summary>
    private bool FilterAlreadyEnabled(ManagedAppWrapper wrapper)
    {
        return Filter.AppEnabledFilter || (!Filter.AppEnabledFilter && !wrapper.IsSelected);
    }

    /// <summary>
    /// Compares the item count with the applied count filter, and an operator not listed lets every
    /// item through. For example, GreaterThanOrEqual with an applied value of 5 keeps an item whose
    /// Count is 5 and drops one with 4.
    /// </summary>
    private bool FilterProductCount(ManagedAppWrapper app)
    {
        switch (Filter.AppliedComparisonOperator)
        {
            case ComparisonOperator.EqualTo:
                return app.Count == Filter.AppliedAppCountFilter;
            case ComparisonOperator.NotEqualTo:
                return app.Count != Filter.AppliedAppCountFilter;
            case ComparisonOperator.GreaterThan:
                return app.Count > Filter.AppliedAppCountFilter;
            case ComparisonOperator.GreaterThanOrEqual:
                return app.Count >= Filter.AppliedAppCountFilter;
            case ComparisonOperator.LessThan:
                return app.Count < Filter.AppliedAppCountFilter;
            case ComparisonOperator.LessThanOrEqual:
                return app.Count <= Filter.AppliedAppCountFilter;
        }

        return true;
    }

    /// <summary>
    /// A blank name filter matches everything; otherwise a case-insensitive substring match
    /// applies, so "off" matches "Office".
    /// </summary>
    private bool FilterProductName(ManagedAppWrapper app)
    {
        return string.IsNullOrWhiteSpace(Filter.AppNameFilter) ||
               app.ApplicationName.Contains(Filter.AppNameFilter, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Same rule as the name filter, applied to the vendor name.
    /// </summary>
    private bool FilterProductVendor(ManagedAppWrapper app)
    {
        return string.IsNullOrWhiteSpace(Filter.AppVendorFilter) ||
               app.VendorName.Contains(Filter.AppVendorFilter, StringComparison.OrdinalIgnoreCase);
    }

    private bool FilterLanguage(ManagedAppWrapper app)
    {
        return Filter.MatchesLanguage(app.Language);
    }

    /// <summary>
    /// All five checks must pass for an item to stay visible or be included in a filtered export.
    /// </summary>
    private bool ManagedAppFilter(ManagedAppWrapper app)
    {
        return FilterAlreadyEnabled(app) && FilterProductName(app) &&
               FilterProductVendor(app) && FilterProductCount(app) &&
               FilterLanguage(app);
    }

    /// <summary>
    /// With applyFilter false, every item is exported regardless of the filter; each row keeps
    /// selection, name, vendor and count.
    /// </summary>
    private List<ExportedData> GetExportData(bool applyFilter)
    {
        // Filter the application data based on UI settings
        var filteredData = (applyFilter ? Items.Where(ManagedAppFilter) : Items).ToList();

        return filteredData.Select(app => new ExportedData
        {
            IsSelected = app.IsSelected,
            Product = app.ApplicationName,
            Vendor = app.VendorName,
            Count = app.Count
        }).ToList();
    }

    /// <summary>
    /// Yes exports the filtered items, No exports all of them, and Cancel stops before the file
    /// dialog opens.
    /// </summary>
    private void OnExportToCsvExecute()
    {
        var dialog = _subFormFactory.CreateMessageDialogView(
            "Only export products which match the filter?",
            "Export", MessageDialogButton.YesNoCancel, MessageDialogImage.Question,
            MessageDialogDefaultButton.Button1, null);

        var messageDialogViewModel = (MessageDialogViewModel)dialog.DataContext;
        messageDialogViewModel.YesButtonText = "_Export Currently Filtered";
        messageDialogViewModel.NoButtonText = "_Export All";

        dialog.ShowDialog();
        
        if (messageDialogViewModel.Result == MessageDialogResult.Cancel) return;

        var applyFilter = messageDialogViewModel.Result == MessageDialogResult.Yes;

        // FilterIndex is 1-based, so 2 preselects the CSV entry; the default name adds a local
        // timestamp to the target-specific prefix.
        var saveDialog = new Microsoft.Win32.SaveFileDialog
        {
            Filter = "All Files|*.*|CSV Files|*.csv",
            FilterIndex = 2,
            FileName = $"{_csvPrefix}-{DateTime.Now:yyyy-MM-dd_HH-mm-ss}.csv"
        };

        // ShowDialog returns a nullable bool, so only an explicit true writes the file.
        if (saveDialog.ShowDialog() == true)
        {
            CsvFactory.SaveCsvReport(saveDialog.FileName, GetExportData(applyFilter));
        }
    }

    /// <summary>
    /// Compares only the six connection fields against freshly loaded stored settings, so
    /// auto-publishing edits alone do not trigger the save prompt before a query.
    /// </summary>
    private bool QuerySettingsChanged()
    {
        var currentSettings = _coreSettingsService.GetCoreSettings();

        return Settings.ScanSccmServerName != currentSettings.ScanSccmServerName
               || Settings.ScanSccmDatabaseName != currentSettings.ScanSccmDatabaseName
               || Settings.DeviceCollection != currentSettings.DeviceCollection
               || Settings.ScanSccmConnectionMethod != currentSettings.ScanSccmConnectionMethod
               || Settings.ScanSccmUsername != currentSettings.ScanSccmUsername
               || Settings.ScanSccmPassword != currentSettings.ScanSccmPassword;
    }

    /// <summary>
    /// Combines eleven settings values with the 17/31 scheme: starting at 17, each field does hash
    /// = hash * 31 + field hash. If every field contributed 0, the result would be 17 * 31^11,
    /// which wraps around int in an unchecked context. Null strings hash as empty. String hash
    /// codes are randomized per process on this runtime, so the value is only comparable within one
    /// run.
    /// </summary>
    private int CalculateSettingsHash()
    {
        const int prime = 31;
        int hash = 17;

        hash = hash * prime + (Settings.ScanSccmServerName ?? string.Empty).GetHashCode();
        hash = hash * prime + (Settings.ScanSccmDatabaseName ?? string.Empty).GetHashCode();
        hash = hash * prime + (Settings.DeviceCollection ?? string.Empty).GetHashCode();
        hash = hash * prime + Settings.ScanSccmConnectionMethod.GetHashCode();
        hash = hash * prime + (Settings.ScanSccmUsername ?? string.Empty).GetHashCode();
        hash = hash * prime + (Settings.ScanSccmPassword ?? string.Empty).GetHashCode();
        hash = hash * prime + Settings.AutoEnrollUpdatesBasedOnSCCM.GetHashCode();
        hash = hash * prime + Settings.AutoEnrollUpdatesThreshold.GetHashCode();
        hash = hash * prime + Settings.AutoEnrollApplicationsBasedOnSCCM.GetHashCode();
        hash = hash * prime + Settings.AutoEnrollApplicationsThreshold.GetHashCode();
        hash = hash * prime + Settings.AutoEnrollUnderThresholdAsMetadataOnly.GetHashCode();

        return hash;
    }

    /// <summary>
    /// Records the current hash and then resets the base change tracking, making the present values
    /// the clean state; UpdateSettingsHash records the hash without that reset.
    /// </summary>
    private void InitializeSettingsHash()
    {
        var hash = CalculateSettingsHash();
        UpdateWrapperHash(hash);
        ResetWrapperChangeTracking();
    }

    private void UpdateSettingsHash()
    {
        var hash = CalculateSettingsHash();
        UpdateWrapperHash(hash);
    }

    /// <summary>
    /// Returns true when the caller may continue, meaning either nothing changed or the changes
    /// were saved. Any answer other than Yes, or a read-only session, returns false.
    /// </summary>
    private bool SaveIfNeeded()
    {
        if (!QuerySettingsChanged())
        {
            return true;
        }

        var dialogResult = MessageDialogService?.ShowQuestion("The SQL configuration has unsaved changes. Do you want to save them before querying?\n\nChoosing 'No' will cancel the operation.", "Unsaved Changes", MessageDialogButton.YesNo);

        // A missing dialog service yields null here, which counts the same as No.
        if (dialogResult != MessageDialogResult.Yes)
        {
            return false;
        }

        // Saving writes the configuration, so it is blocked in a read-only session.
        if (ReadOnlySessionGuard.BlockIfReadOnly(MessageDialogService, "save scan settings"))
        {
            return false;
        }

        // All eleven scan fields are written to the stored settings, including the auto-publishing
        // ones that QuerySettingsChanged does not compare.
        var coreSettings = _coreSettingsService.GetCoreSettings();
        coreSettings.ScanSccmServerName = Settings.ScanSccmServerName;
        coreSettings.ScanSccmDatabaseName = Settings.ScanSccmDatabaseName;
        coreSettings.ScanSccmConnectionMethod = Settings.ScanSccmConnectionMethod;
        coreSettings.ScanSccmUsername = Settings.ScanSccmUsername;
        coreSettings.ScanSccmPassword = Settings.ScanSccmPassword;
        coreSettings.DeviceCollection = Settings.DeviceCollection;
        coreSettings.AutoEnrollApplicationsBasedOnSCCM = Settings.AutoEnrollApplicationsBasedOnSCCM;
        coreSettings.AutoEnrollApplicationsThreshold = Settings.AutoEnrollApplicationsThreshold;
        coreSettings.AutoEnrollUnderThresholdAsMetadataOnly = Settings.AutoEnrollUnderThresholdAsMetadataOnly;
        coreSettings.AutoEnrollUpdatesBasedOnSCCM = Settings.AutoEnrollUpdatesBasedOnSCCM;
        coreSettings.AutoEnrollUpdatesThreshold = Settings.AutoEnrollUpdatesThreshold;

        _coreSettingsService.SaveCoreSettings(coreSettings);

        // The wrapper is reloaded from the stored values with the change handler detached, so the
        // reload does not clear DeviceCollection, invalidate results or revalidate as a server or
        // database edit would. The try/finally reattaches the handler even if LoadFrom throws.
        var savedDeviceCollection = Settings.DeviceCollection;
        var tempSettings = CreateTempSettings(_coreSettingsService.GetCoreSettings());
        Settings.PropertyChanged -= Wrapper_PropertyChanged;
        try
        {
            Settings.LoadFrom(tempSettings);
        }
        finally
        {
            Settings.PropertyChanged += Wrapper_PropertyChanged;
        }

        // If the reload left a different collection, the value kept just before is put back; this
        // assignment runs with the handler attached.
        if (Settings.DeviceCollection != savedDeviceCollection)
        {
            _uiLogger?.LogDebug($"SaveIfNeeded: DeviceCollection drift detected after LoadFrom (was '{savedDeviceCollection}', now '{Settings.DeviceCollection}'). Restoring saved value.");
            Settings.DeviceCollection = savedDeviceCollection;
        }

        // The saved values become the new change-tracking baseline.
        InitializeSettingsHash();
        return true;
    }

    /// <summary>
    /// Runs the save check, then the count-filter apply, then the search; returning early from
    /// either check leaves IsLoading untouched.
    /// </summary>
    private async Task OnQueryExecuteAsync()
    {
        if (!SaveIfNeeded())
        {
            return;
        }

        if (!Filter.ApplyCountFilter())
        {
            return;
        }

        // Setting IsLoading and refreshing can-execute disables the query command while the search
        // runs.
        IsLoading = true;
        ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();

        try
        {
            _uiLogger?.LogDebug($"{_logPrefix}: Querying using {(_interactiveScan ? "SQL DB" : "Service")}.");

            // Counts on the model list are zeroed before it is sent to the search.
            foreach (var app in _currentManagedApps)
            {
                app.Count = 0;
            }

            List<ManagedApp> searchedApps;
            if (_interactiveScan)
            {
                searchedApps = await _configMgrSqlDbRepository.SearchManagedApplicationsInConfigMgr(_currentManagedApps);
            }
            else
            {
                searchedApps = await _configMgrService.SearchManagedApplicationsInConfigMgr(_currentManagedApps);
            }

            // Results are keyed by application name ignoring case, and the first entry wins on
            // duplicates: "App" with 3 followed by "app" with 7 stores 3 under "App". Items with
            // no match get 0.
            var appCounts = searchedApps
                .GroupBy(a => a.ApplicationName, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.First().Count, StringComparer.OrdinalIgnoreCase);

            foreach (var appWrapper in Items)
            {
                appWrapper.Count = appCounts.TryGetValue(appWrapper.ApplicationName, out var count) ? count : 0;
            }

            MarkQueryComplete();
        }
        catch (ConfigApiException apiException)
        {
            // API and invalid-operation failures show their own message to the user, while any
            // other exception shows a generic text that points to the log.
            IsLoading = false;
            _uiLogger?.LogException($"{_logPrefix}: while querying ConfigMgr for managed applications", apiException);
            MessageDialogService?.ShowError($"An error occurred while querying managed applications: {apiException.Message}", "Scan query failed");
        }
        catch (InvalidOperationException ie)
        {
            IsLoading = false;
            _uiLogger?.LogException($"{_logPrefix}: while querying ConfigMgr for managed applications", ie);
            MessageDialogService?.ShowError($"An error occurred while querying managed applications: {ie.Message}", "Scan query failed");
        }
        catch (Exception ex)
        {
            IsLoading = false;
            _uiLogger?.LogException($"{_logPrefix}: while querying ConfigMgr for managed applications", ex);
            MessageDialogService?.ShowError("An error occurred while querying managed applications. Please review the log for more details.", "Scan query failed");
        }
        finally
        {
            // Always clears loading and refreshes query and export availability, whether the
            // search succeeded or threw.
            IsLoading = false;
            ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ExportToCsvCommand).RaiseCanExecuteChanged();
        }
    }

    /// <summary>
    /// Pending connection edits must be saved, or the picker does not open; the picker is created
    /// for the data source chosen by InteractiveScan.
    /// </summary>
    private void OnSelectCollectionExecute()
    {
        if (!SaveIfNeeded())
        {
            return;
        }

        PickerDialogView dialogView = _subFormFactory.CreateConfigMgrCollectionView(_interactiveScan).OwnedBy(this);

        if (dialogView.DataContext is ConfigMgrCollectionViewModel vm)
        {
                // Seed the picker with the current collection ID so it can pre-select the matching row.
                vm.CurrentCollectionId = Settings.DeviceCollection;

                // Only a confirmed dialog with a selected row changes DeviceCollection; cancelling
                // keeps the old value.
                if (dialogView.ShowDialog() == true && vm.SelectedDeviceCollection != null)
                {
                    Settings.DeviceCollection = vm.SelectedDeviceCollection.CollectionID;
                }
        }
    }

    /// <summary>
    /// A null app or a count of 0 or less shows nothing, since a lifted comparison with null is
    /// false. For example, Count = 0 returns, and Count = 2 opens the device list for that single
    /// app.
    /// </summary>
    private void ShowDevicesWithApp(ManagedAppWrapper? managedApp)
    {
        if (!(managedApp?.Count > 0))
        {
            return;
        }

        var dialogView = _subFormFactory.CreateConfigMgrManagedDeviceView(new List<ManagedApp> { managedApp.Model }, managedApp.ApplicationName, _interactiveScan).OwnedBy(this);
        dialogView.ShowDialog();
    }

    /// <summary>
    /// When the method is already set, no assignment happens, so validation is refreshed directly.
    /// Otherwise the assignment reaches Wrapper_PropertyChanged, which refreshes validation and
    /// both Use* properties.
    /// </summary>
    private void SetConnectionMethod(ScanSccmAuthMethod connectionMethod)
    {
        if (Settings.ScanSccmConnectionMethod == connectionMethod)
        {
            RefreshSqlConfigurationValidation();
            return;
        }

        Settings.ScanSccmConnectionMethod = connectionMethod;
    }

    /// <summary>
    /// Handles changes from both Settings and Filter by property name, and ignores names not
    /// listed.
    /// </summary>
    private void Wrapper_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        // If it's the HasErrors property, we need to handle it specially
        if (e.PropertyName == nameof(DbScanSettingWrapper.HasErrors))
        {
            RaiseCommandsCanExecuteChanged();
            return;
        }

        switch (e.PropertyName)
        {
            // A collection change affects only the clear command and the hash.
            case nameof(Settings.DeviceCollection):
                ((DelegateCommand)ClearCollectionCommand).RaiseCanExecuteChanged();
                UpdateSettingsHash();
                break;
            case nameof(Settings.ScanSccmDatabaseName):
            case nameof(Settings.ScanSccmServerName):
                // A server or database change clears the selected collection and drops the
                // previous query results before revalidating.
                Settings.DeviceCollection = null;
                InvalidateQueryResults();
                ((DelegateCommand)ExportToCsvCommand).RaiseCanExecuteChanged();
                ValidateSqlConfiguration();
                UpdateSettingsHash();
                break;
            case nameof(Settings.ScanSccmConnectionMethod):
                RaisePropertyChanged(nameof(UseWindowsServiceAccount));
                RaisePropertyChanged(nameof(UseSqlAuthentication));
                RefreshSqlConfigurationValidation();
                UpdateSettingsHash();
                break;
            case nameof(Settings.ScanSccmUsername):
            case nameof(Settings.ScanSccmPassword):
                ValidateSqlConfiguration();
                UpdateSettingsHash();
                break;
            // Any auto-publishing field change re-runs both threshold rules.
            case nameof(Settings.AutoEnrollUpdatesBasedOnSCCM):
            case nameof(Settings.AutoEnrollUpdatesThreshold):
            case nameof(Settings.AutoEnrollApplicationsBasedOnSCCM):
            case nameof(Settings.AutoEnrollApplicationsThreshold):
            case nameof(Settings.AutoEnrollUnderThresholdAsMetadataOnly):
                ValidateAutoPublishingRules();
                UpdateSettingsHash();
                break;
            // Filter edits refresh only the view and the clear-filter command and leave the
            // settings hash alone.
            case nameof(Filter.AppEnabledFilter):
            case nameof(Filter.AppNameFilter):
            case nameof(Filter.AppVendorFilter):
            case nameof(Filter.AppliedAppCountFilter):
            case nameof(Filter.AppliedComparisonOperator):
            case nameof(Filter.SelectedLanguages):
                // Filter changed, refresh the view
                RefreshView();
                ((DelegateCommand)ClearFilterCommand).RaiseCanExecuteChanged();
                break;
        }
    }
}
