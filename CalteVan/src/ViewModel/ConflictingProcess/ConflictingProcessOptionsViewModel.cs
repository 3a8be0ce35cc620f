using System;
using System.Windows.Input;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using PelbeFen;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CylaTra;
using CalteVan.DI;
using CalteVan.View;
using CalteVan.Wrapper;
using CalteVan.UIResources;
using CalteVan.ViewModel.ProcessList;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;
using evlaDex.Shared.Models;
using AlroRex.Factories;
using AlroRex.Services;
using CalteVan.View.ConflictingProcess;

namespace CalteVan.ViewModel.ConflictingProcess
{
    /// <summary>
    /// ViewModel for the Conflicting Process Options dialog
    /// </summary>
    public class ConflictingProcessOptionsViewModel : ViewModelBase
    {
        #region Initial Values

        private BlockingProcessManagementPolicyWrapper _policy;
        private Tenant _tenant;
        private string _companyLogoPath;
        private string _organizationName;
        private bool _isMultitenant;

        // Customization fields for publishing
        private string _customizedKillProcessList;
        private string _defaultKillProcessList;
        private string _customizedSkipProcessList;
        private string _defaultSkipProcessList;
        // True when the admin explicitly cleared the process list via Manage Process List, so the
        // effective list must stay empty instead of being re-seeded from the Skip/Kill default.
        private bool _processListExplicitlyCleared = false;
        private ProductType _productType;
        private bool IsIntuneProduct => _productType is ProductType.IntuneApp or ProductType.IntuneCustomApp or ProductType.IntuneWinGetApp
            or ProductType.IntuneUpdate or ProductType.IntuneCustomUpdate or ProductType.IntuneWinGetUpdate;
        private bool _allowProcessBlock;
        private bool _isUserBasedApp;
        private readonly ISubFormFactory _subFormFactory;
        private bool _enableProcessListCustomization;
        // WSUS max install time detected from ConfigMgr SUP settings (null if not connected or not resolved)
        private int? _wsusMaxInstallTimeMinutes;

        // Timeout-related fields (original values from constructor parameters)
        private int _maxTimeout;
        private string _maxRuntimeText;
        private string _timeoutLabelText;
        private string _timeoutInfoText;

        #endregion

        public ConflictingProcessOptionsViewModel(
            BlockingProcessManagementPolicy currentPolicy,
            string companyLogoPath,
            string organizationName,
            Tenant tenant,
            bool isMultitenant,
            ProductType productType,
            bool allowProcessBlock,
            bool isUserBasedApp,
            ISubFormFactory subFormFactory,
            IConfigMgrService configMgrService = null,
            IMessageDialogService messageDialogService = null,
            ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            _originalPolicyReference = currentPolicy;
            // The dialog edits a clone; the caller's policy is written back only in Ok(), so
            // Cancel leaves it untouched.
            _policy = new BlockingProcessManagementPolicyWrapper(currentPolicy.Clone());
            _companyLogoPath = companyLogoPath;
            _organizationName = organizationName;
            _originalTenantReference = tenant;
            // The tenant is cloned the same way and may be null; every later tenant access checks
            // for null or only runs when the tenant section is visible.
            _tenant = tenant?.Clone();
            _isMultitenant = isMultitenant;
            _productType = productType;
            _allowProcessBlock = allowProcessBlock;
            _isUserBasedApp = isUserBasedApp;
            _subFormFactory = subFormFactory;
            _configMgrService = configMgrService;
            MessageDialogService = messageDialogService;
            _enableProcessListCustomization = false;
            // This must run before InitializeTimeoutSettings, which reads the resolved WSUS value
            // to pick MaxTimeout.
            _wsusMaxInstallTimeMinutes = ResolveWsusMaxInstallTimeMinutes();

            // Commands must exist before UpdateUI, which casts each one to DelegateCommand and
            // raises CanExecuteChanged; running it earlier would throw on null.
            InitializeCommands();
            InitializeTimeoutSettings();
            // The handlers attach to the wrapper instances present now. If Policy,
            // NotificationPolicy or DeferPolicy is later replaced, the new object is not watched.
            WireUpPropertyChanged();
            UpdateUI();
        }

