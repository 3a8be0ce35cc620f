/*
 * Runs a picker dialog that asks ConfigMgr which of a given list of managed applications it knows
 * about, then shows the results in a filterable list sorted by name and can export them to CSV or
 * open dialogs for device collections and devices. Scan and auto-enroll settings are edited on a
 * copy of the core settings, held in Settings. Property changes from both Settings and Filter go
 * to Wrapper_PropertyChanged, which revalidates the SQL fields, clears the device collection or
 * reapplies the filter. Before a query, a collection pick or OK, UserSavedIfNeeded compares the
 * copy with the stored settings and offers to save it.
 */
using Microsoft.Win32;
using AlroRex;
using AlroRex.Exceptions;
using AlroRex.Repositories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using RallaTix_CsvFactory;
using static PelbeFen.Enums;
using TorriLor;
using VellaRix;
using TordeNia;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Items holds the wrapped apps from the last query, and View is the filtered, sorted view over
    /// it.
    /// </summary>
    public class ConfigMgrManagedAppViewModel : PickerViewModelBase<ManagedAppWrapper>
    {
        private readonly IConfigMgrService _configMgrService;
        private readonly ConfigMgrSqlDbRepository _configMgrSqlDbRepository;
        /// <summary>
        /// The caller's app list, passed as the search input on every query and not changed here.
        /// </summary>
        private readonly List<ManagedApp> currentManagedApps;        
        private int _numberOfMatchedApps;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ISubFormFactory _subFormFactory;
        /// <summary>
        /// Read only in the constructor to seed tempSettings. SettingsChanged reloads stored values
        /// from the settings service instead of comparing against this field.
        /// </summary>
        private readonly CoreSettings _originalSettings;
        /// <summary>
        /// Editable copy behind Settings, so edits in the dialog don't reach stored settings until
        /// UserSavedIfNeeded writes them back. It is replaced by a fresh copy after each save.
        /// </summary>
        private CoreSettings tempSettings;
        /// <summary>
        /// When true, queries go to the SQL repository instead of the service, and the flag is also
        /// passed to the collection and device dialogs.
        /// </summary>
        private bool _interactiveScan;
        private ICollectionView _view;

        public ConfigMgrManagedAppViewModel(
            List<ManagedApp> configMgrManagedApps,
            CoreSettings coreSettings,
            IConfigMgrService configMgrService,
            ConfigMgrSqlDbRepository configMgrSqlDbRepository,
            ICoreSettingsService coreSettingsService,
            ISubFormFactory subFormFactory,
            IValidationService? validationService = null,
            IMessageDialogService? messageDialogService = null)
        {            
            _configMgrService = configMgrService;
            _configMgrSqlDbRepository = configMgrSqlDbRepository;
            _coreSettingsService = coreSettingsService;
            _subFormFactory = subFormFactory;

            // Falls back to the stored settings when the caller passes null.
            _originalSettings = coreSettings ?? _coreSettingsService.GetCoreSettings();

            // A copy is edited so that Cancel leaves the caller's settings object untouched.
            tempSettings = CreateTempSettings(_originalSettings);

            Settings = new DbScanSettingWrapper(tempSettings);
            // Settings and Filter share one handler, which tells their properties apart by name.
            Settings.PropertyChanged += Wrapper_PropertyChanged;

            Filter = new ManagedAppFilterWrapper(new ManagedAppFilter());
            Filter.PropertyChanged += Wrapper_PropertyChanged;
            currentManagedApps = configMgrManagedApps;

            ValidationService = validationService;
            MessageDialogService = messageDialogService;

            // Filter and sort are set on the default view of Items, so any control bound to Items
            // through that view shows only apps passing ManagedAppFilter, ordered by
            // ApplicationName.
            var view = CollectionViewSource.GetDefaultView(Items);
            view.Filter = ManagedAppFilter;
            view.SortDescriptions.Add(new SortDescription(nameof(ManagedAppWrapper.ApplicationName), ListSortDirection.Ascending));
            _view = view;

            // Choosing a collection and querying both need a populated, error-free SQL
            // configuration and no query in progress.
            SelectCollectionCommand = new DelegateCommand(OnSelectCollectionExecute, CanExecuteWithValidSettings);
            ClearCollectionCommand = new DelegateCommand(
                () => Settings.DeviceCollection = string.Empty,
                () => !string.IsNullOrWhiteSpace(Settings.DeviceCollection));            
            // Errors raised by the search itself are caught inside OnQueryExecuteAsync. The lambda
            // only awaits it.
            QueryCommand = new DelegateCommand(async () => await OnQueryExecuteAsync(), CanExecuteQuery);
            ShowDevicesWithAppCommand = new DelegateCommand<ManagedAppWrapper>(ShowDevicesWithApp);
            // Export becomes available once Items has at least one entry. OnQueryExecuteAsync
            // re-raises CanExecuteChanged after filling Items.
            ExportToCsvCommand = new DelegateCommand(OnExportToCsvExecute, () => Items.Any());
            ClearFilterCommand = new DelegateCommand(ClearFilterExecute);
            OkCommand = new DelegateCommand(OnOkExecute, CanExecuteOk);
            CancelCommand = new DelegateCommand(() => DialogResult = false);

            // Runs at construction so error flags and command states match the loaded settings
            // before any edit.
            ValidateSqlConfiguration();            
        }

        public bool InteractiveScan
        {
            get => _interactiveScan;
            set => SetProperty(ref _interactiveScan, value);
        }

        public override ICollectionView View => _view;
        public ICommand CancelCommand { get; }

        public ICommand ClearCollectionCommand { get; }
        
        public ICommand ClearFilterCommand { get; }

        public ICommand ExportToCsvCommand { get; }

        public ManagedAppFilterWrapper Filter { get; }
        
        public ICommand OkCommand { get; }
        
        public int NumberOfMatchedApps
        {
            get => _numberOfMatchedApps;
            set => SetProperty(ref _numberOfMatchedApps, value);
        }

        /// <summary>
        /// Not stored. Change notices are raised when an item's IsSelected changes and after each
        /// query.
        /// </summary>
        public int NumberOfSelectedApps => SelectedCount;

        public ICommand QueryCommand { get; }

        public ICommand SelectCollectionCommand { get; }
        
        public ManagedAppWrapper? SelectedItem { get; set; }

        public ICommand ShowDevicesWithAppCommand { get; }

        protected override void OnItemPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            base.OnItemPropertyChanged(sender, e);
            // Only selection changes affect the selected count, so other item property changes
            // raise nothing here.
            if (e.PropertyName == nameof(ManagedAppWrapper.IsSelected))
            {
                RaisePropertyChanged(nameof(NumberOfSelectedApps));
            }
        }
        public DbScanSettingWrapper Settings { get; private set; }

        // ConfigMgr SQL Configuration validation
        public bool HasSqlConfigurationValidationErrors =>        
            _validationErrors.Any(e => e.Category == "SQL Configuration");


        /// <summary>
        /// Text of all errors recorded under the "SQL Configuration" category, for display next to
        /// the SQL fields.
        /// </summary>
        public string SqlValildationErrors =>GetValidationErrorsByCategory("SQL Configuration");
        
        public bool HasAnyValidationErrors => _validationErrors.Count > 0;

        /// <summary>
        /// Server and database names are always required. Username and password are required only
        /// for SqlUser authentication. For any other method, their earlier errors are removed by
        /// key, so switching away from SqlUser doesn't leave the dialog blocked by stale errors.
        /// </summary>
        private void ValidateSqlConfiguration()
        {
            // Validate ScanSccmServerName
            ValidateAndUpdateRequired(
                "SQL Configuration",
                "Server Name",
                "ScanSccmServerName",
                "Server Name",
                Settings.ScanSccmServerName);

            // Validate ScanSccmDatabaseName
            ValidateAndUpdateRequired(
                "SQL Configuration",
                "Database Name",
                "ScanSccmDatabaseName",
                "Database Name",
                Settings.ScanSccmDatabaseName);

            // Validate SQL Username and Password (only in authentication mode)
            if (Settings.ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser)
            {
                ValidateAndUpdateRequired(
                    "SQL Configuration",
                    "SQL Username",
                    "ScanSccmUsername",
                    "SQL Username",
                    Settings.ScanSccmUsername);

                ValidateAndUpdateRequired(
                    "SQL Configuration",
                    "SQL Password",
                    "ScanSccmPassword",
                    "SQL Password",
                    Settings.ScanSccmPassword);
            }
            else
            {
                // Clear username and password errors when not in auth mode
                RemoveValidationError("SQL Configuration|SQL Username|ScanSccmUsername");
                RemoveValidationError("SQL Configuration|SQL Password|ScanSccmPassword");
            }

            // These are computed properties with no setters, so bindings learn of new errors only
            // through these explicit notices.
            RaisePropertyChanged(nameof(HasSqlConfigurationValidationErrors));
            RaisePropertyChanged(nameof(SqlValildationErrors));            
            RaisePropertyChanged(nameof(HasAnyValidationErrors));
            // Query, collection selection and OK all depend on
            // HasSqlConfigurationValidationErrors, so their enabled state is re-evaluated here.
            RaiseCommandsCanExecuteChanged();
        }

        /// <summary>
        /// Refresh re-runs ManagedAppFilter on the view. The match count is computed over Items
        /// with the same predicate, so the counter agrees with what the view shows.
        /// </summary>
        private void ApplyFilterExecute()
        {
            View?.Refresh();
            NumberOfMatchedApps = Items.Count(ManagedAppFilter);
        }

        private void ClearFilterExecute()
        {
            Filter.Reset();
            ApplyFilterExecute();
        }

        /// <summary>
        /// Copies only the eleven scan and auto-enroll fields. UserSavedIfNeeded writes these same
        /// fields onto freshly loaded settings, so other stored values are left as they were on
        /// save.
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
        /// True when the wrapper reports authentication as configured and no SQL configuration
        /// errors are recorded.
        /// </summary>
        private bool DatabaseInfoPopulated()
        {
            return Settings.AuthConfigured && !HasSqlConfigurationValidationErrors;
        }

        private bool CanExecuteWithValidSettings()
        {
            return !IsLoading && 
                DatabaseInfoPopulated();
        }

        private bool CanExecuteQuery()
        {            
            return !IsLoading && 
                DatabaseInfoPopulated();
        }

        /// <summary>
        /// &amp;&amp; binds tighter than ||, so OK is enabled either when no query is running and
        /// the database info is valid, or when server and database are both blank, even during a
        /// query.
        /// </summary>
        private bool CanExecuteOk()
        {
            return !IsLoading && DatabaseInfoPopulated()
                || (string.IsNullOrWhiteSpace(Settings.ScanSccmDatabaseName) && string.IsNullOrWhiteSpace(Settings.ScanSccmServerName));
        }

        /// <summary>
        /// Only the three commands that depend on validation are refreshed here. Clear collection,
        /// clear filter and export are refreshed where their own inputs change.
        /// </summary>
        private void RaiseCommandsCanExecuteChanged()
        {
            ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)SelectCollectionCommand).RaiseCanExecuteChanged();            
            ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
        }

        /// <summary>
        /// With AppEnabledFilter on, every app passes this check. With it off, only unselected apps
        /// pass. For example, a selected app is hidden while the flag is off.
        /// </summary>
        private bool FilterAlreadyEnabled(ManagedAppWrapper configMgrManagedAppWrapper)
        {
            return Filter.AppEnabledFilter || (!Filter.AppEnabledFilter && !configMgrManagedAppWrapper.IsSelected);
        }

        /// <summary>
        /// Compares the app's Count with AppCountFilter using the chosen operator. For example,
        /// Count 5 with GreaterThan and filter 3 gives true, and with LessThanOrEqual gives false.
        /// An operator not listed leaves filterResult false.
        /// </summary>
        private bool FilterProductCount(ManagedAppWrapper app)
        {
            var filterResult = false;
            switch (Filter.ComparisonOperator)
            {
                case ComparisonOperator.EqualTo:
                    filterResult = (app.Count == Filter.AppCountFilter);
                    break;
                case ComparisonOperator.NotEqualTo:
                    filterResult = (app.Count != Filter.AppCountFilter);
                    break;
                case ComparisonOperator.GreaterThan:
                    filterResult = (app.Count > Filter.AppCountFilter);
                    break;
                case ComparisonOperator.GreaterThanOrEqual:
                    filterResult = (app.Count >= Filter.AppCountFilter);
                    break;
                case ComparisonOperator.LessThan:
                    filterResult = (app.Count < Filter.AppCountFilter);
                    break;
                case ComparisonOperator.LessThanOrEqual:
                    filterResult = (app.Count <= Filter.AppCountFilter);
                    break;
            }
            return (string.IsNullOrWhiteSpace(Filter.AppCountFilter.ToString()) | filterResult);
        }

        /// <summary>
        /// Case-insensitive substring match, so "pad" matches "Notepad". A blank name filter lets
        /// every app through.
        /// </summary>
        private bool FilterProductName(ManagedAppWrapper app)
        {
            return (string.IsNullOrWhiteSpace(Filter.AppNameFilter) || (app.ApplicationName.Contains(Filter.AppNameFilter, StringComparison.OrdinalIgnoreCase)));
        }

        private bool FilterProductVendor(ManagedAppWrapper app)
        {
            // Same rule as the name filter, applied to VendorName.
            return (string.IsNullOrWhiteSpace(Filter.AppVendorFilter) || (app.VendorName.Contains(Filter.AppVendorFilter, StringComparison.OrdinalIgnoreCase)));
        }

        /// <summary>
        /// Builds one export row per app, either from all of Items or only from those passing
        /// ManagedAppFilter, including apps the user has selected.
        /// </summary>
        private List<ExportedData> GetExportData(bool applyFilter)
        {
            var exportedData = new List<ExportedData>();

            List<ManagedAppWrapper> itemsToExport;

            if (applyFilter)
            {
                itemsToExport = Items.Where(ManagedAppFilter).ToList();
            }
            else
            {
                itemsToExport = Items.ToList();
            }

            foreach (var item in itemsToExport)
            {
                var csv = new ExportedData
                {
                    IsSelected = item.IsSelected,
                    Product = item.ApplicationName,
                    Vendor = item.VendorName,
                    Count = item.Count
                };
                exportedData.Add(csv);
            }
            return exportedData;
        }

        /// <summary>
        /// An app appears only if it passes all four checks. The &amp;&amp; operators stop at the
        /// first check that fails.
        /// </summary>
        private bool ManagedAppFilter(object obj)
        {
            var configMgrManagedAppWrapper = obj as ManagedAppWrapper;            
            return FilterAlreadyEnabled(configMgrManagedAppWrapper) && FilterProductName(configMgrManagedAppWrapper) && FilterProductVendor(configMgrManagedAppWrapper) && FilterProductCount(configMgrManagedAppWrapper);
        }

        private void OnExportToCsvExecute()
        {
            // The user's answer decides whether the export uses the current filter or every
            // queried app.
            var result = MessageDialogService.ShowQuestion("Only export products which match the filter?", "Apply filter", MessageDialogButton.YesNo);
            bool applyFilter = result == MessageDialogResult.Yes;


            // FilterIndex is 1-based, so 2 preselects "CSV Files". Slashes and colons in the date
            // and time are replaced with underscores because Windows file names can't contain
            // them.
            var saveFileDialog = new SaveFileDialog
            {
                Filter = "All Files|*.*|CSV Files|*.csv",
                FilterIndex = 2,
                FileName = $"RallaTix-{DateTime.Now.ToShortDateString().Replace("/", "_")}-{DateTime.Now.ToShortTimeString().Replace(":", "_")}.csv"
            };

            // ShowDialog returns bool?, so only an explicit true (Save clicked) writes the file.
            if (saveFileDialog.ShowDialog() == true)
            {
                CsvFactory.SaveCsvReport(saveFileDialog.FileName, GetExportData(applyFilter));                
            }
        }

        private bool SettingsChanged()
        {
            // Compares against freshly loaded stored settings rather than the construction-time
            // snapshot, so after a save the saved values become the baseline.
            var currentSettings = _coreSettingsService.GetCoreSettings();

            if (ScanSettingsChanged(currentSettings) || AutoEnrollSettingsChanged(currentSettings))
            {
                return true;
            }

            return false;
        }

        private bool ScanSettingsChanged(CoreSettings coreSettings)
        {
            return Settings.ScanSccmServerName != coreSettings.ScanSccmServerName ||
                Settings.ScanSccmDatabaseName != coreSettings.ScanSccmDatabaseName ||
                Settings.DeviceCollection != coreSettings.DeviceCollection ||
                Settings.ScanSccmConnectionMethod != coreSettings.ScanSccmConnectionMethod ||
                Settings.ScanSccmUsername != coreSettings.ScanSccmUsername ||
                Settings.ScanSccmPassword != coreSettings.ScanSccmPassword;
        }

        private bool AutoEnrollSettingsChanged(CoreSettings coreSettings)
        {
            return Settings.AutoEnrollApplicationsBasedOnSCCM != coreSettings.AutoEnrollApplicationsBasedOnSCCM ||
                    Settings.AutoEnrollApplicationsThreshold != coreSettings.AutoEnrollApplicationsThreshold ||
                    Settings.AutoEnrollUnderThresholdAsMetadataOnly != coreSettings.AutoEnrollUnderThresholdAsMetadataOnly ||
                    Settings.AutoEnrollUpdatesBasedOnSCCM != coreSettings.AutoEnrollUpdatesBasedOnSCCM ||
                    Settings.AutoEnrollUpdatesThreshold != coreSettings.AutoEnrollUpdatesThreshold;
        }

        /// <summary>
        /// Returns true when nothing changed or the user agreed to save. Returns false only when
        /// there were changes and the user declined. Callers use false to stop the action.
        /// </summary>
        private bool UserSavedIfNeeded()
        {
            if (SettingsChanged())
            {
                var result = MessageDialogService.ShowQuestion("Scan configuration changed, do you want to save and continue?", "Settings changed", MessageDialogButton.YesNo);
                if (result == MessageDialogResult.Yes)
                {                    
                    // Reloads the stored settings and overwrites only the edited fields, then
                    // saves that object.
                    var settings = _coreSettingsService.GetCoreSettings();
                    settings.ScanSccmServerName = Settings.ScanSccmServerName;
                    settings.ScanSccmDatabaseName = Settings.ScanSccmDatabaseName;
                    settings.ScanSccmConnectionMethod = Settings.ScanSccmConnectionMethod;
                    settings.ScanSccmUsername = Settings.ScanSccmUsername; 
                    settings.ScanSccmPassword = Settings.ScanSccmPassword;
                    settings.DeviceCollection = Settings.DeviceCollection;                    
                    settings.AutoEnrollApplicationsBasedOnSCCM = Settings.AutoEnrollApplicationsBasedOnSCCM;
                    settings.AutoEnrollApplicationsThreshold = Settings.AutoEnrollApplicationsThreshold;
                    settings.AutoEnrollUnderThresholdAsMetadataOnly = Settings.AutoEnrollUnderThresholdAsMetadataOnly;
                    settings.AutoEnrollUpdatesBasedOnSCCM = Settings.AutoEnrollUpdatesBasedOnSCCM;
                    settings.AutoEnrollUpdatesThreshold = Settings.AutoEnrollUpdatesThreshold;

                    _coreSettingsService.SaveCoreSettings(settings);

                    // recreate settings
                    tempSettings = CreateTempSettings(_coreSettingsService.GetCoreSettings());
                    // Bindings still point at the old wrapper until the handler is attached to the
                    // new one and Settings is announced as changed.
                    Settings = new DbScanSettingWrapper(tempSettings);
                    Settings.PropertyChanged += Wrapper_PropertyChanged;
                    RaisePropertyChanged(nameof(Settings));

                    return true;
                }
                return false;                
            }
            return true;
        }

        /// <summary>
        /// Requires saved settings, then replaces Items with the search results. Errors are logged
        /// and shown to the user, and the count and command states are restored whatever the
        /// outcome.
        /// </summary>
        private async Task OnQueryExecuteAsync()
        {            
            if (!UserSavedIfNeeded())
            {
                MessageDialogService.ShowWarning("Please save changes to the scan configuration before querying ConfigMgr.", "Save required");
                return;
            }
            //clear items from previous query
            Items.Clear();
            // IsLoading makes CanExecuteQuery return false, and the raise below disables the Query
            // button during the search.
            IsLoading = true;
            ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();
            try
            {
                Logger.Write($"Querying ConfigMgr for managed applications... Using {(InteractiveScan ? "SQL DB" : "Service")} for the query");
                
                // Get the results from the appropriate service
                var result = _interactiveScan 
                    ? await _configMgrSqlDbRepository.SearchManagedApplicationsInConfigMgr(currentManagedApps)
                    : await _configMgrService.SearchManagedApplicationsInConfigMgr(currentManagedApps);
                
                // Create ManagedAppWrapper objects from the result
                var configMgrManagedAppWrapper = result.Select(a => new ManagedAppWrapper(a)).ToList();
                
                // Items are added one by one to the same collection, so the filtered, sorted view
                // set up in the constructor applies to the new entries.
                foreach (var app in configMgrManagedAppWrapper)
                {
                    Items.Add(app);
                }
            }
            catch (ConfigApiException connErex)
            {
                // Error details go to the log. Only ConfigApiException and
                // InvalidOperationException messages are shown in the dialog; other exceptions get
                // a generic text.
                IsLoading = false;
                Logger.WriteException("while querying ConfigMgr for managed applications", connErex);
                MessageDialogService.ShowError($"An error occurred while querying ConfigMgr managed applications: {connErex.Message}", "ConfigMgr query failed");
            }
            catch (InvalidOperationException opex)
            {
                IsLoading = false;
                Logger.WriteException("while querying ConfigMgr for managed applications", opex);
                MessageDialogService.ShowError($"An error occurred while querying ConfigMgr managed applications: {opex.Message}", "ConfigMgr query failed");
            }
            catch (Exception ex)
            {
                IsLoading = false;
                Logger.WriteException("while querying ConfigMgr for managed applications", ex);
                MessageDialogService.ShowError("An error occurred while querying ConfigMgr managed applications. Please review the log for more details.", "ConfigMgr query failed");
            }
            finally
            {
                // Runs after success and failure alike, so the match count reflects whatever Items
                // now holds and the Query and Export buttons are re-evaluated.
                NumberOfMatchedApps = Items.Count(ManagedAppFilter);
                RaisePropertyChanged(nameof(NumberOfSelectedApps));
                IsLoading = false;
                ((DelegateCommand)QueryCommand).RaiseCanExecuteChanged();
                ((DelegateCommand)ExportToCsvCommand).RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// Settings must be saved first so the collection dialog works against stored settings, not
        /// unsaved edits.
        /// </summary>
        private void OnSelectCollectionExecute()
        {
            if (!UserSavedIfNeeded())
            {
                MessageDialogService.ShowWarning("Please save changes to the scan configuration before selecting a device collection.", "Save required");
                return;
            }
            // Create and show the ConfigMgr collection view using the factory
            var collectionView = _subFormFactory.CreateConfigMgrCollectionView(_interactiveScan).OwnedBy(this);
            // A result of true means the user confirmed a collection.
            var result = collectionView.ShowDialog();
            
            if (result == true)
            {
                // Get the selected collection from the view model
                var collectionViewModel = (ConfigMgrCollectionViewModel)collectionView.DataContext;
                // Stores the collection's ID, not its name, in the edited settings. The handler
                // then re-enables Clear collection.
                Settings.DeviceCollection = collectionViewModel.SelectedDeviceCollection.CollectionID;
            }
        }        

        /// <summary>
        /// Opens the device dialog only for apps found on at least one device, passing the single
        /// app as the search list.
        /// </summary>
        private void ShowDevicesWithApp(ManagedAppWrapper managedApp)
        {
            if (managedApp.Count > 0)
            {
                // Create and show the device view using the factory
                var managedDeviceView = _subFormFactory.CreateConfigMgrManagedDeviceView(
                    new List<ManagedApp> { managedApp.Model }, 
                    managedApp.ApplicationName, 
                    _interactiveScan).OwnedBy(this);
                managedDeviceView.ShowDialog();
            }
        }

        /// <summary>
        /// Setting and filter property names are handled by one switch. Names that match no case
        /// are ignored.
        /// </summary>
        private void Wrapper_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(Settings.HasErrors):
                    RaiseCommandsCanExecuteChanged();
                    break;
                case nameof(Settings.DeviceCollection):
                    ((DelegateCommand)ClearCollectionCommand).RaiseCanExecuteChanged();
                    break;
                case nameof(Settings.ScanSccmDatabaseName):            
                case nameof(Settings.ScanSccmServerName):            
                    // Clear device collection when server or database changes
                    Settings.DeviceCollection = null;
                    ValidateSqlConfiguration();
                    break;
                case nameof(Settings.ScanSccmUsername):
                case nameof(Settings.ScanSccmPassword):
                case nameof(Settings.ScanSccmConnectionMethod):
                    ValidateSqlConfiguration();
                    break;                
                // Every filter field change refilters the view, recounts matches and refreshes
                // Clear filter.
                case nameof(Filter.AppEnabledFilter):
                case nameof(Filter.ComparisonOperator):
                case nameof(Filter.AppNameFilter):
                case nameof(Filter.AppVendorFilter):
                case nameof(Filter.AppCountFilter):                
                    ApplyFilterExecute();
                    ((DelegateCommand)ClearFilterCommand).RaiseCanExecuteChanged();
                    break;
            }
        }

        /// <summary>
        /// Closes with true even if the user declines to save, in which case the edits are not
        /// stored.
        /// </summary>
        private void OnOkExecute()
        {            
            UserSavedIfNeeded();
            DialogResult = true;
        }
    }
}
