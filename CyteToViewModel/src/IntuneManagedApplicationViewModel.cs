/*
 * A view model for a dialog that connects to Intune with app registration details and scans Intune
 * for the supplied managed applications. It lets the user filter and tick the results, export them
 * to CSV, and edit auto-enable options and thresholds on a copy of the settings. The constructor
 * copies the settings and builds the two option lists by reflecting over enum names. It then wires
 * every command to a private handler. Connect must run before Query, because Connect creates the
 * scan helper that Query uses and sets the two flags that enable Query. Settings, filter and
 * option wrappers all report changes to one handler, which refreshes the enabled state of the
 * related commands.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using Microsoft.Win32;
using Prism.Commands;
using CyteTo.DataAccess;
using CyteTo.Model;
using VelbeMex.Model;
using VelbeMex.View.Services;
using VelbeMex.ViewModel;
using VelbeMex.Wrapper;
using CyteTo.Wrapper;
using AlroRex.Intune;
using AlroRex.Settings;
using TordeNia.Intune;
using evlaDex.Shared.Enums;
using static PelbeFen.Enums;
using VellaRix;
using RallaTix_CsvFactory;
using CyteTo.Properties;
using IntuneManagedApp = TordeNia.ManagedApp;
using IntuneManagedAppFilter = TordeNia.ManagedAppFilter;
using IntuneManagedAppFilterWrapper = VelbeMex.Wrapper.ConfigMgrManagedAppFilterWrapper;
using IntuneManagedAppWrapper = VelbeMex.Wrapper.ConfigMgrManagedAppWrapper;

namespace CyteTo.ViewModel
{
    public class IntuneManagedApplicationViewModel : ViewModelBase
    {
        /// <summary>
        /// The caller's app list, kept as given; each query passes a fresh list copy of it to the
        /// scan helper.
        /// </summary>
        private readonly IEnumerable<IntuneManagedApp> _currentManagedApps;

        /// <summary>
        /// Default collection view over ManagedApps with ManagedAppFilter as its predicate; the
        /// view only re-evaluates that predicate when Refresh is called.
        /// </summary>
        private readonly ICollectionView _managedAppView;

        /// <summary>
        /// Tri-state header checkbox: false when no visible app is enabled, true when all are, null
        /// for a mix.
        /// </summary>
        private bool? _allAppsSelected = false;

        /// <summary>
        /// Stays null until OK sets it to true or Cancel sets it to false.
        /// </summary>
        private bool? _dialogResult;

        private bool _intuneProxyAuthorized;

        private bool _intuneProxyConnected;

        /// <summary>
        /// Null until OnConnectExecute runs, and replaced by a new helper on each connect;
        /// OnQueryExecute dereferences it, so Query needs a prior connect.
        /// </summary>
        private IntuneScanHelper _intuneScanHelper;

        /// <summary>
        /// Number of scanned apps whose Count is above zero, set at the end of each query.
        /// </summary>
        private int _numberOfMatchedApps;

        /// <summary>
        /// Builds the dialog state from a copy of the caller's settings, so option and threshold
        /// edits land on the copy held by Settings and not on the passed object.
        /// </summary>
        public IntuneManagedApplicationViewModel(IEnumerable<IntuneManagedApp> intuneManagedApps, CoreSettings settings)
        {
            MessageDialogService = new MessageDialogService();

            var tempSettings = CreateTempSettings(settings);

            Settings = new IntuneScanSettingWrapper(tempSettings);
            // Settings and Filter changes both route to Wrapper_PropertyChanged, which
            // re-evaluates the commands tied to the changed property.
            Settings.PropertyChanged += Wrapper_PropertyChanged;

            Filter = new IntuneManagedAppFilterWrapper(new IntuneManagedAppFilter());
            Filter.PropertyChanged += Wrapper_PropertyChanged;

            _currentManagedApps = intuneManagedApps;

            ManagedApps = new ObservableCollection<IntuneManagedAppWrapper>();

            _managedAppView = CollectionViewSource.GetDefaultView(ManagedApps);
            _managedAppView.Filter = ManagedAppFilter;

            // Both option lists must be filled before the next two calls, because those calls look
            // entries up by name and ResolveConflictingAutoEnableOptions dereferences the
            // FirstOrDefault results.
            PopulateWin32AppAutoEnableOptions();
            PopulateWin32UpdateAutoEnableOptions();
            UpdateSelectionCounts();
            ResolveConflictingAutoEnableOptions();

            // Connect stays disabled until authority, application ID and secret are all non-blank.
            ConnectCommand = new DelegateCommand(OnConnectExecute, AppRegistrationInfoPopulated);
            QueryCommand = new DelegateCommand(OnQueryExecute, QueryCanExecute);
            ChangeSelectAll = new DelegateCommand(ChangeSelectAllExecute, HasManagedApps);
            AppSelectionChange = new DelegateCommand(AppSelectionChangeExecute);
            ExportToCsvCommand = new DelegateCommand(OnExportToCsvExecute, HasManagedApps);
            CountUpCommand = new DelegateCommand<string>(CountUpExecute);
            CountDownCommand = new DelegateCommand<string>(CountDownExecute);
            ApplyFilterCommand = new DelegateCommand(ApplyFilterExecute, FilterActionCanExecute);
            ClearFilterCommand = new DelegateCommand(ClearFilterExecute);
            AutoEnableOptionChangedCommand = new DelegateCommand<string>(AutoEnableOptionChangedExecute);
            NavigateHyperlinkCommand = new DelegateCommand<Uri>(NavigateHyperlinkExecute);
            OnCopyHyperLinkCommand = new DelegateCommand<Uri>(OnCopyHyperlinkExecute);
            OkCommand = new DelegateCommand(OnOkExecute, OnOkCanExecute);
            CancelCommand = new DelegateCommand(OnCancelExecute);
            ToggleSelectedOnSpace = new DelegateCommand(OnToggleSelectedExecute);

            // This runs after every command exists, so any change handler reached through these
            // setters can cast and refresh the Connect and OK commands without finding a null
            // command.
            Settings.IntuneAuthority = Settings.IntuneAuthority;
            Settings.IntuneApplicationId = Settings.IntuneApplicationId;
            Settings.IntuneApplicationSecret = Settings.IntuneApplicationSecret;
        }

        /// <summary>
        /// One wrapper per AutoEnableIntuneAppOptions value; each wrapper's Option is the enum
        /// name, which must also name a bool property on Settings.
        /// </summary>
        public ObservableCollection<AutoEnableOptionWrapper> ApplicationAutoEnableOptions { get; set; } = new ObservableCollection<AutoEnableOptionWrapper>();
        /// <summary>
        /// Raises a change notification only when the value actually differs; null shows the
        /// checkbox as indeterminate.
        /// </summary>
        public bool? AllAppsSelected
        {
            get => _allAppsSelected;
            set
            {
                if (_allAppsSelected != value)
                {
                    _allAppsSelected = value;
                    OnPropertyChanged(nameof(AllAppsSelected));
                }
            }
        }

        public ICommand ApplyFilterCommand { get; }

        public ICommand AppSelectionChange { get; }

        public ICommand AutoEnableOptionChangedCommand { get; }

        public ICommand CancelCommand { get; }

        public ICommand ChangeSelectAll { get; }

        public ICommand ClearFilterCommand { get; }

        public ICommand ConnectCommand { get; }

        public ICommand CountDownCommand { get; }

        public ICommand CountUpCommand { get; }

        public bool? DialogResult
        {
            get => _dialogResult;
            set
            {
                if (_dialogResult != value)
                {
                    _dialogResult = value;
                    OnPropertyChanged(nameof(DialogResult));
                }
            }
        }

        public ICommand ExportToCsvCommand { get; }

        public IntuneManagedAppFilterWrapper Filter { get; }

        /// <summary>
        /// Together with IntuneProxyConnected, this decides whether QueryCommand can run;
        /// OnConnectExecute sets both from the scan helper.
        /// </summary>
        public bool IntuneProxyAuthorized
        {
            get => _intuneProxyAuthorized;
            set
            {
                if (_intuneProxyAuthorized != value)
                {
                    _intuneProxyAuthorized = value;
                    OnPropertyChanged(nameof(IntuneProxyAuthorized));
                }
            }
        }

        public bool IntuneProxyConnected
        {
            get => _intuneProxyConnected;
            set
            {
                if (_intuneProxyConnected != value)
                {
                    _intuneProxyConnected = value;
                    OnPropertyChanged(nameof(IntuneProxyConnected));
                }
            }
        }

        /// <summary>
        /// Cleared and refilled by each query; filtering happens in the view, so this collection
        /// always holds every scanned app.
        /// </summary>
        public ObservableCollection<IntuneManagedAppWrapper> ManagedApps { get; }

        /// <summary>
        /// One wrapper per AutoEnableIntuneUpdateOptions value, built and kept in sync the same way
        /// as ApplicationAutoEnableOptions.
        /// </summary>
        public ObservableCollection<AutoEnableOptionWrapper> UpdateAutoEnableOptions { get; set; } = new ObservableCollection<AutoEnableOptionWrapper>();
        public ICommand NavigateHyperlinkCommand { get; }

        public int NumberOfMatchedApps
        {
            get => _numberOfMatchedApps;
            set
            {
                if (_numberOfMatchedApps != value)
                {
                    _numberOfMatchedApps = value;
                    OnPropertyChanged(nameof(NumberOfMatchedApps));
                }
            }
        }

        public ICommand OkCommand { get; }

        public ICommand OnCopyHyperLinkCommand { get; }

        public ICommand QueryCommand { get; }

        protected readonly IMessageDialogService MessageDialogService;

        public IntuneScanSettingWrapper Settings { get; }

        public ICommand ToggleSelectedOnSpace { get; }

        /// <summary>
        /// Refresh re-runs ManagedAppFilter over every item. The tri-state header is then
        /// recomputed because the visible set may have changed.
        /// </summary>
        private void ApplyFilterExecute()
        {
            _managedAppView.Refresh();
            SetSelectAllCheckbox();
        }

        /// <summary>
        /// Gates both Connect and OK; all three registration values must be non-blank, and
        /// whitespace-only counts as blank.
        /// </summary>
        private bool AppRegistrationInfoPopulated()
        {
            return !string.IsNullOrWhiteSpace(Settings.IntuneApplicationId) &&
                   !string.IsNullOrWhiteSpace(Settings.IntuneApplicationSecret) &&
                   !string.IsNullOrWhiteSpace(Settings.IntuneAuthority);
        }

        private void AppSelectionChangeExecute()
        {
            SetSelectAllCheckbox();
        }

        /// <summary>
        /// The type is "Application" or "Update" and limits work to that group. Counts are shown
        /// first, then the Enabled flags are copied into Settings, then the
        /// kill-process/skip-install pair is re-checked. Any other non-empty string matches no
        /// group in these methods and changes nothing.
        /// </summary>
        private void AutoEnableOptionChangedExecute(string type)
        {
            UpdateSelectionCounts(type);
            UpdateOptionEnabled(type);
            ResolveConflictingAutoEnableOptions(type);
        }

        /// <summary>
        /// Flips the apps passing ManagedAppFilter as one block. If all of them are enabled they
        /// are all disabled; otherwise they are all enabled. For example, with 3 passing apps of
        /// which 2 are enabled, all 3 become enabled. An empty set changes nothing.
        /// </summary>
        private void ChangeSelectAllExecute()
        {
            var tempApps = ManagedApps.Where(ManagedAppFilter);
            var isIndividualSelectRequired = !tempApps.All(x => x.IsAlreadyEnabled);

            foreach (var ma in tempApps)
            {
                ma.IsAlreadyEnabled = isIndividualSelectRequired;
            }

            SetSelectAllCheckbox();
        }

        /// <summary>
        /// Reset clears the filter values. ApplyFilterExecute then refreshes the view and
        /// recomputes the header checkbox.
        /// </summary>
        private void ClearFilterExecute()
        {
            Filter.Reset();

            ApplyFilterExecute();

            SetSelectAllCheckbox();
        }

        /// <summary>
        /// Decrements the chosen threshold but never below 1; a type other than "Application" or
        /// "Update" is ignored.
        /// </summary>
        private void CountDownExecute(string type)
        {
            switch (type)
            {
                case "Application":
                {
                    if (Settings.AutoEnrollWin32Threshold > 1)
                    {
                        Settings.AutoEnrollWin32Threshold--;
                    }

                    break;
                }
                case "Update":
                {
                    if (Settings.AutoEnrollUpdatesWin32Threshold > 1)
                    {
                        Settings.AutoEnrollUpdatesWin32Threshold--;
                    }

                    break;
                }
            }
        }

        /// <summary>
        /// Increments the chosen threshold, stopping at int.MaxValue so the value cannot wrap to a
        /// negative number.
        /// </summary>
        private void CountUpExecute(string type)
        {
            switch (type)
            {
                case "Application":
                {
                    if (Settings.AutoEnrollWin32Threshold < int.MaxValue)
                    {
                        Settings.AutoEnrollWin32Threshold++;
                    }

                    break;
                }
                case "Update":
                {
                    if (Settings.AutoEnrollUpdatesWin32Threshold < int.MaxValue)
                    {
                        Settings.AutoEnrollUpdatesWin32Threshold++;
                    }

                    break;
                }
            }
        }

        /// <summary>
        /// Copies only the auto-enroll and Intune connection properties into a new CoreSettings;
        /// every other property of the copy keeps the value the CoreSettings constructor gives it.
        /// </summary>
        private CoreSettings CreateTempSettings(CoreSettings settings)
        {
            return new CoreSettings
            {
                AutoEnrollApplicationsBasedOnIntune = settings.AutoEnrollApplicationsBasedOnIntune,
                AutoEnrollCreateLogWin32ForApplications = settings.AutoEnrollCreateLogWin32ForApplications,
                AutoEnrollCreateLogWin32ForUpdates = settings.AutoEnrollCreateLogWin32ForUpdates,
                AutoEnrollDeleteShortcutsWin32ForApplications = settings.AutoEnrollDeleteShortcutsWin32ForApplications,
                AutoEnrollDeleteShortcutsWin32ForUpdates = settings.AutoEnrollDeleteShortcutsWin32ForUpdates,
                AutoEnrollDisableUpdaterWin32ForApplications = settings.AutoEnrollDisableUpdaterWin32ForApplications,
                AutoEnrollDisableUpdaterWin32ForUpdates = settings.AutoEnrollDisableUpdaterWin32ForUpdates,
                AutoEnrollKillProcessWin32ForApplications = settings.AutoEnrollKillProcessWin32ForApplications,
                AutoEnrollKillProcessWin32ForUpdates = settings.AutoEnrollKillProcessWin32ForUpdates,
                AutoEnrollSkipInstallWin32ForApplications = settings.AutoEnrollSkipInstallWin32ForApplications,
                AutoEnrollSkipInstallWin32ForUpdates = settings.AutoEnrollSkipInstallWin32ForUpdates,
                AutoEnrollUpdatesBasedOnIntune = settings.AutoEnrollUpdatesBasedOnIntune,
                AutoEnrollUpdatesWin32Threshold = settings.AutoEnrollUpdatesWin32Threshold,
                AutoEnrollWin32Threshold = settings.AutoEnrollWin32Threshold,
                IntuneApplicationId = settings.IntuneApplicationId,
                IntuneApplicationSecret = settings.IntuneApplicationSecret,
                IntuneAuthenticationUrl = settings.IntuneAuthenticationUrl,
                IntuneAuthority = settings.IntuneAuthority,
                IntuneBaseUrl = settings.IntuneBaseUrl
            };
        }

        /// <summary>
        /// Apply is enabled only when the filter has no validation errors and at least one
        /// criterion is active. Active means a count of 0 or more, name or vendor text different
        /// from the empty string, or AppEnabledFilter switched off.
        /// </summary>
        private bool FilterActionCanExecute()
        {
            return !Filter.HasErrors &&
                   (Filter.AppCountFilter >= 0 || Filter.AppNameFilter != string.Empty ||
                    Filter.AppVendorFilter != string.Empty || !Filter.AppEnabledFilter);
        }

        /// <summary>
        /// When AppEnabledFilter is on, every app passes this check. When it is off, only apps not
        /// yet enabled pass.
        /// </summary>
        private bool FilterAlreadyEnabled(IntuneManagedAppWrapper configMgrManagedAppWrapper)
        {
            // Filter = false & already enabled = false
            return Filter.AppEnabledFilter || (!Filter.AppEnabledFilter && !configMgrManagedAppWrapper.IsAlreadyEnabled);
        }

        /// <summary>
        /// Passes every app when the count filter's text form is blank. Otherwise it keeps apps
        /// whose Count is at least the filter value; a filter of 5 keeps counts 5 and 12 and drops
        /// 4.
        /// </summary>
        private bool FilterProductCount(IntuneManagedAppWrapper app)
        {
            return string.IsNullOrWhiteSpace(Filter.AppCountFilter.ToString()) || !(app.Count < Filter.AppCountFilter);
        }

        /// <summary>
        /// A blank name filter passes everything; otherwise it does a case-insensitive substring
        /// match, so "off" matches "Office".
        /// </summary>
        private bool FilterProductName(IntuneManagedAppWrapper app)
        {
            return string.IsNullOrWhiteSpace(Filter.AppNameFilter) || app.ApplicationName.Contains(Filter.AppNameFilter, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Same rule as the name filter, applied to VendorName.
        /// </summary>
        private bool FilterProductVendor(IntuneManagedAppWrapper app)
        {
            return string.IsNullOrWhiteSpace(Filter.AppVendorFilter) || app.VendorName.Contains(Filter.AppVendorFilter, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Walks all of ManagedApps, ignoring the current filter. It keeps rows with Count above
        /// zero, or every row when includeZeroCount is true. IsSelected in the export mirrors
        /// IsAlreadyEnabled.
        /// </summary>
        private List<ExportedData> GetExportData(bool includeZeroCount)
        {
            var exportedData = new List<ExportedData>();

            foreach (var managedApp in ManagedApps)
            {
                if (managedApp.Count > 0 || includeZeroCount)
                {
                    var data = new ExportedData
                    {
                        IsSelected = managedApp.IsAlreadyEnabled,
                        Product = managedApp.ApplicationName,
                        Vendor = managedApp.VendorName,
                        Count = managedApp.Count
                    };

                    exportedData.Add(data);
                }
            }

            return exportedData;
        }

        /// <summary>
        /// Gates Select All and Export; these are only re-evaluated when OnQueryExecute raises
        /// CanExecuteChanged at its end.
        /// </summary>
        private bool HasManagedApps()
        {
            return ManagedApps.Any();
        }

        /// <summary>
        /// The four checks are joined with &amp;&amp;, so an item is shown only if it passes all of
        /// them, and evaluation stops at the first failing check. Used with LINQ Where, it reads
        /// the filter's current values, which can be newer than the view's last Refresh.
        /// </summary>
        private bool ManagedAppFilter(object obj)
        {
            var configMgrManagedAppWrapper = obj as IntuneManagedAppWrapper;

            // Order is important...
            return FilterAlreadyEnabled(configMgrManagedAppWrapper) && FilterProductName(configMgrManagedAppWrapper) &&
                   FilterProductVendor(configMgrManagedAppWrapper) && FilterProductCount(configMgrManagedAppWrapper);
        }

        /// <summary>
        /// Hands the URL string to Process.Start; any exception becomes an error dialog rather than
        /// escaping the command.
        /// </summary>
        private void NavigateHyperlinkExecute(Uri url)
        {
            try
            {
                Process.Start(url.OriginalString);
            }
            catch
            {
                MessageDialogService.ShowError("Failed to launch browser for hyperlink navigation",
                    "Hyperlink Navigation Error");
            }
        }

        private void OnCancelExecute()
        {
            DialogResult = false;
        }

        /// <summary>
        /// Shows a wait cursor, then builds a new proxy and scan helper from the current authority
        /// and authentication URL. Only if the helper reports not connected does it await Connect,
        /// copy Connected and Authorized into the properties and refresh Query. The cursor is
        /// cleared before every error dialog and again at the end. Any exception is shown to the
        /// user and logged.
        /// </summary>
        private async void OnConnectExecute()
        {
            Mouse.OverrideCursor = Cursors.Wait;

            try
            {
                var intuneProxy = new IntuneProxy(new TenantAuth { Authority = Settings.IntuneAuthority, AuthenticationUrl = Settings.IntuneAuthenticationUrl }, null);
                _intuneScanHelper = new IntuneScanHelper(Settings, intuneProxy);

                if (!_intuneScanHelper.Connected)
                {
                    await _intuneScanHelper.Connect();

                    IntuneProxyConnected = _intuneScanHelper.Connected;
                    IntuneProxyAuthorized = _intuneScanHelper.Authorized;

                    ((DelegateCommand) QueryCommand).RaiseCanExecuteChanged();
                }

                if (!_intuneScanHelper.Authorized)
                {
                    Mouse.OverrideCursor = null;
                    MessageDialogService.ShowError(
                        "Unable to verify Azure App Registration API Permissions. Please review the '(More Info)' link in the 'Intune Connection' section.",
                        "API Permissions");
                }
            }
            catch (Exception exc)
            {
                Mouse.OverrideCursor = null;
                MessageDialogService.ShowError(
                    "An error occurred while connecting to Azure with your Azure App Registration details. Please review the '(More Info)' link in the 'Intune Connection' section.",
                    "API Permissions");
            
                Logger.WriteException(
                    "while connecting to Azure with your Azure App Registration details.",
                    exc,
                    Logger.Severity.Errors,
                    Resources.Err_KB_AppRegistration);
            }

            Mouse.OverrideCursor = null;
        }

        /// <summary>
        /// A blank URL is ignored; any exception from the clipboard is reported in a dialog instead
        /// of propagating.
        /// </summary>
        private void OnCopyHyperlinkExecute(Uri url)
        {
            if (!string.IsNullOrWhiteSpace(url.OriginalString))
            {
                try
                {
                    Clipboard.SetText(url.OriginalString);
                }
                catch
                {
                    MessageDialogService.ShowError($"Failed to set the clipboard with. [Url: {url}]",
                        "Clipboard Management");
                }
            }
        }

        /// <summary>
        /// Any answer other than Yes means zero-count rows are left out. Nothing is written unless
        /// the save dialog returns true.
        /// </summary>
        private void OnExportToCsvExecute()
        {
            var includeZeroCountOptions =
                MessageDialogService.ShowQuestion("Include supported products with count of zero in export?",
                    "Product Inclusion", MessageDialogButton.YesNo);
            bool includeZeroCount;

            if (includeZeroCountOptions == MessageDialogResult.Yes)
            {
                includeZeroCount = true;
            }
            else
            {
                includeZeroCount = false;
            }

            // FilterIndex is 1-based, so 2 preselects the CSV filter. The default name uses the
            // local short date and time with '/' and ':' replaced by '_', because Windows file
            // names cannot contain those characters.
            var sfd = new SaveFileDialog
            {
                Filter = "All Files|*.*|CSV Files|*.csv",
                FilterIndex = 2,
                FileName =
                    "RallaTix-" + DateTime.Now.ToShortDateString().Replace("/", "_") + "-" +
                    DateTime.Now.ToShortTimeString().Replace(":", "_") + ".csv"
            };

            var result = sfd.ShowDialog();

            if (result == true)
            {
                CsvFactory.SaveCsvReport(sfd.FileName, GetExportData(includeZeroCount));
            }
        }

        /// <summary>
        /// OK needs the settings to have no validation errors and all three registration values
        /// filled in; Wrapper_PropertyChanged re-evaluates this on threshold and connection field
        /// changes.
        /// </summary>
        private bool OnOkCanExecute()
        {
            return !Settings.HasErrors && AppRegistrationInfoPopulated();
        }

        private void OnOkExecute()
        {
            DialogResult = true;
        }

        /// <summary>
        /// Clears the list first, so a failed scan leaves it empty. Each result is wrapped and
        /// added one by one. On an exception the error is shown and logged, and the method still
        /// runs the recount below. If results have counts 0, 3 and 7, NumberOfMatchedApps becomes
        /// 2. The command states are refreshed last because they depend on the list.
        /// </summary>
        private async void OnQueryExecute()
        {
            ManagedApps.Clear();

            Mouse.OverrideCursor = Cursors.Wait;

            try
            {
                foreach (var ma in (await _intuneScanHelper.ScanIntune(_currentManagedApps.ToList())).Select(a => new IntuneManagedAppWrapper(a)).ToList())
                {
                    ManagedApps.Add(ma);
                }
            }
            catch (Exception exc)
            {
                Mouse.OverrideCursor = null;
                MessageDialogService.ShowError(
                    "An error occurred while scanning Intune for managed applications.",
                    "Intune Scan");

                Logger.WriteException(
                    "while scanning Intune for managed applications.",
                    exc,
                    Logger.Severity.Errors,
                    Resources.Err_KB_AppRegistration);
            }

            SetSelectAllCheckbox();

            NumberOfMatchedApps = ManagedApps.Count(a => a.Count > 0);

            ((DelegateCommand) ChangeSelectAll).RaiseCanExecuteChanged();
            ((DelegateCommand) ExportToCsvCommand).RaiseCanExecuteChanged();

            Mouse.OverrideCursor = null;
        }

        /// <summary>
        /// Uses the same all-or-nothing flip as Select All, but over rows selected in the grid
        /// rather than over filtered rows. With two selected rows that are both enabled, both
        /// become disabled.
        /// </summary>
        private void OnToggleSelectedExecute()
        {
            var tempApps = ManagedApps.Where(ma => ma.IsRowSelected);
            var isIndividualSelectRequired = !tempApps.All(x => x.IsAlreadyEnabled);

            foreach (var ma in tempApps)
            {
                ma.IsAlreadyEnabled = isIndividualSelectRequired;
            }

            SetSelectAllCheckbox();
        }

        /// <summary>
        /// Reads each option's starting Enabled value from the Settings property that has the enum
        /// value's name. A missing or non-bool property throws here, in the constructor.
        /// Subscriptions are added only after the list is fully built.
        /// </summary>
        private void PopulateWin32AppAutoEnableOptions()
        {
            foreach (var option in Enum.GetValues(typeof(AutoEnableIntuneAppOptions)).Cast<AutoEnableIntuneAppOptions>().ToList())
            {
                ApplicationAutoEnableOptions.Add(new AutoEnableOptionWrapper(new AutoEnableOption
                {
                    Enabled = (bool)Settings.GetType().GetProperty(option.ToString()).GetValue(Settings, null),
                    Option = option.ToString(),
                    OptionDescription = option.GetDescription()
                }));
            }

            foreach (var option in ApplicationAutoEnableOptions)
            {
                option.PropertyChanged += Wrapper_PropertyChanged;
            }
        }

        /// <summary>
        /// Same reflection-based build as the application options, over
        /// AutoEnableIntuneUpdateOptions.
        /// </summary>
        private void PopulateWin32UpdateAutoEnableOptions()
        {
            foreach (var option in Enum.GetValues(typeof(AutoEnableIntuneUpdateOptions)).Cast<AutoEnableIntuneUpdateOptions>().ToList())
            {
                UpdateAutoEnableOptions.Add(new AutoEnableOptionWrapper(new AutoEnableOption
                {
                    Enabled = (bool)Settings.GetType().GetProperty(option.ToString()).GetValue(Settings, null),
                    Option = option.ToString(),
                    OptionDescription = option.GetDescription()
                }));
            }

            foreach (var option in UpdateAutoEnableOptions)
            {
                option.PropertyChanged += Wrapper_PropertyChanged;
            }
        }

        /// <summary>
        /// Query is possible only after a connect that reported both connected and authorized.
        /// </summary>
        private bool QueryCanExecute()
        {
            return IntuneProxyConnected && IntuneProxyAuthorized;
        }

        /// <summary>
        /// Within each group, kill-process is available only while skip-install is not enabled, and
        /// the reverse holds too. For example, with kill-process on and skip-install off,
        /// skip-install becomes unavailable and kill-process stays available. Both entries must
        /// exist in the list, or the FirstOrDefault result is null and the assignment throws. A
        /// null type, as passed from the constructor, handles both groups.
        /// </summary>
        private void ResolveConflictingAutoEnableOptions(string type = null)
        {
            if (string.IsNullOrEmpty(type) || type == "Update")
            {
                // If both the Updates options (Kill Processes && Skip Install) are checked the UI will return an error...
                UpdateAutoEnableOptions.FirstOrDefault(a => a.Option == nameof(CoreSettings.AutoEnrollKillProcessWin32ForUpdates)).OptionAvailable = !UpdateAutoEnableOptions.FirstOrDefault(a => a.Option == nameof(CoreSettings.AutoEnrollSkipInstallWin32ForUpdates)).Enabled;
                UpdateAutoEnableOptions.FirstOrDefault(a => a.Option == nameof(CoreSettings.AutoEnrollSkipInstallWin32ForUpdates)).OptionAvailable = !UpdateAutoEnableOptions.FirstOrDefault(a => a.Option == nameof(CoreSettings.AutoEnrollKillProcessWin32ForUpdates)).Enabled;
            }

            if (string.IsNullOrEmpty(type) || type == "Application")
            {
                // And the same for Applicatinos based Auto Enablement...
                ApplicationAutoEnableOptions.FirstOrDefault(a => a.Option == nameof(CoreSettings.AutoEnrollKillProcessWin32ForApplications)).OptionAvailable = !ApplicationAutoEnableOptions.FirstOrDefault(a => a.Option == nameof(CoreSettings.AutoEnrollSkipInstallWin32ForApplications)).Enabled;
                ApplicationAutoEnableOptions.FirstOrDefault(a => a.Option == nameof(CoreSettings.AutoEnrollSkipInstallWin32ForApplications)).OptionAvailable = !ApplicationAutoEnableOptions.FirstOrDefault(a => a.Option == nameof(CoreSettings.AutoEnrollKillProcessWin32ForApplications)).Enabled;
            }
        }

        /// <summary>
        /// For the apps passing ManagedAppFilter: none enabled gives false, all enabled gives true,
        /// a mix gives null, so 1 of 3 enabled gives null. An empty set gives false, because All is
        /// true on an empty sequence and the first test wins.
        /// </summary>
        private void SetSelectAllCheckbox()
        {
            AllAppsSelected = ManagedApps.Where(ManagedAppFilter).All(ma => !ma.IsAlreadyEnabled) ? false : ManagedApps.Where(ManagedAppFilter).All(ma => ma.IsAlreadyEnabled) ? true : (bool?) null;
        }

        /// <summary>
        /// Writes each option's Enabled flag back onto the Settings property of the same name; the
        /// ?. skips any option name with no matching property instead of throwing.
        /// </summary>
        private void UpdateOptionEnabled(string type = null)
        {
            if (string.IsNullOrEmpty(type) || type == "Update")
            {
                foreach (var option in UpdateAutoEnableOptions)
                {
                    Settings.GetType().GetProperty(option.Option)?.SetValue(Settings, option.Enabled);
                }
            }

            if (string.IsNullOrEmpty(type) || type == "Application")
            {
                foreach (var option in ApplicationAutoEnableOptions)
                {
                    Settings.GetType().GetProperty(option.Option)?.SetValue(Settings, option.Enabled);
                }
            }
        }

        /// <summary>
        /// Every wrapper in a group gets the same text, the count of enabled options in that group;
        /// 2 of 5 enabled shows "2 selected...".
        /// </summary>
        private void UpdateSelectionCounts(string type = null)
        {
            if (string.IsNullOrEmpty(type) || type == "Update")
            {
                var updateCount = UpdateAutoEnableOptions.Count(a => a.Enabled);

                foreach (var option in UpdateAutoEnableOptions)
                {
                    option.ComboboxDisplay = $"{updateCount} selected...";
                }
            }

            if (string.IsNullOrEmpty(type) || type == "Application")
            {
                var applicationCount = ApplicationAutoEnableOptions.Count(a => a.Enabled);

                foreach (var option in ApplicationAutoEnableOptions)
                {
                    option.ComboboxDisplay = $"{applicationCount} selected...";
                }
            }
        }

        /// <summary>
        /// One handler for the Settings, Filter and option wrappers that matches only on the
        /// property name, not on the sender. Names not listed are ignored, and these cases include
        /// none of the option wrappers' shown properties (Enabled, OptionAvailable,
        /// ComboboxDisplay). Threshold changes re-check OK, connection fields re-check Connect and
        /// OK, and filter fields re-check Apply and Clear.
        /// </summary>
        private void Wrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // Intune
                case nameof(IntuneProxyAuthorized):
                case nameof(IntuneProxyConnected):
                {
                    ((DelegateCommand) QueryCommand).RaiseCanExecuteChanged();
                    break;
                }
                // Settings

                // Win32 Threshold
                case nameof(Settings.AutoEnrollWin32Threshold):
                case nameof(Settings.AutoEnrollUpdatesWin32Threshold):
                {
                    ((DelegateCommand) OkCommand).RaiseCanExecuteChanged();
                    break;
                }
                // Intune Details
                case nameof(Settings.IntuneAuthority):
                {
                    ((DelegateCommand) ConnectCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand) OkCommand).RaiseCanExecuteChanged();
                    break;
                }
                case nameof(Settings.IntuneApplicationId):
                {
                    ((DelegateCommand) ConnectCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand) OkCommand).RaiseCanExecuteChanged();
                    break;
                }
                case nameof(Settings.IntuneApplicationSecret):
                {
                    ((DelegateCommand) ConnectCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand) OkCommand).RaiseCanExecuteChanged();
                    break;
                }

                // Filter
                case nameof(Filter.AppNameFilter):
                {
                    ((DelegateCommand) ApplyFilterCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand) ClearFilterCommand).RaiseCanExecuteChanged();
                    break;
                }
                case nameof(Filter.AppVendorFilter):
                {
                    ((DelegateCommand) ApplyFilterCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand) ClearFilterCommand).RaiseCanExecuteChanged();
                    break;
                }
                case nameof(Filter.AppCountFilter):
                {
                    ((DelegateCommand) ApplyFilterCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand) ClearFilterCommand).RaiseCanExecuteChanged();
                    break;
                }

                case nameof(Filter.AppEnabledFilter):
                {
                    ((DelegateCommand) ApplyFilterCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand) ClearFilterCommand).RaiseCanExecuteChanged();
                    break;
                }
            }
        }
    }
}