        public ConflictingProcessOptionsViewModel(
            BlockingProcessManagementPolicy currentPolicy,
            string companyLogoPath,
            string organizationName,
            string customizedKillProcessList,
            string defaultKillProcessList,
            string customizedSkipProcessList,
            string defaultSkipProcessList,
            Tenant tenant,
            bool isMultitenant,
            ProductType productType,
            bool allowProcessBlock,
            bool isUserBasedApp,
            ISubFormFactory subFormFactory,
            IConfigMgrService configMgrService = null,
            IMessageDialogService messageDialogService = null,
            ILoggerFactory loggerFactory = null) : this(currentPolicy, companyLogoPath, organizationName, tenant, isMultitenant, productType, allowProcessBlock, isUserBasedApp, subFormFactory, configMgrService, messageDialogService, loggerFactory)
        {
            // These fields are set after the chained constructor has already run UpdateUI with
            // empty lists and customization off, so validation and command states are computed
            // again below.
            _customizedKillProcessList = customizedKillProcessList;
            _defaultKillProcessList = defaultKillProcessList;
            _customizedSkipProcessList = customizedSkipProcessList;
            _defaultSkipProcessList = defaultSkipProcessList;
            _enableProcessListCustomization = true;
            // Unification has to come after the lists are assigned and customization is turned on;
            // otherwise it returns early and does nothing.
            UnifyCustomizedProcessLists();
            UpdateUI();
        }

        // Constructor with timeout support (for UI context from Publish or Deploy viewmodels)
        public ConflictingProcessOptionsViewModel(
            BlockingProcessManagementPolicy currentPolicy,
            string companyLogoPath,
            string organizationName,
            string customizedKillProcessList,
            string defaultKillProcessList,
            string customizedSkipProcessList,
            string defaultSkipProcessList,
            Tenant tenant,
            bool isMultitenant,
            ProductType productType,
            bool allowProcessBlock,
            bool isUserBasedApp,
            ISubFormFactory subFormFactory,
            int currentMaxRuntime,
            TordeNia.Intune.PublishingOptions publishingOptionsOverride,
            IConfigMgrService configMgrService = null,
            IMessageDialogService messageDialogService = null,
            ILoggerFactory loggerFactory = null)
            : this(currentPolicy, companyLogoPath, organizationName, customizedKillProcessList, defaultKillProcessList,
                   customizedSkipProcessList, defaultSkipProcessList, tenant, isMultitenant, productType,
                   allowProcessBlock, isUserBasedApp, subFormFactory, configMgrService, messageDialogService, loggerFactory)
        {
            // These are set last, after both chained constructors ran. Nothing computed during
            // construction depends on them; AdjustedMaxRuntime reads them only when it is
            // evaluated.
            _currentMaxRuntime = currentMaxRuntime;
            _publishingOptionsOverride = publishingOptionsOverride;
        }


        #region Properties

        public override string FeatureUsageKey => "ConflictingProcessOptions";

        public BlockingProcessManagementPolicyWrapper Policy
        {
            get { return _policy; }
            set { SetProperty(ref _policy, value); }
        }

        public Tenant Tenant
        {
            get { return _tenant; }
            set { SetProperty(ref _tenant, value); }
        }

        public string CompanyLogoPath
        {
            get { return _companyLogoPath; }
            set { SetProperty(ref _companyLogoPath, value); }
        }

        public string OrganizationName
        {
            get { return _organizationName; }
            set { SetProperty(ref _organizationName, value); }
        }

        public string CustomizedKillProcessList
        {
            get { return _customizedKillProcessList; }
            set { SetProperty(ref _customizedKillProcessList, value); }
        }

        public string CustomizedSkipProcessList
        {
            get { return _customizedSkipProcessList; }
            set { SetProperty(ref _customizedSkipProcessList, value); }
        }

        public bool EnableProcessListCustomization
        {
            get { return _enableProcessListCustomization; }
            private set { SetProperty(ref _enableProcessListCustomization, value); }
        }

        public int MaxTimeout
        {
            get { return _maxTimeout; }
            private set { SetProperty(ref _maxTimeout, value); }
        }

        public string MaxRuntimeText
        {
            get { return _maxRuntimeText; }
            private set { SetProperty(ref _maxRuntimeText, value); }
        }

        public string TimeoutLabelText
        {
            get { return _timeoutLabelText; }
            private set { SetProperty(ref _timeoutLabelText, value); }
        }

        public string TimeoutInfoText
        {
            get { return _timeoutInfoText; }
            private set { SetProperty(ref _timeoutInfoText, value); }
        }

        private bool _manageTenantSettingsVisible;
        public bool ManageTenantSettingsVisible
        {
            get { return _manageTenantSettingsVisible; }
            private set { SetProperty(ref _manageTenantSettingsVisible, value); }
        }

        public bool AllowProcessBlock
        {
            get { return _allowProcessBlock; }
            private set { SetProperty(ref _allowProcessBlock, value); }
        }

        public bool IsUserBasedApp
        {
            get { return _isUserBasedApp; }
            private set { SetProperty(ref _isUserBasedApp, value); }
        }

        public bool IsProcessListValid
        {
            get
            {
                // If process list customization is not enabled for the product type/deployment scenario,
                // validation always passes
                if (!EnableProcessListCustomization)
                {
                    return true;
                }

                // Skip policy: valid only if process list is explicitly non-empty
                if (Policy.Policy == BlockingProcessMgmtPolicy.Skip)
                {
                    // An explicitly cleared list stays invalid even when a default value
                    // exists.
                    return !_processListExplicitlyCleared &&
                           (!string.IsNullOrWhiteSpace(_defaultSkipProcessList) || !string.IsNullOrWhiteSpace(CustomizedSkipProcessList));
                }

                // Auto-close/Notify policies: valid only if process list is explicitly non-empty
                if (Policy.Policy == BlockingProcessMgmtPolicy.Kill ||
                    Policy.Policy == BlockingProcessMgmtPolicy.Notify)
                {
                    // An explicitly cleared list stays invalid even when a default value
                    // exists.
                    return !_processListExplicitlyCleared &&
                           (!string.IsNullOrWhiteSpace(_defaultKillProcessList) || !string.IsNullOrWhiteSpace(CustomizedKillProcessList));
                }

                // None policy or any unexpected policy value: always valid
                return true;
            }
        }

        /// <summary>
        /// Indicates whether to show the PreventConflictingProcessRestart warning.
        /// Only shown for UserBasedApp scenarios where prevention of conflicting process restart is enabled.
        /// </summary>
        public bool ShowPreventRestartWarning => IsUserBasedApp && Policy.PreventConflictingProcessRestart;

        /// <summary>
        /// Computes the minimum MaxRuntime required to accommodate a Notify policy's notification timeout.
        /// Only applies for Notify (not Kill/Skip), ConfigMgr and Intune product types.
        /// </summary>
        /// <returns>The adjusted MaxRuntime in minutes, or 0 if adjustment is not needed.</returns>
        public int AdjustedMaxRuntime
        {
            get
            {
                // Only apply timeout adjustment for Notify policy; Kill and Skip do not have notification timeouts
                if (Policy.Policy != BlockingProcessMgmtPolicy.Notify)
                {
                    _uiLogger?.LogDebug($"AdjustedMaxRuntime: skipping adjustment because Policy.Policy is '{Policy.Policy}' (not Notify); NotificationPolicy.TimeOut is not applicable.");
                    return 0;
                }

                // TimeOut is in seconds, and integer division drops the remainder. For example,
                // 5430 s gives 90 min, so 105 min are required with the buffer.
                int notificationMinutes = Policy.NotificationPolicy.TimeOut / 60;
                // A required value that is not above the current run time returns 0, which means
                // no adjustment is needed.
                int requiredMinutes = notificationMinutes + 15; // 15-min buffer

                if (_productType is ProductType.ConfigMgrApp or ProductType.ConfigMgrCustomApp or ProductType.ConfigMgrWinGetApp)
                {
                    if (requiredMinutes > _currentMaxRuntime)
                    {
                        // The ConfigMgr result is kept within 30..720 min. For example, 20
                        // required becomes 30, and a 12-hour notification (735 required) becomes
                        // 720.
                        int capped = Math.Min(Math.Max(requiredMinutes, 30), 720);
                        _uiLogger?.LogDebug($"AdjustedMaxRuntime: ConfigMgr Notify policy requires {requiredMinutes} min (current MaxRuntime={_currentMaxRuntime}); adjusting to {capped} min.");
                        return capped;
                    }
                }
                else if (IsIntuneProduct)
                {
                    // Intune: use publishingOptionsOverride if set (Deploy mode) or tenant default (Publish mode)
                    int currentIntuneMaxRuntime = _publishingOptionsOverride?.MaxRunTime ?? _tenant?.PublishingSettings?.MaxRunTime ?? 0;
                    if (requiredMinutes > currentIntuneMaxRuntime)
                    {
                        // The Intune result is kept within 30..1440 min, which is the fixed Intune
                        // run time.
                        int capped = Math.Min(Math.Max(requiredMinutes, 30), 1440);
                        _uiLogger?.LogDebug($"AdjustedMaxRuntime: Intune Notify policy requires {requiredMinutes} min (applicable MaxRuntime={currentIntuneMaxRuntime}); adjusting to {capped} min.");
                        return capped;
                    }
                }

                return 0;
            }
        }


        private TordeNia.Intune.PublishingOptions _publishingOptionsOverride;
        public TordeNia.Intune.PublishingOptions PublishingOptionsOverride
        {
            get
            {
                // The getter has side effects: for Intune it may clone the tenant publishing
                // settings and overwrite MaxRunTime each time it is read.
                if (IsIntuneProduct)
                {
                    // AdjustedMaxRuntime is evaluated twice here; both reads see the same state,
                    // so the value written matches the value tested.
                    if (AdjustedMaxRuntime > 0)
                    {
                        if (_publishingOptionsOverride == null)
                        {
                            // With no override and no tenant settings, the getter stays null even
                            // when an adjustment is needed.
                            if (_tenant?.PublishingSettings != null)
                            {
                                _publishingOptionsOverride = _tenant.PublishingSettings.Clone();
                            }
                        }
                        if (_publishingOptionsOverride != null)
                        {
                            _publishingOptionsOverride.MaxRunTime = AdjustedMaxRuntime;
                        }
                    }
                }
                return _publishingOptionsOverride;
            }
        }

        // Internal field tracks the max runtime for ConfigMgr apps
        private int _currentMaxRuntime;

        #endregion

        #region Settings

        // The currently running, un-modified origin instance
        private readonly BlockingProcessManagementPolicy _originalPolicyReference;
        private readonly Tenant _originalTenantReference;
        // IConfigMgrService is optional — only used to resolve the WSUS SUP max install time when the
        // product type is WSUS; callers that do not pass it fall back to a conservative default.
        private readonly IConfigMgrService _configMgrService;

        #endregion

        #region Commands

        public ICommand ManageProcessListCommand { get; private set; }
        public ICommand ManageDefaultSettingsCommand { get; private set; }
        public ICommand ManageTenantSettingsCommand { get; private set; }
        public ICommand OkCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }

        #endregion

        #region Command Implementations

        private void InitializeCommands()
        {
            ManageProcessListCommand = new DelegateCommand(ManageProcessList, CanManageProcessList);
            ManageDefaultSettingsCommand = new DelegateCommand(ManageDefaultSettings);
            ManageTenantSettingsCommand = new DelegateCommand(ManageTenantSettings, CanManageTenantSettings);
            // OK stays disabled while the process list is invalid. UpdateUI must be called after
            // any list or policy change to refresh it.
            OkCommand = new DelegateCommand(Ok, () => IsProcessListValid);
            CancelCommand = new DelegateCommand(Cancel);
        }

        private void WireUpPropertyChanged()
        {
            Policy.PropertyChanged += (s, e) =>
            {
                // Only a change to the top-level policy re-unifies the lists, so switching between
                // Skip and Kill/Notify finds both columns already filled.
                if (e.PropertyName == nameof(Policy))
                {
                    UnifyCustomizedProcessLists();
                    UpdateUI();
                }
                else if (e.PropertyName == nameof(Policy.PreventConflictingProcessRestart))
                {
                    RaisePropertyChanged(nameof(ShowPreventRestartWarning));
                }
            };

            if (Policy.NotificationPolicy != null)
            {
                Policy.NotificationPolicy.PropertyChanged += (s, e) =>
                {
                    if (e.PropertyName == nameof(Policy.NotificationPolicy.Policy))
                    {
                        UpdateUI();
                    }
                };

                if (Policy.NotificationPolicy.DeferPolicy != null)
                {
                    Policy.NotificationPolicy.DeferPolicy.PropertyChanged += (s, e) =>
                    {
                        // Any defer-policy property change refreshes validation and command
                        // states.
                        UpdateUI();
                    };
                }
            }
        }

        private bool CanManageProcessList()
        {
            // Only enabled when customization is allowed and policy is Skip, Kill, or Notify
            return EnableProcessListCustomization &&
                   Policy.Policy != BlockingProcessMgmtPolicy.None;
        }

        private bool CanManageTenantSettings()
        {
            return ManageTenantSettingsVisible;
        }

        private int? ResolveWsusMaxInstallTimeMinutes()
        {
            // Only WSUS needs this value. Other product types get null and ignore it.
            if (_productType is not (ProductType.WsusUpdate or ProductType.WsusCustomUpdate)) return null;

            try
            {
                // Without a service or a connection the value is null, which later selects the
                // 5-minute WSUS default.
                if (_configMgrService == null || !_configMgrService.IsConnected()) return null;

                var sup = _configMgrService.GetWsusSyncManagerConfig();
                return sup?.MaxInstallTimeUpdateMinutes;
            }
            catch (Exception ex)
            {
                // A failed read is logged and treated as unresolved, so construction never fails
                // because of ConfigMgr.
                _uiLogger?.LogException("while reading WSUS max install time from ConfigMgr for notification timeout", ex);
                return null;
            }
        }

        private void InitializeTimeoutSettings()
        {
            // Set max timeout based on product type
            // These match the values from ScriptRunnerViewModelBase which is the UI source of truth
            switch (_productType)
            {
                case ProductType.ConfigMgrApp:
                case ProductType.ConfigMgrCustomApp:
                case ProductType.ConfigMgrWinGetApp:
                    // 705 = 720 (the ConfigMgr maximum) − 15, so the notification ends before the
                    // run time limit.
                    MaxTimeout = 705; // 12 hours (with 15 min buffer)
                    MaxRuntimeText = $"Use maximum runtime of {705} minutes for ConfigMgr applications.";
                    TimeoutLabelText = $"minutes. (ConfigMgr Maximum: {705} minutes)";
                    TimeoutInfoText = "A 15-minute buffer is reserved so the notification closes before the ConfigMgr application run time limit fires. " +
                                      $"The maximum configurable run time for ConfigMgr applications is {720} minutes.";
                    break;
                case ProductType.IntuneApp:
                case ProductType.IntuneCustomApp:
                case ProductType.IntuneWinGetApp:
                case ProductType.IntuneUpdate:
                case ProductType.IntuneCustomUpdate:
                case ProductType.IntuneWinGetUpdate:
                    // 1425 = 1440 (the fixed Intune run time) − 15.
                    MaxTimeout = 1425; // 23 hours, 45 min with 15 min buffer
                    MaxRuntimeText = $"Use RallaTix recommended max runtime of 105 minutes for Intune Apps and Updates.";
                    TimeoutLabelText = $"minutes. (Intune Maximum: {1425} minutes).";
                    TimeoutInfoText = "A 15-minute buffer is reserved so the notification closes before the Intune run time limit fires. " +
                                      $"Intune Win32 applications have a non-configurable run time of {1440} minutes. " +
                                      $"RallaTix recommends a timeout of 105 minutes (120 minutes minus a 15-minute buffer).";
                    break;
                case ProductType.WsusUpdate:
                case ProductType.WsusCustomUpdate:
                    // If ConfigMgr is connected, read the actual WSUS max install time from SUP settings
                    if (_wsusMaxInstallTimeMinutes.HasValue)
                    {
                        // This keeps the 15-minute buffer with a floor of 5. For example, 180
                        // gives 165, and 12 gives 5 instead of −3.
                        int subtracted = Math.Max(_wsusMaxInstallTimeMinutes.Value - 15, 5);
                        MaxTimeout = subtracted;
                        MaxRuntimeText = $"Use maximum runtime of {subtracted} minutes for WSUS updates (from ConfigMgr SUP settings).";
                        TimeoutLabelText = $"minutes. (WSUS Maximum: {subtracted} minutes)";
                        TimeoutInfoText = "A 15-minute buffer is reserved so the notification closes before the WSUS install timeout fires. " +
                                          $"The maximum install time for WSUS updates from your ConfigMgr SUP settings is {_wsusMaxInstallTimeMinutes.Value} minutes.";
                    }
                    else
                    {
                        MaxTimeout = 5; // Conservative minimum when ConfigMgr is not connected
                        MaxRuntimeText = $"Use maximum runtime of {5} minutes for WSUS updates.";
                        TimeoutLabelText = $"minutes. (WSUS Maximum: {5} minutes)";
                        TimeoutInfoText = "ConfigMgr is not connected - using a conservative default notification maximum of " +
                                          $"{5} minutes. " +
                                          "Connect to ConfigMgr to read the actual SUP maximum install time.";
                    }
                    // Other product types keep the defaults: MaxTimeout 0 and null texts.
                    break;
            }

            // Update ManageTenantSettingsVisible
            UpdateManageTenantSettingsVisibility();
        }

        private void UpdateUI()
        {
            RaisePropertyChanged(nameof(IsProcessListValid));
            RaisePropertyChanged(nameof(ShowPreventRestartWarning));
            // UpdateUI refreshes the tenant-settings visibility before raising CanExecuteChanged,
            // because CanManageTenantSettings reads it.
            UpdateManageTenantSettingsVisibility();

            // Refresh canExecute states for all commands
            ((DelegateCommand)ManageProcessListCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ManageDefaultSettingsCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ManageTenantSettingsCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
        }

        private void UpdateManageTenantSettingsVisibility()
        {
            // Show when multitenant AND applyToAllTenants=false (and it's Intune product type)
            bool shouldShow = false;
            if (IsIntuneProduct)
            {
                // The tenant-settings button shows only for a multitenant Intune app with a
                // tenant, which is why ManageTenantSettings can use Tenant.Id directly.
                if (_isMultitenant && Tenant != null)
                {
                    shouldShow = true;
                }
            }
            ManageTenantSettingsVisible = shouldShow;
        }

        // Vendor-neutral unified process-list handler.
        // Opens the single ManageProcessListView for both the Skip and Kill/Notify contexts;
        // the view picks the title and list-level option set based on the effective policy.
        private void ManageProcessList()
        {
            string currentList = string.Empty;
            string defaultList = string.Empty;

            // A None policy leaves both lists empty, though the command is disabled in that case
            // anyway.
            if (Policy.Policy == BlockingProcessMgmtPolicy.Skip)
            {
                currentList = CustomizedSkipProcessList;
                defaultList = _defaultSkipProcessList;
            }
            else if (Policy.Policy == BlockingProcessMgmtPolicy.Kill ||
                     Policy.Policy == BlockingProcessMgmtPolicy.Notify)
            {
                currentList = CustomizedKillProcessList;
                defaultList = _defaultKillProcessList;
            }

            // Passing the cleared flag lets the view show an intentionally empty list instead of
            // re-seeding it from the default.
            var manageProcessListView = _subFormFactory.CreateManageProcessListView(currentList, defaultList, _processListExplicitlyCleared).OwnedBy(this);
            if (manageProcessListView.ShowDialog() == true)
            {
                var vm = manageProcessListView.DataContext as ManageProcessListViewModel;
                // The list counts as cleared only when the dialog's item list is empty, not when
                // the returned string is blank.
                ApplyEditedProcessList(vm.CustomizedProcessList, vm.Items.Count == 0);
            }
        }

        // Pure application logic only — the dialog open lives in ManageProcessList()
        // (PRINCIPLES: ViewModel only handles application logic).
        internal void ApplyEditedProcessList(string editedProcessList, bool listIsEmpty)
        {
            // An admin clear is an explicit decision: remember it (and later possibly
            // re-add processes) rather than snapping back to the Skip/Kill default.
            _processListExplicitlyCleared = listIsEmpty;

            // Apply the edited list to both Skip and Kill — whichever policy the user activates next is
            // already consistent, so switching Auto-close/Notify <-> Skip never leaves the other stale.
            CustomizedSkipProcessList = editedProcessList;
            CustomizedKillProcessList = editedProcessList;

            UpdateUI();
        }

        // Keep CustomizedSkipProcessList and CustomizedKillProcessList equal whenever at least one is
        // non-empty. The two columns are independent but the point of the unified Manage Process List
        // view is that it manages one process list: an edit applies to both, and any inherited (default)
        // list seeds both. This makes any policy switch consistent — including switching from a policy
        // that stores its list in the other column, and a policy that deliberately has no list (None,
        // Proceed) — so the user never sees an empty/None/Proceed hint after managing the list.
        private void UnifyCustomizedProcessLists()
        {
            if (!EnableProcessListCustomization)
                return;

            // An explicit Manage Process List clear is respected: the unified list stays empty
            // — only a fresh, non-empty inherited/edited list may re-seed the other column.
            if (_processListExplicitlyCleared)
                return;

            // The effective list is the customized one if it is not whitespace, otherwise the
            // default. The seeded value is stored as a customized value, so it may copy a default
            // into the customized column.
            string effectiveSkip = !string.IsNullOrWhiteSpace(_customizedSkipProcessList)
                ? _customizedSkipProcessList
                : _defaultSkipProcessList;

            string effectiveKill = !string.IsNullOrWhiteSpace(_customizedKillProcessList)
                ? _customizedKillProcessList
                : _defaultKillProcessList;

            // When both effective lists are non-empty, or both are empty, nothing changes, so
            // differing non-empty lists are never overwritten.
            if (string.IsNullOrWhiteSpace(effectiveKill) && !string.IsNullOrWhiteSpace(effectiveSkip))
            {
                _uiLogger?.LogDebug(
                    "[MCP] Auto-close/Notify has no process list; seeding it from the effective Skip list ('" + effectiveSkip + "') " +
                    "so changing the policy does not clear the configured processes or raise a false validation error (Bug 46939).");
                CustomizedKillProcessList = effectiveSkip;
            }
            else if (string.IsNullOrWhiteSpace(effectiveSkip) && !string.IsNullOrWhiteSpace(effectiveKill))
            {
                _uiLogger?.LogDebug(
                    "[MCP] Skip has no process list; seeding it from the effective Auto-close/Notify list ('" + effectiveKill + "') " +
                    "so changing the policy does not clear the configured processes or raise a false validation error (Bug 46939).");
                CustomizedSkipProcessList = effectiveKill;
            }
        }

        private void ManageDefaultSettings()
        {
            // Get current global defer settings from notification policy
            evlaDex.Shared.Enums.ScriptRunnerEnums.DeferPolicy deferPolicy = Policy.NotificationPolicy.DeferPolicy.Policy;
            int deferCount = Policy.NotificationPolicy.DeferPolicy.DeferCount;
            int deadline = Policy.NotificationPolicy.DeferPolicy.Deadline;
            DeferPolicyDefaultAction defaultAction = Policy.NotificationPolicy.DeferPolicy.DefaultAction;

            // Load global settings from Notification Localizations\GlobalSettings.xml
            LocalizedNotificationSettingsCollection collection = LoadGlobalNotificationLocalization();

            // Pass the current context (no tenant for Global Settings)
            var manageDefaultsView = _subFormFactory.CreateConflictingProcessGlobalSettingsView(
                CompanyLogoPath, OrganizationName, collection, deferPolicy, deferCount, deadline, defaultAction, null, false).OwnedBy(this);

            if (manageDefaultsView.ShowDialog() == true)
            {
                // Take over the company logo and organization name chosen in the dialog
                var vm = manageDefaultsView.ViewModel;
                CompanyLogoPath = vm.GetCompanyLogoPath();
                OrganizationName = vm.GetOrganizationName();
            }
        }

        private void ManageTenantSettings()
        {
            // Pass tenant-specific context so the dialog can only modify tenant settings
            evlaDex.Shared.Enums.ScriptRunnerEnums.DeferPolicy deferPolicy = Policy.NotificationPolicy.DeferPolicy.Policy;
            int deferCount = Policy.NotificationPolicy.DeferPolicy.DeferCount;
            int deadline = Policy.NotificationPolicy.DeferPolicy.Deadline;
            DeferPolicyDefaultAction defaultAction = Policy.NotificationPolicy.DeferPolicy.DefaultAction;

            // Load tenant-specific notification localization
            LocalizedNotificationSettingsCollection collection = LoadTenantNotificationLocalization(Tenant.Id);

            _uiLogger?.LogDebug(
                $"[TenantBranding] ManageTenantSettings open: tenantId={Tenant?.Id} " +
                $"override={Tenant?.OverrideCompanyLogoPath} path='{Tenant?.CompanyLogoPath}' " +
                $"orgName='{Tenant?.OrganizationName}' overrideLocalization={Tenant?.OverrideEnduserNotificationLocalization}.");

            // True selects tenant mode; the dialog edits its own tenant copy and returns it
            // through its ViewModel.
            var manageDefaultsView = _subFormFactory.CreateConflictingProcessGlobalSettingsView(
                CompanyLogoPath, OrganizationName, collection, deferPolicy, deferCount, deadline, defaultAction, Tenant, true).OwnedBy(this);

            bool? dialogResult = manageDefaultsView.ShowDialog();

            if (dialogResult == true)
            {
                ApplyTenantSettingsResult(manageDefaultsView.ViewModel?.Tenant);
            }
            else
            {
                // Cancel or close without OK: the dialog edits its own clone of the tenant
                // (_context), so the parent aggregate stays untouched — log only, no commit
                // (invariant: on cancel originalTenant.CompanyLogoPath == original).
                _uiLogger?.LogDebug(
                    $"[TenantBranding] ManageTenantSettings cancelled: tenantId={Tenant?.Id}; tenant branding unchanged.");
            }
        }

        // Pure application logic only — the dialog open lives in ManageTenantSettings()
        // (PRINCIPLES: ViewModel only handles application logic).
        internal void ApplyTenantSettingsResult(Tenant updatedTenant)
        {
            // Either tenant may be null, for example a dialog without a ViewModel. In that case
            // nothing is copied and the working clone keeps its previous values.
            if (updatedTenant == null || Tenant == null) return;

            // Persist the tenant branding / notification-localization / intent-memory changes the
            // dialog made to this dialog's working Tenant clone, so TenantManagementVM and the
            // enduser notification resolver read the saved values.
            Tenant.OverrideCompanyLogoPath = updatedTenant.OverrideCompanyLogoPath;
            Tenant.CompanyLogoPath = updatedTenant.CompanyLogoPath;
            Tenant.OrganizationName = updatedTenant.OrganizationName;
            Tenant.OverrideEnduserNotificationLocalization = updatedTenant.OverrideEnduserNotificationLocalization;
            Tenant.LastSelectedNotificationIntent = updatedTenant.LastSelectedNotificationIntent;
            Tenant.LastSelectedNotificationLanguage = updatedTenant.LastSelectedNotificationLanguage;

            _uiLogger?.LogDebug(
                $"[TenantBranding] ManageTenantSettings saved: tenantId={Tenant.Id} " +
                $"override={Tenant.OverrideCompanyLogoPath} path='{Tenant.CompanyLogoPath}' " +
                $"orgName='{Tenant.OrganizationName}' overrideLocalization={Tenant.OverrideEnduserNotificationLocalization} " +
                $"lastIntent={Tenant.LastSelectedNotificationIntent} lastLanguage='{Tenant.LastSelectedNotificationLanguage}'.");
        }

        /// <summary>
        /// Load global notification localization from Notification Localizations\GlobalSettings.xml
        /// </summary>
        private LocalizedNotificationSettingsCollection LoadGlobalNotificationLocalization()
        {
            try
            {
                // The path is relative to the process's current directory, not the assembly
                // location.
                string filePath = System.IO.Path.Combine(
                    CylaTra.FileSystem.GetCurrentDirectory(),
                    "Notification Localizations",
                    "GlobalSettings.xml");

                if (System.IO.File.Exists(filePath))
                {
                    return new LocalizedNotificationSettingsCollection(filePath);
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error loading global notification localization", ex);
            }
            // A missing or unreadable file yields an empty collection, never null, so the dialog
            // always gets a collection.
            return new LocalizedNotificationSettingsCollection();
        }

        /// <summary>
        /// Load tenant-specific notification localization from Notification Localizations\{tenantId}.xml
        /// </summary>
        private LocalizedNotificationSettingsCollection LoadTenantNotificationLocalization(Guid tenantId)
        {
            try
            {
                // Each tenant has its own file named by the tenant GUID in default "D" format.
                string filePath = System.IO.Path.Combine(
                    CylaTra.FileSystem.GetCurrentDirectory(),
                    "Notification Localizations",
                    $"{tenantId}.xml");

                if (System.IO.File.Exists(filePath))
                {
                    return new LocalizedNotificationSettingsCollection(filePath);
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"Error loading tenant notification localization for {tenantId}", ex);
            }
            return new LocalizedNotificationSettingsCollection();
        }

        private void Ok()
        {
            // Save changes to the original policy
            _originalPolicyReference.Policy = Policy.Policy;
            _originalPolicyReference.PreventConflictingProcessRestart = Policy.PreventConflictingProcessRestart;
            _originalPolicyReference.NotificationPolicy.TimeOut = Policy.NotificationPolicy.TimeOut;
            _originalPolicyReference.NotificationPolicy.TimeOutUseMaxRuntime = Policy.NotificationPolicy.TimeOutUseMaxRuntime;
            _originalPolicyReference.NotificationPolicy.Policy = Policy.NotificationPolicy.Policy;
            _originalPolicyReference.NotificationPolicy.FocusAssistPolicy = Policy.NotificationPolicy.FocusAssistPolicy;
            _originalPolicyReference.NotificationPolicy.DeferPolicy.Policy = Policy.NotificationPolicy.DeferPolicy.Policy;
            _originalPolicyReference.NotificationPolicy.DeferPolicy.DefaultAction = Policy.NotificationPolicy.DeferPolicy.DefaultAction;
            _originalPolicyReference.NotificationPolicy.DeferPolicy.DeferCount = Policy.NotificationPolicy.DeferPolicy.DeferCount;
            _originalPolicyReference.NotificationPolicy.DeferPolicy.Deadline = Policy.NotificationPolicy.DeferPolicy.Deadline;

            // Tenant changes were already applied to the working tenant clone on a successful
            // Manage Tenant Settings dialog OK (ApplyTenantSettingsResult).
            if (_originalTenantReference != null && _tenant != null)
            {
                // When Intune only: copy local tenant changes to original reference
                if (IsIntuneProduct)
                {
                    _originalTenantReference.CompanyLogoPath = _tenant.CompanyLogoPath;
                    _originalTenantReference.OrganizationName = _tenant.OrganizationName;
                    _originalTenantReference.OverrideCompanyLogoPath = _tenant.OverrideCompanyLogoPath;
                    _originalTenantReference.OverrideEnduserNotificationLocalization = _tenant.OverrideEnduserNotificationLocalization;
                    _originalTenantReference.LastSelectedNotificationIntent = _tenant.LastSelectedNotificationIntent;
                    _originalTenantReference.LastSelectedNotificationLanguage = _tenant.LastSelectedNotificationLanguage;

                    _uiLogger?.LogDebug(
                        $"[TenantBranding] Committed tenant branding to original tenant: tenantId={_originalTenantReference.Id} " +
                        $"override={_originalTenantReference.OverrideCompanyLogoPath} path='{_originalTenantReference.CompanyLogoPath}' " +
                        $"orgName='{_originalTenantReference.OrganizationName}' overrideLocalization={_originalTenantReference.OverrideEnduserNotificationLocalization} " +
                        $"lastIntent={_originalTenantReference.LastSelectedNotificationIntent} lastLanguage='{_originalTenantReference.LastSelectedNotificationLanguage}'.");
                }
            }

            // Setting DialogResult closes the dialog; it is set after all write-back is done.
            DialogResult = true;
        }

        private void Cancel()
        {
            DialogResult = false;
        }

        #endregion

    }
}
