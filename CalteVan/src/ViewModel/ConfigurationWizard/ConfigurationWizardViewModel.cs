namespace CalteVan.ViewModel.ConfigurationWizard
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Threading;
    using CalteVan.UIResources;
    using CalteVan.Helpers;
    using CalteVan.DI;
    using CalteVan.Services;
    using CalteVan.View;
    using CalteVan.View.ConfigurationWizard;
    using CalteVan.ViewModel.ConfigMgr;
    using AlroRex.Repositories.Interfaces;
    using AlroRex.UI.Services;
    using TordeNia;
    using TordeNia.Intune;
    using static PelbeFen.Enums;
    using evlaDex.Shared.Enums;
    using static evlaDex.Shared.Enums.ScriptRunnerEnums;
    using AlroRex.Services.Interfaces;
    using velveren.Logger.Extensions;
    using AlroRex.ConfigApi.Client.Interfaces;
    using AlroRex.Factories;

    /// <summary>
    /// Drives the multi-target <see cref="ConfigurationWizardView"/>. One ViewModel
    /// instance owns every fully loaded child target (the Base Configuration plus
    /// each additional configuration), keeping each one's display fields and
    /// <see cref="RightClickOptions"/> in memory while the window is open so switching
    /// targets is instant. Edits are collected into a
    /// <see cref="ConfigurationWizardCommitPlan"/> for the host to commit.
    /// </summary>
    public class ConfigurationWizardViewModel : ViewModelBase
    {
        // One wizard-owned set of child ViewModels plus the RCO each one mutates.
        private sealed class WizardTargetEntry
        {
            public RightClickOptions Rco { get; set; }
            public ConfigurationWizardGeneralTabViewModel GeneralTab { get; set; }
            public ConfigMgrAppRetentionOptionsViewModel ConfigMgrTab { get; set; }
            public CustomAppPropertiesViewModel WsusTab { get; set; }
            public CustomAppPropertiesViewModel IntuneTab { get; set; }
            public UserExperienceViewModel AppExperienceTab { get; set; }
            public CustomAppPropertiesViewModel ConfigMgrCustomAppPropertiesTab { get; set; }
            public ManageScriptsViewModel ScriptsTab { get; set; }
            public CustomAppPropertiesViewModel IntuneCustomAppPropertiesTab { get; set; }
            public ConfigurationWizardSccmAdvancedTabViewModel SccmAdvancedTab { get; set; }
            public ConfigurationWizardIntuneAdvancedTabViewModel IntuneAdvancedTab { get; set; }

            /// <summary>
            /// Every tab on this configuration, in section order, with its name for
            /// reporting. Validation walks this, so adding a tab here gives it one
            /// place to be checked.
            /// </summary>
            public IEnumerable<KeyValuePair<string, ViewModelBase>> EnumerateTabs()
            {
                var tabs = new[]
                {
                    new KeyValuePair<string, ViewModelBase>("General", GeneralTab),
                    new KeyValuePair<string, ViewModelBase>("Manage Return Codes", GeneralTab?.ReturnCodesTab),
                    new KeyValuePair<string, ViewModelBase>(
                        "Manage Logging",
                        GeneralTab?.IsLoggingApplicable == true ? GeneralTab.LoggingTab : null),
                    new KeyValuePair<string, ViewModelBase>("Update Mode & Retention", ConfigMgrTab),
                    new KeyValuePair<string, ViewModelBase>("WSUS Naming Convention", WsusTab),
                    new KeyValuePair<string, ViewModelBase>("Intune Naming Convention", IntuneTab),
                    new KeyValuePair<string, ViewModelBase>("App Experience", AppExperienceTab),
                    new KeyValuePair<string, ViewModelBase>("Custom App Properties", ConfigMgrCustomAppPropertiesTab),
                    new KeyValuePair<string, ViewModelBase>("Scripts", ScriptsTab),
                    new KeyValuePair<string, ViewModelBase>("Intune App Properties", IntuneCustomAppPropertiesTab),
                    new KeyValuePair<string, ViewModelBase>("SCCM Advanced", SccmAdvancedTab),
                    new KeyValuePair<string, ViewModelBase>("Intune Advanced", IntuneAdvancedTab)
                };

                // Tabs the wizard did not build stay null and are dropped, so validation never
                // sees a null view model.
                return tabs.Where(tab => tab.Value != null);
            }

            public bool IsPreloaded { get; set; }
            public Task PreloadTask { get; set; }

            /// <summary>
            /// A signature of the just-preloaded state, snapshotted the moment preload
            /// finishes. A target becomes promptable dirty only when its current state's
            /// signature differs from this, so merely having a target preloaded never
            /// dirties the dialog.
            /// </summary>
            public string BaselineSignature { get; set; }
        }

        private readonly Dictionary<ConfigurationWizardTarget, WizardTargetEntry> _entries =
            new Dictionary<ConfigurationWizardTarget, WizardTargetEntry>();

        private readonly Product _product;

        // Display name for bulk (no specific product) scopes. Only used when _product is null.
        private readonly string _scopeDisplayName;

        private readonly Func<Guid?, RightClickOptions> _resolveRco;

        // Product-scope Defaults floor for a newly added configuration, independent of
        // the base target.
        private readonly Func<RightClickOptions> _resolveNewConfigurationFloor;
        private readonly Func<Guid?, ConfigurationWizardQuickFlagCallbacks> _quickFlagCallbacksFactory;
        private readonly Func<string, string> _validateExistingName;
        private readonly int _globalDelayValue;
        private readonly bool _isMstFileApplicable;
        private readonly bool _useProgramDataForLogging;
        // Session-level execution behavior default for a new product-scoped
        // configuration when the product has no persisted override.
        private readonly InstallationBehavior? _installationBehaviorOverride;
        // Backs the lazy creation of the dialog-returning panes (Win32 Overrides,
        // Assignments) shared by the per-configuration Advanced tabs. Null when the
        // host that opened the wizard does not supply one; each tab then simply omits
        // its dialog-backed pane.
        private readonly ISubFormFactory _subFormFactory;
        private readonly SupportedProductTarget _supportedProductTarget;
        private readonly ProductType _productType;

        // The tenant the Intune Advanced tabs manage metadata for. Null when Intune
        // isn't in play; that one state gates both the tab's visibility and every
        // selector's availability, so no tab needs a whole-tenant flag of its own.
        private readonly Tenant _currentTenant;
        private readonly IPackageRepository _packageRepository;
        private readonly IProgressService _progressService;
        private readonly bool _isApplicationRequirementsApplicable;
        private readonly bool _showIntuneAssignmentsAzureFilters;

        private readonly ICoreSettingsService _coreSettingsService;
        private readonly bool _isMultitenantEnabled;
        private readonly bool? _deleteShortcutApplicableOverride;
        private readonly bool? _disableSelfUpdaterApplicableOverride;
        private readonly bool? _loggingApplicableOverride;
        private readonly IConfigurationDeletionService _configurationDeletionService;

        // Forwarded to every ManageScriptsViewModel this window creates so any script
        // checkbox that needs server-backed enablement can be wired with one line;
        // passing it down is what keeps that line working, not a second construction.
        private readonly IAdditionalContentClient _additionalContentClient;

        // Forwarded to every scripts tab this window creates, same as
        // _additionalContentClient above; left null, a tab's check boxes come up
        // disabled rather than missing.
        private readonly IAdditionalContentRepository _additionalContentRepository;
        private readonly ILoggerFactory _loggerFactory;
        private readonly Action<ConfigurationWizardCommitPlan> _commitPlan;
        private readonly Dictionary<ConfigurationWizardTarget, RightClickOptions> _draftSeedRco =
            new Dictionary<ConfigurationWizardTarget, RightClickOptions>();
        // The name each target was last renamed to, so identities that followed an
        // earlier rename keep following the next one.
        private readonly Dictionary<ConfigurationWizardTarget, string> _lastRenamedNames =
            new Dictionary<ConfigurationWizardTarget, string>();
        /// <summary>
        /// Holds every object given a change handler, so repeats are skipped and
        /// StopWatchingForChanges can detach them all.
        /// </summary>
        private readonly HashSet<object> _watched = new HashSet<object>();
        private bool _trackChanges;
        private bool _explicitDirty;
        private bool _hasPendingChanges;

        // Maximum length of any stored configuration name (shared by rename and draft-creation
        // validation, which both persist the name to the database).
        public const int ConfigurationNameMaxLength = 64;

        public override string FeatureUsageKey => "ConfigurationWizard";

        public ConfigurationWizardViewModel(
            Product product,
            ProductConfiguration initialConfiguration,
            ConfigurationWizardTab initialTab,
            Func<Guid?, RightClickOptions> resolveRco,
            Func<string, string> validateExistingName,
            int globalDelayValue,
            bool showConfigMgrTab,
            bool isMstFileApplicable,
            bool showWsusTab = false,
            bool showIntuneTab = false,
            bool useProgramDataForLogging = false,
            IValidationService validationService = null,
            IMessageDialogService messageDialogService = null,
            string scopeDisplayName = null,
            InstallationBehavior? installationBehaviorOverride = null,
            bool? showAppExperienceTab = null,
            bool? showConfigMgrCustomAppPropertiesTab = null,
            Func<Guid?, ConfigurationWizardQuickFlagCallbacks> quickFlagCallbacksFactory = null,
            ISubFormFactory subFormFactory = null,
            SupportedProductTarget supportedProductTarget = default,
            ProductType productType = ProductType.Unknown,
            Tenant currentTenant = null,
            IPackageRepository packageRepository = null,
            IProgressService progressService = null,
            bool showScriptsTab = false,
            bool? showIntuneCustomAppPropertiesTab = null,
            bool showSccmAdvancedTab = false,
            bool showIntuneAdvancedTab = false,
            bool isApplicationRequirementsApplicable = false,
            bool showIntuneAssignmentsAzureFilters = false,
            ICoreSettingsService coreSettingsService = null,
            bool isMultitenantEnabled = false,
            bool? deleteShortcutApplicableOverride = null,
            bool? disableSelfUpdaterApplicableOverride = null,
            bool? loggingApplicableOverride = null,
            IConfigurationDeletionService configurationDeletionService = null,
            // The license side of the optional-download pipeline; every
            // ManageScriptsViewModel this window creates is handed it so the tab's
            // check boxes can be wired. Optional; without it the check boxes simply
            // stay disabled.
            IAdditionalContentClient additionalContentClient = null,
            // The machine-local half of the optional-download pipeline: every tab below is
            // handed it with the license client so a package already on this machine
            // enables the check box instead of asking for a license. Optional; left
            // null, every such package reads as absent.
            IAdditionalContentRepository additionalContentRepository = null,
            ILoggerFactory loggerFactory = null,
            // Executes a confirmed commit plan after final pre-commit validation. Null
            // keeps the wizard in OK-only mode for callers/tests that have no save target.
            Action<ConfigurationWizardCommitPlan> commitPlan = null,
            Func<RightClickOptions> resolveNewConfigurationFloor = null)
            : base(loggerFactory)
        {
            this.ValidationService = validationService;
            this.MessageDialogService = messageDialogService;

            // The "no specific product" (bulk scope) path needs a display name because
            // there's no Product carrying one. Fail fast rather than silently rendering
            // an empty window title.
            if (product == null && string.IsNullOrWhiteSpace(scopeDisplayName))
            {
                throw new ArgumentException(
                    "scopeDisplayName is required when product is null (Vendor/AllVendors bulk scope).",
                    nameof(scopeDisplayName));
            }
            _product = product;
            _scopeDisplayName = scopeDisplayName;
            _resolveRco = resolveRco ?? throw new ArgumentNullException(nameof(resolveRco));
            _resolveNewConfigurationFloor = resolveNewConfigurationFloor;
            _quickFlagCallbacksFactory = quickFlagCallbacksFactory;
            _validateExistingName = validateExistingName ?? throw new ArgumentNullException(nameof(validateExistingName));
            _globalDelayValue = globalDelayValue;
            _isMstFileApplicable = isMstFileApplicable;
            _useProgramDataForLogging = useProgramDataForLogging;
            _installationBehaviorOverride = installationBehaviorOverride;
            _subFormFactory = subFormFactory;
            _supportedProductTarget = supportedProductTarget;
            _productType = productType;
            _currentTenant = currentTenant;
            _packageRepository = packageRepository;
            _progressService = progressService;
            _isApplicationRequirementsApplicable = isApplicationRequirementsApplicable;
            _showIntuneAssignmentsAzureFilters = showIntuneAssignmentsAzureFilters;
            _coreSettingsService = coreSettingsService;
            _isMultitenantEnabled = isMultitenantEnabled;
            _deleteShortcutApplicableOverride = deleteShortcutApplicableOverride;
            _disableSelfUpdaterApplicableOverride = disableSelfUpdaterApplicableOverride;
            _loggingApplicableOverride = loggingApplicableOverride;
            _configurationDeletionService = configurationDeletionService;
            _additionalContentClient = additionalContentClient;
            _additionalContentRepository = additionalContentRepository;
            _loggerFactory = loggerFactory;
            _commitPlan = commitPlan;

            ShowConfigMgrTab = showConfigMgrTab;
            ShowWsusTab = showWsusTab;
            ShowAppExperienceTab = showAppExperienceTab ?? showConfigMgrTab;
            // The ConfigMgr custom properties tab defaults to the ConfigMgr flag, but only for a
            // real product, because it reads the product's display info.
            ShowConfigMgrCustomAppPropertiesTab = showConfigMgrCustomAppPropertiesTab ?? (showConfigMgrTab && product != null);
            ShowScriptsTab = showScriptsTab && product != null;
            // The Intune app properties tab needs three things: a product, an Intune target, and
            // either its own flag or the Intune flag.
            ShowIntuneCustomAppPropertiesTab = (showIntuneCustomAppPropertiesTab ?? showIntuneTab)
                && product != null
                && (supportedProductTarget == SupportedProductTarget.IntuneApps
                    || supportedProductTarget == SupportedProductTarget.IntuneUpdates);
            // The Intune naming tab and the Intune app properties tab both edit
            // IntuneNamingConvention. Only one is ever shown.
            ShowIntuneTab = showIntuneTab && !ShowIntuneCustomAppPropertiesTab;
            ShowSccmAdvancedTab = showSccmAdvancedTab;
            // The Intune Advanced tab is hidden without a tenant, whatever the caller passes.
            ShowIntuneAdvancedTab = showIntuneAdvancedTab && currentTenant != null;

            // The Base Configuration sentinel is always present, followed by each of
            // the product's additional configurations in order.
            Targets = new ObservableCollection<ConfigurationWizardTarget>
            {
                new ConfigurationWizardTarget(configId: null, product != null ? "Base Configuration" : scopeDisplayName, isNew: false)
            };
            if (product != null)
            {
                // A product with no additional configurations leaves just the base target.
                foreach (var configuration in product.AdditionalConfigurations ?? new List<ProductConfiguration>())
                {
                    Targets.Add(new ConfigurationWizardTarget(configuration.ConfigId, configuration.Name, isNew: false));
                }
            }

            AddConfigurationCommand = new DelegateCommand(OnAddConfiguration);
            DuplicateConfigurationCommand = new DelegateCommand(
                OnDuplicateConfiguration,
                CanDuplicateConfiguration);
            RemoveDraftCommand = new DelegateCommand(OnRemoveDraft, CanRemoveDraft);
            DeleteConfigurationCommand = new DelegateCommand(OnDeleteConfiguration, CanDeleteConfiguration);
            SaveCommand = new DelegateCommand(OnSave);
            CancelCommand = new DelegateCommand(OnCancel);
            // Apply needs a commit callback and at least one pending change.
            ApplyCommand = new DelegateCommand(OnApply, () => _commitPlan != null && HasPendingChanges);

            SelectedTabIndex = (int)initialTab;

            // An initial configuration that is not among the product's configurations falls back
            // to the base target.
            SelectedTarget = initialConfiguration == null
                ? Targets[0]
                : Targets.FirstOrDefault(target => target.ConfigId == initialConfiguration.ConfigId) ?? Targets[0];
            // Tracking is turned on only after the initial SelectedTarget assignment. Building the
            // first target's tabs and watchers therefore cannot mark the dialog dirty.
            _trackChanges = true;
        }

        // --- Targets ---

        public string ProductName => _product?.Name ?? _scopeDisplayName;

        public bool ShowConfigurationSwitcher => _product != null;

        // Per-tab visibility, fixed at construction. Each opening surface passes the
        // true flag for the tabs it supports.
        public bool ShowConfigMgrTab { get; }
        public bool ShowWsusTab { get; }
        public bool ShowIntuneTab { get; }
        public bool ShowAppExperienceTab { get; }
        public bool ShowConfigMgrCustomAppPropertiesTab { get; }
        public bool ShowScriptsTab { get; }
        public bool ShowIntuneCustomAppPropertiesTab { get; }
        public bool ShowSccmAdvancedTab { get; }
        public bool ShowIntuneAdvancedTab { get; }

        public ObservableCollection<ConfigurationWizardTarget> Targets { get; }

        private ConfigurationWizardTarget _selectedTarget;
        public ConfigurationWizardTarget SelectedTarget
        {
            get { return _selectedTarget; }
            set
            {
                // SetProperty returns false for the same value, so reselecting the current target
                // neither rebuilds nor rebinds anything. On null, the tab properties keep the
                // previous target's view models.
                if (SetProperty(ref _selectedTarget, value) && value != null)
                {
                    // Programmatic selection changes, such as draft creation, keep the
                    // picker in sync. Flyout item clicks bind the picker directly.
                    if (!ReferenceEquals(_switcherSelection, value))
                    {
                        _switcherSelection = value;
                        RaisePropertyChanged(nameof(SwitcherSelection));
                    }

                    // This creates the entry on the first visit, which starts its preload. Later
                    // visits reuse the same view models, so unsaved edits survive switching
                    // targets.
                    var entry = GetOrCreateEntry(value);
                    GeneralTab = entry.GeneralTab;
                    ConfigMgrTab = entry.ConfigMgrTab;
                    WsusTab = entry.WsusTab;
                    IntuneTab = entry.IntuneTab;
                    AppExperienceTab = entry.AppExperienceTab;
                    ConfigMgrCustomAppPropertiesTab = entry.ConfigMgrCustomAppPropertiesTab;
                    ScriptsTab = entry.ScriptsTab;
                    IntuneCustomAppPropertiesTab = entry.IntuneCustomAppPropertiesTab;
                    SccmAdvancedTab = entry.SccmAdvancedTab;
                    IntuneAdvancedTab = entry.IntuneAdvancedTab;
                    ((DelegateCommand)RemoveDraftCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)DeleteConfigurationCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)DuplicateConfigurationCommand).RaiseCanExecuteChanged();
                }
            }
        }

        private ConfigurationWizardTarget _switcherSelection;
        public ConfigurationWizardTarget SwitcherSelection
        {
            get { return _switcherSelection; }
            set
            {
                // While the drop-down is open, moving through the list only moves the picker. The
                // target switch waits until the list closes, so scrolling past items does not
                // build an entry for each one.
                if (SetProperty(ref _switcherSelection, value) && !IsSwitcherDropDownOpen)
                {
                    SelectedTarget = value;
                }
            }
        }

        private bool _isSwitcherDropDownOpen;
        public bool IsSwitcherDropDownOpen
        {
            get { return _isSwitcherDropDownOpen; }
            set
            {
                if (SetProperty(ref _isSwitcherDropDownOpen, value) && !value)
                {
                    // Closing the drop-down commits whatever the picker last held. If that is
                    // already the selected target, SetProperty makes this a no-op.
                    SelectedTarget = _switcherSelection;
                }
            }
        }

        // --- Child tab view models (switched by SelectedTarget) ---

        private ConfigurationWizardGeneralTabViewModel _generalTab;
        public ConfigurationWizardGeneralTabViewModel GeneralTab
        {
            get { return _generalTab; }
            private set { SetProperty(ref _generalTab, value); }
        }

        private ConfigMgrAppRetentionOptionsViewModel _configMgrTab;
        public ConfigMgrAppRetentionOptionsViewModel ConfigMgrTab
        {
            get { return _configMgrTab; }
            private set { SetProperty(ref _configMgrTab, value); }
        }

        private CustomAppPropertiesViewModel _wsusTab;
        public CustomAppPropertiesViewModel WsusTab
        {
            get { return _wsusTab; }
            private set { SetProperty(ref _wsusTab, value); }
        }

        private CustomAppPropertiesViewModel _intuneTab;
        public CustomAppPropertiesViewModel IntuneTab
        {
            get { return _intuneTab; }
            private set { SetProperty(ref _intuneTab, value); }
        }

        private UserExperienceViewModel _appExperienceTab;
        public UserExperienceViewModel AppExperienceTab
        {
            get { return _appExperienceTab; }
            private set { SetProperty(ref _appExperienceTab, value); }
        }

        private CustomAppPropertiesViewModel _configMgrCustomAppPropertiesTab;
        public CustomAppPropertiesViewModel ConfigMgrCustomAppPropertiesTab
        {
            get { return _configMgrCustomAppPropertiesTab; }
            private set { SetProperty(ref _configMgrCustomAppPropertiesTab, value); }
        }

        private ManageScriptsViewModel _scriptsTab;
        public ManageScriptsViewModel ScriptsTab
        {
            get { return _scriptsTab; }
            private set { SetProperty(ref _scriptsTab, value); }
        }

        private CustomAppPropertiesViewModel _intuneCustomAppPropertiesTab;
        public CustomAppPropertiesViewModel IntuneCustomAppPropertiesTab
        {
            get { return _intuneCustomAppPropertiesTab; }
            private set { SetProperty(ref _intuneCustomAppPropertiesTab, value); }
        }

        private ConfigurationWizardSccmAdvancedTabViewModel _sccmAdvancedTab;
        public ConfigurationWizardSccmAdvancedTabViewModel SccmAdvancedTab
        {
            get { return _sccmAdvancedTab; }
            private set { SetProperty(ref _sccmAdvancedTab, value); }
        }

        private ConfigurationWizardIntuneAdvancedTabViewModel _intuneAdvancedTab;
        public ConfigurationWizardIntuneAdvancedTabViewModel IntuneAdvancedTab
        {
            get { return _intuneAdvancedTab; }
            private set { SetProperty(ref _intuneAdvancedTab, value); }
        }

        private int _selectedTabIndex;
        public int SelectedTabIndex
        {
            get { return _selectedTabIndex; }
            set { SetProperty(ref _selectedTabIndex, value); }
        }

        // --- Commands ---

        public ICommand AddConfigurationCommand { get; }
        public ICommand DuplicateConfigurationCommand { get; }
        public ICommand RemoveDraftCommand { get; }
        public ICommand DeleteConfigurationCommand { get; }
        public ICommand SaveCommand { get; }
        public ICommand CancelCommand { get; }
        public ICommand ApplyCommand { get; }

        public bool ShowApplyButton => _commitPlan != null;

        public bool HasAppliedChanges { get; private set; }

        public bool HasPendingChanges
        {
            get { return _hasPendingChanges; }
            private set
            {
                if (SetProperty(ref _hasPendingChanges, value))
                {
                    (ApplyCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        // Adds a new, unsaved configuration to the tree carrying the floor values
        // its creation display settings backfill.
        private void OnAddConfiguration()
        {
            if (_product == null)
            {
                return;
            }

            // The name is built from the product name. For a product "Foo" the first draft is "Foo
            // - New Configuration", and the next is "Foo - New Configuration (2)".
            var draftName = GetNextDraftConfigurationName(_product.Name + " - New Configuration");
            var draftTarget = new ConfigurationWizardTarget(Guid.NewGuid(), draftName, isNew: true);
            // The floor is cloned so that later edits to the seed do not change the object the
            // host resolver returned. With no floor supplied, the draft starts from a default
            // RightClickOptions.
            var seed = _resolveNewConfigurationFloor?.Invoke()?.Clone() ?? new RightClickOptions();

            seed.CustomName = draftName;
            seed.IntuneNamingConvention = draftName;
            // The seeded Intune name is set explicitly, so the draft does not inherit the base
            // configuration's naming convention.
            seed.InheritIntuneNamingConvention = false;
            // The seed must be stored before SelectedTarget is set on the next lines, because
            // GetOrCreateEntry reads it from here. It stays in the map afterwards so the
            // auto-default checks can still recognise the seeded names.
            _draftSeedRco[draftTarget] = seed;

            Targets.Add(draftTarget);
            SelectedTarget = draftTarget;
            // A draft has no watched fields yet, so adding it would not otherwise make the dialog
            // dirty.
            MarkDirty();
        }

        private bool CanDuplicateConfiguration()
        {
            return _product != null && SelectedTarget != null;
        }

        // Clones the current target's fully hydrated draft into a new unsaved target.
        private void OnDuplicateConfiguration()
        {
            var sourceTarget = SelectedTarget;
            if (_product == null || sourceTarget == null)
            {
                return;
            }

            // This builds the source's entry if it was never visited, so the copy starts from the
            // source's resolved options rather than a blank set.
            var entry = GetOrCreateEntry(sourceTarget);
            var clonedRco = entry.Rco?.Clone() ?? new RightClickOptions();
            var draftName = GetNextDraftConfigurationName(sourceTarget.DisplayName + " - Copy");

            // Publishing identities default to the copy's name, but only when the
            // copy would otherwise inherit or reuse another target's value; untouched
            // names stay accurate against the renamed copy.
            if (string.IsNullOrWhiteSpace(clonedRco.CustomName) ||
                string.Equals(clonedRco.CustomName.Trim(), sourceTarget.DisplayName?.Trim(), StringComparison.OrdinalIgnoreCase) ||
                ((ShowWsusTab || ShowConfigMgrCustomAppPropertiesTab) &&
                    WouldCollideWithAnyTarget(clonedRco.CustomName, GetEffectiveCustomName, sourceTarget)))
            {
                clonedRco.CustomName = draftName;
            }

            if (ShowIntuneTab || ShowIntuneCustomAppPropertiesTab)
            {
                // An inherited Intune name would follow the base configuration. The copy instead
                // gets its own name and stops inheriting.
                if (clonedRco.InheritIntuneNamingConvention ||
                    WouldCollideWithAnyTarget(clonedRco.IntuneNamingConvention, GetEffectiveIntuneNamingConvention, sourceTarget))
                {
                    clonedRco.IntuneNamingConvention = draftName;
                    clonedRco.InheritIntuneNamingConvention = false;
                }
            }

            var draftTarget = new ConfigurationWizardTarget(Guid.NewGuid(), draftName, isNew: true);
            // Clone of the source RCO, stored as this draft's seed. GetOrCreateEntry picks it up
            // for the draft.
            _draftSeedRco[draftTarget] = clonedRco;

            Targets.Add(draftTarget);
            SelectedTarget = draftTarget;
            MarkDirty();
        }

        private bool WouldCollideWithAnyTarget(
            string candidateValue,
            Func<ConfigurationWizardTarget, string> effectiveSelector,
            ConfigurationWizardTarget excluding)
        {
            // Trimming happens before the check, so a null, empty or whitespace candidate never
            // counts as a clash.
            var trimmed = candidateValue?.Trim();
            if (string.IsNullOrWhiteSpace(trimmed))
            {
                return false;
            }

            // The comparison ignores case and surrounding spaces. " Foo" and "FOO" collide.
            return Targets.Any(
                target => !ReferenceEquals(target, excluding) &&
                    string.Equals(effectiveSelector(target)?.Trim(), trimmed, StringComparison.OrdinalIgnoreCase));
        }

        private string GetNextDraftConfigurationName(string baseName)
        {
            // Existing display names are trimmed before comparing, but the base name is not. A
            // caller that passes surrounding spaces never matches.
            if (!Targets.Any(target => string.Equals(target.DisplayName?.Trim(), baseName, StringComparison.OrdinalIgnoreCase)))
            {
                return baseName;
            }

            // Numbering starts at 2, because the unnumbered name counts as the first. Example: "X
            // - Copy" is taken, so the next is "X - Copy (2)", then "X - Copy (3)".
            var suffix = 2;
            string candidate;
            do
            {
                candidate = string.Format("{0} ({1})", baseName, suffix++);
            }
            while (Targets.Any(target => string.Equals(target.DisplayName?.Trim(), candidate, StringComparison.OrdinalIgnoreCase)));

            return candidate;
        }

        private bool CanRemoveDraft()
        {
            return SelectedTarget != null && SelectedTarget.IsNew;
        }

        // Removes a not-yet-saved *new* configuration draft from the tree and discards
        // its in-memory state (it was never created on the server). Committed child
        // configurations are not removed here -- doing so needs a server-side DELETE.
        private void OnRemoveDraft()
        {
            var target = SelectedTarget;
            if (target == null || !target.IsNew)
            {
                return;
            }

            // The index is read before removal so the previous neighbour can be selected. The Base
            // Configuration always sits at index 0, so a draft's index is at least 1 and the
            // neighbour exists.
            var index = Targets.IndexOf(target);
            Targets.Remove(target);
            // The draft's entry is dropped. Its tabs therefore no longer appear in validation or
            // in the commit plan.
            _entries.Remove(target);
            SelectedTarget = Targets.Count > 0 ? Targets[Math.Max(0, index - 1)] : null;
            MarkDirty();
        }

        private bool CanDeleteConfiguration()
        {
            return _configurationDeletionService != null &&
                _product != null &&
                SelectedTarget != null &&
                !SelectedTarget.IsBaseConfiguration &&
                !SelectedTarget.IsNew;
        }

        private async void OnDeleteConfiguration()
        {
            var target = SelectedTarget;
            // CanExecute is checked again here because the command can be invoked without a fresh
            // CanExecute. A target with no ConfigId cannot be deleted on the server.
            if (!CanDeleteConfiguration() || target.ConfigId == null)
            {
                return;
            }

            var configId = target.ConfigId.Value;

            ConfigurationDeletionImpact impact;
            try
            {
                // The impact is computed first, and nothing is deleted yet. A failure here leaves
                // both the server and the tree unchanged.
                impact = await _configurationDeletionService.GetDeletionImpactAsync(configId, target.DisplayName);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"Error computing deletion impact for configuration '{target.DisplayName}'", ex);
                MessageDialogService?.ShowError(
                    $"Failed to determine what would be affected by deleting '{target.DisplayName}': {ex.Message}",
                    "Delete Configuration");
                return;
            }

            // Without a sub-form factory there is no confirmation view, and deletion silently does
            // nothing.
            var confirmationView = _subFormFactory?.CreateConfigurationDeletionImpactView(impact);
            if (confirmationView == null)
            {
                return;
            }

            // Confirms what the service computed it would remove, rather than a fixed
            // list of packages/applications that may not apply to this configuration.
            var dialogResult = confirmationView.ShowDialog();
            // ShowDialog returns null or false when closed without confirming. Both cancel.
            if (dialogResult != true)
            {
                return;
            }

            ConfigurationDeletionResult result;
            try
            {
                IsLoading = true;
                // The impact the user confirmed is passed back to the service, so it deletes
                // exactly what the dialog listed.
                result = await _configurationDeletionService.DeleteConfigurationAsync(_product, impact);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"Error deleting configuration '{target.DisplayName}'", ex);
                MessageDialogService?.ShowError(
                    $"Failed to delete '{target.DisplayName}': {ex.Message}",
                    "Delete Configuration");
                return;
            }
            finally
            {
                // The finally block clears the busy flag on success and on failure alike.
                IsLoading = false;
            }

            // If local removal fails, the target stays in the tree. The user can still see it and
            // retry.
            if (!result.LocalRemovalSucceeded)
            {
                MessageDialogService?.ShowError(
                    $"Failed to delete '{target.DisplayName}': {result.LocalRemovalErrorMessage}",
                    "Delete Configuration");
                return;
            }

            // The local configuration is gone at this point. The host is told something was
            // committed even if some published items remain.
            HasAppliedChanges = true;

            // Same neighbour selection as removing a draft. A deleted configuration is never the
            // base, so index - 1 is a valid target.
            var index = Targets.IndexOf(target);
            Targets.Remove(target);
            _entries.Remove(target);
            SelectedTarget = Targets.Count > 0 ? Targets[Math.Max(0, index - 1)] : null;

            // Partial failures are listed after the target is removed. They concern published
            // items only, not the configuration itself.
            if (result.HasPartialFailure)
            {
                var failureLines = result.ItemResults
                    .Where(r => !r.Success)
                    .Select(r => $"{r.Kind}: {r.Identifier}{(string.IsNullOrEmpty(r.ErrorMessage) ? string.Empty : " - " + r.ErrorMessage)}")
                    .ToList();
                MessageDialogService?.ShowList(
                    failureLines,
                    $"'{target.DisplayName}' was deleted, but the following published item(s) could not be removed and may need manual cleanup:");
            }
        }

        private void OnSave()
        {
            if (!TryValidateAll())
            {
                return;
            }

            DialogResult = true;
        }

        private bool TryValidateAll()
        {
            var failures = new List<string>();
            ConfigurationWizardTarget firstOffending = null;

            // All three checks always run, with no short-circuit, so a single dialog lists every
            // failure. The first offending target comes from name errors first, then custom names,
            // then tabs.
            var namesValid = TryValidateAllNames(failures, ref firstOffending);
            var customNamesValid = TryValidateAllCustomNames(failures, ref firstOffending);
            var tabsValid = TryValidateAllTabs(failures, ref firstOffending);

            if (namesValid && customNamesValid && tabsValid)
            {
                return true;
            }

            // The first offending target is selected so its tabs are showing when the error list
            // appears.
            SelectedTarget = firstOffending;
            MessageDialogService?.ShowList(failures, "Configuration Wizard could not be saved because the following item(s) are invalid:");
            return false;
        }

        /// <summary>
        /// Runs every tab's own validation, once per configuration, so each error is
        /// reported and flagged once rather than once per tab that shares the state.
        /// </summary>
        private bool TryValidateAllTabs(List<string> errors, ref ConfigurationWizardTarget firstOffendingTarget)
        {
            var hasError = false;

            foreach (var target in Targets)
            {
                // Targets never visited have no entry. Their tabs were never built or edited, so
                // there is nothing to check.
                if (!_entries.TryGetValue(target, out var entry))
                {
                    continue;
                }

                foreach (var tab in entry.EnumerateTabs())
                {
                    var failure = DescribeTabValidationFailure(tab.Value);
                    if (failure == null)
                    {
                        continue;
                    }

                    firstOffendingTarget ??= target;
                    hasError = true;
                    errors.Add($"'{target.DisplayName}' - {tab.Key}: {failure}");
                }
            }

            return !hasError;
        }

        private static string DescribeTabValidationFailure(ViewModelBase viewModel)
        {
            // Any blocking error wins. When the tab gives no summary, a generic message is shown
            // so the list line is never empty.
            if (viewModel.HasBlockingErrors)
            {
                return string.IsNullOrWhiteSpace(viewModel.ValidationErrorSummary)
                    ? "One or more values are invalid."
                    : viewModel.ValidationErrorSummary;
            }

            // CustomAppPropertiesViewModel is the one tab with rules HasErrors doesn't
            // enforce, so ask it in its own terms rather than the property-level check above.
            return (viewModel as CustomAppPropertiesViewModel)?.GetCommitValidationError() is { Length: > 0 } customAppPropertiesError
                ? customAppPropertiesError
                : null;
        }

        private bool TryValidateAllNames(List<string> errors, ref ConfigurationWizardTarget firstOffendingTarget)
        {
            var hasError = false;

            foreach (var target in Targets)
            {
                var error = ValidateNameForTarget(target);
                if (error != null)
                {
                    firstOffendingTarget ??= target;
                    hasError = true;
                    errors.Add($"'{target.DisplayName}': {error}");
                }
            }

            return !hasError;
        }

        // Validates every target and hands the commit plan to the host while the
        // wizard stays open, then rebaselines the just-applied state.
        private void OnApply()
        {
            if (_commitPlan == null || !TryValidateAll())
            {
                return;
            }

            try
            {
                _commitPlan(BuildCommitPlan());
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error applying Configuration Wizard changes", ex);
                MessageDialogService?.ShowError($"Failed to apply changes: {ex.Message}", "Configuration Wizard");
                return;
            }

            HasAppliedChanges = true;
            RebaselineAfterApply();
        }

        /// <summary>
        /// Re-snapshots the just-applied state as the new baseline so Apply becomes
        /// disabled again (nothing pending) while the window stays open, and the target
        /// -- including a newly created one, now committed with a real <c>ConfigId</c> --
        /// stays selected. Rebuilds the targets and their entries from the product
        /// rather than patching each one's <c>ConfigId</c>/<c>IsNew</c> in place, which
        /// would leave <see cref="_entries"/> keyed on now-stale identities.
        /// </summary>
        private void RebaselineAfterApply()
        {
            // The selection is captured before the targets are rebuilt, because rebuilding
            // replaces every target object.
            var previousConfigId = SelectedTarget?.ConfigId;
            var wasNew = SelectedTarget?.IsNew == true;
            var previousName = SelectedTarget?.DisplayName?.Trim();

            // Handlers come off before the old view models are dropped, so stale tabs can no
            // longer raise dirty signals.
            StopWatchingForChanges();
            // All entries are discarded. Each target rebuilds and re-preloads its tabs from the
            // just-committed options on its next visit.
            _entries.Clear();

            var rebuiltTargets = new List<ConfigurationWizardTarget>
            {
                new ConfigurationWizardTarget(configId: null, _product != null ? "Base Configuration" : _scopeDisplayName, isNew: false)
            };
            if (_product != null)
            {
                // Targets come back only from the product's configuration list. A draft that list
                // does not now include is not restored.
                foreach (var configuration in _product.AdditionalConfigurations ?? new List<ProductConfiguration>())
                {
                    rebuiltTargets.Add(new ConfigurationWizardTarget(configuration.ConfigId, configuration.Name, isNew: false));
                }
            }

            Targets.Clear();
            foreach (var target in rebuiltTargets)
            {
                Targets.Add(target);
            }

            // A committed draft is found again by name, not by ConfigId, since its pre-commit id
            // may not be the id it was saved under.
            var restoredTarget = wasNew
                ? Targets.FirstOrDefault(target => !target.IsBaseConfiguration &&
                    string.Equals(target.DisplayName?.Trim(), previousName, StringComparison.OrdinalIgnoreCase))
                : Targets.FirstOrDefault(target => target.ConfigId == previousConfigId);
            // Setting SelectedTarget here builds a fresh entry and starts its preload. That
            // preload's later EvaluateChanges compares against a new baseline.
            SelectedTarget = restoredTarget ?? Targets[0];

            // Clearing both flags turns Apply off until a new edit.
            _explicitDirty = false;
            HasPendingChanges = false;
        }

        // Cancel discards all in-memory changes, leaving nothing applied.
        private void OnCancel()
        {
            // A background preload may be mid-update of the managed-content status
            // the script list binds to; cancelling that load keeps it from being
            // applied after the dialog has already been dismissed.
            foreach (var scriptsEntry in _entries.Values)
            {
                // The scripts tab's own cancel is run for every visited target, not just the
                // selected one. Each may have a preload in flight.
                scriptsEntry.ScriptsTab?.CancelCommand.Execute(null);
            }

            DialogResult = false;
        }

        // A new draft has no server ConfigId yet and gets no managed-content application
        // id; the base configuration falls back to the product id.
        private string ResolveContentAppId(ConfigurationWizardTarget target)
        {
            // A draft's ConfigId is a local placeholder until commit, so no content id is given
            // for it.
            if (target == null || target.IsNew)
            {
                return null;
            }
            return (target.ConfigId?.ToString() ?? _product?.ProductId?.ToString());
        }

        private DisplayInfo ResolveDisplayInfo(ConfigurationWizardTarget target)
        {
            if (target?.ConfigId != null)
            {
                var configuration = _product?.AdditionalConfigurations?
                    .FirstOrDefault(c => c.ConfigId == target.ConfigId.Value);
                var configurationDisplayInfo = configuration?.DisplayInfoCollection?.FirstOrDefault();
                if (configurationDisplayInfo != null)
                {
                    return configurationDisplayInfo;
                }
            }

            // The base and any configuration without its own display info use the product's first
            // display info.
            return _product.DisplayInfoCollection[0];
        }

        private WizardTargetEntry GetOrCreateEntry(ConfigurationWizardTarget target)
        {
            if (_entries.TryGetValue(target, out var existingEntry))
            {
                return existingEntry;
            }

            RightClickOptions rco;
            if (target.IsNew)
            {
                rco = _draftSeedRco.TryGetValue(target, out var seededRco)
                    ? seededRco
                    : _resolveNewConfigurationFloor?.Invoke() ?? new RightClickOptions();
            }
            else
            {
                rco = _resolveRco(target.ConfigId);
            }
            var quickFlagCallbacks = target.IsNew
                ? CreateUnavailableDraftQuickFlagCallbacks(
                    _quickFlagCallbacksFactory?.Invoke(null),
                    rco)
                : _quickFlagCallbacksFactory?.Invoke(target.ConfigId);

            // The tabs read the product's own RCO while they are built, so it is
            // pointed at this target's RCO for the duration of construction.
            var originalProductRco = _product?.RightClickOptions;
            if (_product != null)
            {
                // This swap must happen on the UI thread with no other GetOrCreateEntry running.
                // The finally block below restores it.
                _product.RightClickOptions = rco;
            }

            WizardTargetEntry entry;
            try
            {
                entry = new WizardTargetEntry
                {
                    Rco = rco,
                    GeneralTab = new ConfigurationWizardGeneralTabViewModel(
                        target,
                        rco,
                        _isMstFileApplicable,
                        _product,
                        ValidationService,
                        _useProgramDataForLogging,
                        ShowConfigMgrTab,
                        quickFlagCallbacks,
                        _packageRepository,
                        _productType,
                        MessageDialogService,
                        _progressService,
                        _supportedProductTarget,
                        _isApplicationRequirementsApplicable,
                        _subFormFactory,
                        _coreSettingsService,
                        _currentTenant,
                        _isMultitenantEnabled,
                        _deleteShortcutApplicableOverride,
                        _disableSelfUpdaterApplicableOverride,
                        _loggingApplicableOverride,
                        ResolveContentAppId(target),
                        _additionalContentClient,
                        _loggerFactory),
                ConfigMgrTab = ShowConfigMgrTab
                    ? new ConfigMgrAppRetentionOptionsViewModel(rco, _globalDelayValue)
                    : null,
                WsusTab = ShowWsusTab
                    ? new CustomAppPropertiesViewModel(
                        CustomAppPropertiesMode.NamingConventionOnly,
                        target.DisplayName,
                        MessageDialogService,
                        requireAtLeastOneToken: false)
                    {
                        NamingConvention = rco.CustomName ?? string.Empty,
                    }
                    : null,
                IntuneTab = ShowIntuneTab
                    ? new CustomAppPropertiesViewModel(
                        CustomAppPropertiesMode.NamingConventionOnly,
                        target.DisplayName,
                        MessageDialogService,
                        requireAtLeastOneToken: false)
                    {
                        NamingConvention = rco.IntuneNamingConvention ?? string.Empty,
                    }
                    : null,
                AppExperienceTab = ShowAppExperienceTab
                    ? new UserExperienceViewModel(
                        rco.AppInstallBehavior,
                        _product?.InstallationBehavior ?? _installationBehaviorOverride ?? InstallationBehavior.System,
                        rco.ConfigMgrAppLogonRequirement,
                        rco.ConfigMgrAppProgramVisibility,
                        rco.ConfigMgrAppRestartBehavior,
                        rco.ConfigMgrAllowUserInteraction,
                        rco.MaxRuntime,
                        rco.EstimatedRuntime,
                        canDefineAvailableSettings: false,
                        inheritInstallationBehavior: rco.InheritInstallationBehavior,
                        inheritLogonRequirement: rco.InheritLogonRequirement,
                        inheritProgramVisibility: rco.InheritProgramVisibility,
                        inheritUserInteraction: rco.InheritUserInteraction,
                        inheritMaxRuntime: rco.InheritMaxRuntime,
                        inheritEstimatedRuntime: rco.InheritEstimatedRuntime,
                        inheritRestartBehavior: rco.InheritRestartBehavior)
                    : null,
                ConfigMgrCustomAppPropertiesTab = ShowConfigMgrCustomAppPropertiesTab
                    ? new CustomAppPropertiesViewModel(
                        CustomAppPropertiesMode.ConfigMgr,
                        target.DisplayName,
                        MessageDialogService,
                        requireAtLeastOneToken: false)
                    {
                        CustomName = rco.CustomName ?? string.Empty,
                        CustomLocalizedName = ResolveDisplayInfo(target).CustomLocalizedName ?? string.Empty,
                        CustomDescription = ResolveDisplayInfo(target).CustomLocalizedDescription ?? string.Empty,
                        CustomIconPath = ResolveDisplayInfo(target).CustomLocalizedIcon ?? string.Empty,
                        DefaultDescription = _product.DisplayInfoCollection[0].Description ?? string.Empty
                    }
                    : null,
                ScriptsTab = ShowScriptsTab
                    ? new ManageScriptsViewModel(
                        _product,
                        _product.CanBeUninstalled,
                        ScriptManagementMode.All,
                        MessageDialogService,
                        validationService: ValidationService,
                        productType: _productType,
                        optionalContentApplicationId: ResolveContentAppId(target),
                        additionalContentClient: _additionalContentClient,
                        loggerFactory: _loggerFactory,
                        additionalContentRepository: _additionalContentRepository)
                    : null,
                IntuneCustomAppPropertiesTab = ShowIntuneCustomAppPropertiesTab
                    ? new CustomAppPropertiesViewModel(
                        CustomAppPropertiesMode.Intune,
                        target.DisplayName,
                        MessageDialogService,
                        requireAtLeastOneToken: false)
                    {
                        NamingConvention = rco.IntuneNamingConvention ?? string.Empty,
                        CustomDescription = ResolveDisplayInfo(target).CustomLocalizedDescription ?? string.Empty,
                        CustomIconPath = ResolveDisplayInfo(target).CustomLocalizedIcon ?? string.Empty,
                        DefaultDescription = _product.DisplayInfoCollection[0].Description ?? string.Empty
                    }
                    : null,
                SccmAdvancedTab = ShowSccmAdvancedTab
                    ? new ConfigurationWizardSccmAdvancedTabViewModel(_subFormFactory, target.DisplayName, rco)
                    : null,
                IntuneAdvancedTab = ShowIntuneAdvancedTab
                    ? new ConfigurationWizardIntuneAdvancedTabViewModel(
                        _subFormFactory,
                        _currentTenant,
                        target.DisplayName,
                        ProductName,
                        _supportedProductTarget,
                        rco,
                        showAssignmentsAzureFilters: _showIntuneAssignmentsAzureFilters)
                    : null
                };
            }
            finally
            {
                // Restored unconditionally, including when a tab's constructor throws,
                // so the caller's session-wide objects are never left pointing at one
                // wizard target's RCO (a raised exception otherwise propagates to a
                // caller that owns and reuses that product/RCO across configurations).
                if (_product != null)
                {
                    _product.RightClickOptions = originalProductRco;
                }
            }

            // Into the map before preload starts: mutations made while preload is
            // still running mark the whole dialog dirty right away rather than
            // surfacing only once the preload finishes.
            _entries[target] = entry;

            WatchForChanges(target, entry);
            // The preload starts last, after the watchers are attached.
            BeginPreload(entry);

            return entry;
        }

        private static ConfigurationWizardQuickFlagCallbacks CreateUnavailableDraftQuickFlagCallbacks(
            ConfigurationWizardQuickFlagCallbacks template,
            RightClickOptions seedRco = null)
        {
            if (template == null)
            {
                // No host quick-flag callbacks means no callbacks for the draft either.
                return null;
            }

            // A callback stays present, as a no-op, only where the template had one. This keeps
            // the same controls visible on a draft while they do nothing.
            return new ConfigurationWizardQuickFlagCallbacks
            {
                ReadIsFeatured = template.ReadIsFeatured != null ? () => false : null,
                ToggleFeaturedApp = template.ToggleFeaturedApp != null ? () => { } : null,
                ReadExcludedFromAutoEnroll = null,
                ToggleAutoEnroll = null,
                ReadMetadataOnly = template.ReadMetadataOnly != null ? () => false : null,
                SetMetadataOnly = template.SetMetadataOnly != null ? _ => { } : null,
                ReadRecreateDetection = template.ReadRecreateDetection != null ? () => false : null,
                ToggleRecreateDetection = template.ToggleRecreateDetection != null ? () => Task.CompletedTask : null,
                CreatePauseViewModel = null,
                // A Pause draft the user already configured is deferred the same way a
                // fresh one is: publishing Advanced Pause against a product that has no
                // v2 id yet would fail, and the committed configuration would then carry
                // no Advanced Pause flag even though the user configured one.
                IsPauseDeferredUntilSaved = template.CreatePauseViewModel != null,
                ReadRepublish = template.ReadRepublish != null ? () => false : null,
                ToggleRepublish = template.ToggleRepublish != null ? () => Task.CompletedTask : null,
                ReadPublishNow = template.ReadPublishNow != null ? () => false : null,
                TogglePublishNow = template.TogglePublishNow != null ? () => Task.CompletedTask : null,
                IsProductFlagsAvailable = false
            };
        }

        // --- Child configuration name handling ---

        // Validates a single target's name against:
        //   1. Required / length rules (UI-side).
        //   2. Other targets in THIS wizard instance (in-memory).
        //   3. Already-persisted sibling configurations (via callback).
        // Returns the error message or null if the name is acceptable.
        private string ValidateNameForTarget(ConfigurationWizardTarget target)
        {
            // The Base Configuration's name is fixed, so it is never validated.
            if (target.IsBaseConfiguration)
            {
                return null;
            }

            var trimmed = target.DisplayName?.Trim();

            // Unchanged existing configuration names are not revalidated, which keeps
            // older seeded names valid and avoids repeated lookups.
            if (!target.IsNew)
            {
                var originalTrimmed = target.OriginalDisplayName?.Trim();
                // A renamed-back name also passes here. Changing only the case of an existing name
                // is likewise treated as unchanged.
                if (string.Equals(trimmed, originalTrimmed, StringComparison.OrdinalIgnoreCase))
                {
                    return null;
                }
            }

            if (string.IsNullOrWhiteSpace(trimmed))
            {
                return "A configuration name is required.";
            }

            // The limit applies to the trimmed name. 64 characters passes and 65 fails.
            if (trimmed.Length > ConfigurationNameMaxLength)
            {
                return $"Configuration names must be {ConfigurationNameMaxLength} characters or fewer.";
            }

            // The base is skipped because its display name is the sentinel or the scope name, not
            // a stored configuration name.
            foreach (var other in Targets)
            {
                if (ReferenceEquals(other, target) || other.IsBaseConfiguration)
                {
                    continue;
                }
                if (string.Equals(other.DisplayName?.Trim(), trimmed, StringComparison.OrdinalIgnoreCase))
                {
                    return $"The name '{trimmed}' is used by more than one configuration in this wizard.";
                }
            }

            // The host callback returns an error message or null. It runs only after the in-wizard
            // checks pass, so a name clashing here is reported once.
            return _validateExistingName(trimmed);
        }

        // Every target of this wizard publishes under its parent product. Two targets
        // that resolve to the same WSUS/ConfigMgr application name, or to the same
        // Intune application name, would make those configurations' packages/apps
        // collide. Identical WSUS/SCCM names and identical Intune names are still fine
        // on their own (they live in different systems and never collide with each
        // other), hence these are two separate checks against two separate source tabs.
        //
        // Resolved live from the loaded tab where the target has one, rather than just
        // its stored RCO.
        private bool TryValidateAllCustomNames(
            List<string> errors,
            ref ConfigurationWizardTarget firstOffendingTarget)
        {
            var hasError = false;
            // Both sides of a reported clash are remembered. If A clashes with B, A's line is
            // reported and B is skipped, so the list shows one line per pair.
            var reportedTargets = new HashSet<ConfigurationWizardTarget>();

            foreach (var target in Targets)
            {
                if (reportedTargets.Contains(target))
                {
                    continue;
                }

                var error = ValidateCustomNameForTarget(target, out var collidingTarget);
                if (error == null)
                {
                    continue;
                }

                firstOffendingTarget ??= target;
                hasError = true;
                errors.Add(error);

                // One report per conflicting pair, not once per direction of the check.
                reportedTargets.Add(target);
                if (collidingTarget != null)
                {
                    reportedTargets.Add(collidingTarget);
                }
            }

            return !hasError;
        }

        private string ValidateCustomNameForTarget(ConfigurationWizardTarget target, out ConfigurationWizardTarget collidingTarget)
        {
            collidingTarget = null;

            // The WSUS/ConfigMgr check runs first. A target reports at most one clash, and that is
            // the first matching other target.
            var wsusName = (ShowWsusTab || ShowConfigMgrCustomAppPropertiesTab)
                ? GetEffectiveCustomName(target)?.Trim()
                : null;
            if (!string.IsNullOrWhiteSpace(wsusName))
            {
                foreach (var other in Targets)
                {
                    if (ReferenceEquals(other, target))
                    {
                        continue;
                    }
                    if (string.Equals(GetEffectiveCustomName(other)?.Trim(), wsusName, StringComparison.OrdinalIgnoreCase))
                    {
                        collidingTarget = other;
                        return $"'{target.DisplayNameForPicker}' and '{other.DisplayNameForPicker}' both publish under the name '{wsusName}'. Give each configuration its own WSUS/ConfigMgr application name (or add a variable such as %OriginalName%) before saving.";
                    }
                }
            }

            // The Intune check only runs when no WSUS/ConfigMgr clash was found for this target.
            var intuneName = (ShowIntuneTab || ShowIntuneCustomAppPropertiesTab)
                ? GetEffectiveIntuneNamingConvention(target)?.Trim()
                : null;
            if (!string.IsNullOrWhiteSpace(intuneName))
            {
                foreach (var other in Targets)
                {
                    if (ReferenceEquals(other, target))
                    {
                        continue;
                    }
                    if (string.Equals(GetEffectiveIntuneNamingConvention(other)?.Trim(), intuneName, StringComparison.OrdinalIgnoreCase))
                    {
                        collidingTarget = other;
                        return $"'{target.DisplayNameForPicker}' and '{other.DisplayNameForPicker}' both publish under the Intune application name '{intuneName}'. Give each configuration its own Intune application name (or add a variable such as %OriginalName%) before saving.";
                    }
                }
            }

            return null;
        }

        // A configuration's publishing identity that is empty, or still matches the
        // configuration's own current, original or last renamed name or its draft seed, merely
        // follows that name rather than being an independent choice. It is treated as
        // the configuration's own name for collision checking and follows renames.
        // Never true for the Base Configuration.
        private bool IsCustomNameAutoDefaulted(ConfigurationWizardTarget target, string customName)
        {
            if (target == null || target.IsBaseConfiguration)
            {
                return false;
            }

            // An empty identity counts as following the name, so it clashes as the display name
            // would.
            if (string.IsNullOrWhiteSpace(customName))
            {
                return true;
            }

            var trimmed = customName.Trim();
            if (string.Equals(trimmed, target.DisplayName?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            if (string.Equals(trimmed, target.OriginalDisplayName?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            if (_lastRenamedNames.TryGetValue(target, out var lastCustomRenamed) &&
                string.Equals(trimmed, lastCustomRenamed?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            // A draft still carrying its seeded name also counts as following, even after the
            // draft has been renamed.
            if (_draftSeedRco.TryGetValue(target, out var draftSeedRco) &&
                string.Equals(trimmed, draftSeedRco.CustomName?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            return false;
        }

        private bool IsIntuneNamingConventionAutoDefaulted(ConfigurationWizardTarget target, string intuneName)
        {
            if (target == null || target.IsBaseConfiguration)
            {
                return false;
            }

            if (string.IsNullOrWhiteSpace(intuneName))
            {
                return true;
            }

            var trimmed = intuneName.Trim();
            if (string.Equals(trimmed, target.DisplayName?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            // The Intune Naming Convention may also default to "%OriginalName% - <name>"
            // rather than the bare "<name>".
            if (string.Equals(trimmed, "%OriginalName% - " + target.DisplayName?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            if (string.Equals(trimmed, target.OriginalDisplayName?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            if (string.Equals(trimmed, "%OriginalName% - " + target.OriginalDisplayName?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            if (_lastRenamedNames.TryGetValue(target, out var lastIntuneRenamed) &&
                string.Equals(trimmed, lastIntuneRenamed?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            // The draft seed is checked last. For a duplicate, the seed can hold the source's own
            // distinct Intune name, and that name then also counts as following.
            if (_draftSeedRco.TryGetValue(target, out var draftSeedRco) &&
                string.Equals(trimmed, draftSeedRco.IntuneNamingConvention?.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            return false;
        }

        private string GetEffectiveCustomName(ConfigurationWizardTarget target)
        {
            if (target == null)
            {
                return null;
            }

            if (_entries.TryGetValue(target, out var loadedEntry))
            {
                // Precedence: the WSUS tab, then the ConfigMgr custom properties tab, then the
                // stored RCO. This matches the later writers in BuildCommitPlan.
                var raw = loadedEntry.WsusTab != null
                    ? loadedEntry.WsusTab.NamingConvention
                    : loadedEntry.ConfigMgrCustomAppPropertiesTab != null
                        ? loadedEntry.ConfigMgrCustomAppPropertiesTab.CustomName
                        : loadedEntry.Rco?.CustomName;
                // A target still auto-defaulting to its own display name (never touched
                // by the user) counts as the target's name for collision-checking, even
                // before the user ever runs the explicit Rename flow that backfills it.
                return (!target.IsBaseConfiguration && IsCustomNameAutoDefaulted(target, raw))
                    ? target.DisplayName?.Trim()
                    : raw;
            }

            if (target.IsNew)
            {
                // An unvisited draft reads its seed, or failing that the host floor. Nothing is
                // built for it here.
                var raw = _draftSeedRco.TryGetValue(target, out var seedRco)
                    ? seedRco.CustomName
                    : _resolveNewConfigurationFloor?.Invoke()?.CustomName;
                return IsCustomNameAutoDefaulted(target, raw) ? target.DisplayName?.Trim() : raw;
            }

            // An unvisited existing target is resolved through the host callback on every call.
            // The result is not cached.
            var stored = _resolveRco(target.ConfigId)?.CustomName;
            return IsCustomNameAutoDefaulted(target, stored) ? target.DisplayName?.Trim() : stored;
        }

        private string GetEffectiveIntuneNamingConvention(ConfigurationWizardTarget target)
        {
            if (target == null)
            {
                return null;
            }

            if (_entries.TryGetValue(target, out var loadedEntry))
            {
                // Precedence: the Intune naming tab, then the Intune custom properties tab, then
                // the stored RCO. Only one of the two tabs is ever shown (see ShowIntuneTab).
                var raw = loadedEntry.IntuneTab != null
                    ? loadedEntry.IntuneTab.NamingConvention
                    : loadedEntry.IntuneCustomAppPropertiesTab != null
                        ? loadedEntry.IntuneCustomAppPropertiesTab.NamingConvention
                        : loadedEntry.Rco?.IntuneNamingConvention;
                return (!target.IsBaseConfiguration && IsIntuneNamingConventionAutoDefaulted(target, raw))
                    ? target.DisplayName?.Trim()
                    : raw;
            }

            if (target.IsNew)
            {
                var raw = _draftSeedRco.TryGetValue(target, out var seedRco)
                    ? seedRco.IntuneNamingConvention
                    : _resolveNewConfigurationFloor?.Invoke()?.IntuneNamingConvention;
                return IsIntuneNamingConventionAutoDefaulted(target, raw) ? target.DisplayName?.Trim() : raw;
            }

            var stored = _resolveRco(target.ConfigId)?.IntuneNamingConvention;
            return IsIntuneNamingConventionAutoDefaulted(target, stored) ? target.DisplayName?.Trim() : stored;
        }

        /// <summary>
        /// Collects each entry's current state into a plain transport type --
        /// deliberately free of WPF/ViewModel references so it can be committed after
        /// this dialog has closed.
        /// </summary>
        public ConfigurationWizardCommitPlan BuildCommitPlan()
        {
            var plan = new ConfigurationWizardCommitPlan();

            foreach (var target in Targets)
            {
                if (!_entries.TryGetValue(target, out var entry))
                {
                    continue;
                }

                // Each tab writes into the same RCO in the order that follows. Where two tabs set
                // the same field, the later one wins. The ConfigMgr custom properties tab (1472)
                // overrides the WSUS naming tab's CustomName.
                entry.GeneralTab?.ApplyBlockingProcessesIfNeeded();
                entry.GeneralTab.ApplyToRightClickOptions(entry.Rco);
                entry.ConfigMgrTab?.ApplySettingsToRightClickOptions(entry.Rco);
                if (entry.WsusTab != null)
                {
                    // A blank naming value is stored as an empty string, never null. An empty name
                    // then follows the configuration's name (see IsCustomNameAutoDefaulted).
                    entry.Rco.CustomName = string.IsNullOrWhiteSpace(entry.WsusTab.NamingConvention)
                        ? string.Empty
                        : entry.WsusTab.NamingConvention.Trim();
                }

                if (entry.IntuneTab != null)
                {
                    entry.Rco.IntuneNamingConvention = string.IsNullOrWhiteSpace(entry.IntuneTab.NamingConvention)
                        ? string.Empty
                        : entry.IntuneTab.NamingConvention.Trim();
                }

                if (entry.AppExperienceTab != null)
                {
                    var appExperience = entry.AppExperienceTab.UserExperience.Model;
                    entry.Rco.AppInstallBehavior = appExperience.InstallationBehavior;
                    entry.Rco.ConfigMgrAppLogonRequirement = appExperience.LogonRequirement;
                    entry.Rco.ConfigMgrAppProgramVisibility = appExperience.ProgramVisibility;
                    entry.Rco.ConfigMgrAppRestartBehavior = appExperience.RestartBehavior;
                    entry.Rco.ConfigMgrAllowUserInteraction = appExperience.AllowUserInteraction;
                    entry.Rco.MaxRuntime = appExperience.MaxRuntime;
                    entry.Rco.EstimatedRuntime = appExperience.EstimatedRuntime;
                }

                if (entry.ConfigMgrCustomAppPropertiesTab != null)
                {
                    entry.Rco.CustomName = string.IsNullOrWhiteSpace(entry.ConfigMgrCustomAppPropertiesTab.CustomName)
                        ? string.Empty
                        : entry.ConfigMgrCustomAppPropertiesTab.CustomName.Trim();
                    var displayInfoEdit = new ConfigurationWizardDisplayInfoEdit
                    {
                        CustomLocalizedName = string.IsNullOrWhiteSpace(entry.ConfigMgrCustomAppPropertiesTab.CustomLocalizedName)
                            ? string.Empty
                            : entry.ConfigMgrCustomAppPropertiesTab.CustomLocalizedName.Trim(),
                        CustomDescription = string.IsNullOrWhiteSpace(entry.ConfigMgrCustomAppPropertiesTab.CustomDescription)
                            ? string.Empty
                            : entry.ConfigMgrCustomAppPropertiesTab.CustomDescription.Trim(),
                        CustomIconPath = string.IsNullOrWhiteSpace(entry.ConfigMgrCustomAppPropertiesTab.CustomIconPath)
                            ? string.Empty
                            : entry.ConfigMgrCustomAppPropertiesTab.CustomIconPath.Trim()
                    };
                    // A ConfigId means an existing configuration or a draft. The base has none, so
                    // its edit goes in the single base slot.
                    if (target.ConfigId != null)
                    {
                        plan.ExistingConfigurationConfigMgrDisplayInfoEdits[target.ConfigId.Value] = displayInfoEdit;
                    }
                    else
                    {
                        plan.ConfigMgrDisplayInfoEdit = displayInfoEdit;
                    }
                }

                entry.ScriptsTab?.ApplySettingsToRightClickOptions(entry.Rco);

                if (entry.IntuneCustomAppPropertiesTab != null)
                {
                    entry.Rco.IntuneNamingConvention = string.IsNullOrWhiteSpace(entry.IntuneCustomAppPropertiesTab.NamingConvention)
                        ? string.Empty
                        : entry.IntuneCustomAppPropertiesTab.NamingConvention.Trim();
                    var displayInfoEdit = new ConfigurationWizardIntuneDisplayInfoEdit
                    {
                        CustomDescription = string.IsNullOrWhiteSpace(entry.IntuneCustomAppPropertiesTab.CustomDescription)
                            ? string.Empty
                            : entry.IntuneCustomAppPropertiesTab.CustomDescription.Trim(),
                        CustomIconPath = string.IsNullOrWhiteSpace(entry.IntuneCustomAppPropertiesTab.CustomIconPath)
                            ? string.Empty
                            : entry.IntuneCustomAppPropertiesTab.CustomIconPath.Trim()
                    };
                    if (target.ConfigId != null)
                    {
                        plan.ExistingConfigurationIntuneDisplayInfoEdits[target.ConfigId.Value] = displayInfoEdit;
                    }
                    else
                    {
                        plan.IntuneDisplayInfoEdit = displayInfoEdit;
                    }
                }

                entry.SccmAdvancedTab?.ApplyToRightClickOptions(entry.Rco);
                entry.IntuneAdvancedTab?.ApplyToRightClickOptions(entry.Rco);

                // The runtime override is applied after the Advanced tabs, so it sees their
                // values.
                entry.GeneralTab?.ApplyBlockingProcessesRuntimeOverride(entry.Rco);

                if (entry.GeneralTab != null)
                {
                    // One changed target is enough to flag the whole plan. The flag is never reset
                    // to false here.
                    entry.GeneralTab.ApplyApplicationRequirementsIfNeeded();
                    if (entry.GeneralTab.ApplicationRequirementsChanged)
                    {
                        plan.ApplicationRequirementsChanged = true;
                    }
                }

                if (target.IsBaseConfiguration)
                {
                    // The base RCO is handed over as is. The auto-default backfill below never
                    // applies to it.
                    plan.BaseRco = entry.Rco;
                }
                else if (target.IsNew)
                {
                    var rco = entry.Rco;
                    // Auto-defaulted publishing identities take the new configuration's
                    // own name.
                    if (IsCustomNameAutoDefaulted(target, rco.CustomName))
                    {
                        // A draft whose identity still follows its name is saved under its final
                        // trimmed name, not under the stale seeded one.
                        rco.CustomName = target.DisplayName?.Trim();
                    }

                    if (IsIntuneNamingConventionAutoDefaulted(target, rco.IntuneNamingConvention))
                    {
                        rco.IntuneNamingConvention = target.DisplayName?.Trim();
                        rco.InheritIntuneNamingConvention = false;
                    }

                    plan.NewConfigurations.Add(new ConfigurationWizardNewConfiguration(target.DisplayName?.Trim(), rco, target.ConfigId));
                }
                else
                {
                    var rco = entry.Rco;
                    // A non-draft, non-base target always carries the ConfigId it was loaded with.
                    plan.ExistingConfigurationRcos[target.ConfigId.Value] = rco;

                    var trimmedName = target.DisplayName?.Trim();
                    // The rename is detected ignoring case. A case-only change is therefore not
                    // recorded as a rename.
                    if (!string.Equals(trimmedName, target.OriginalDisplayName?.Trim(), StringComparison.OrdinalIgnoreCase))
                    {
                        plan.Renames[target.ConfigId.Value] = trimmedName;

                        // An existing configuration whose publishing identity tabs were
                        // never touched (still empty/inherited) gets the just-renamed
                        // name -- otherwise renaming it would only ever change its tree
                        // display name, never its real published identity.
                        if (IsCustomNameAutoDefaulted(target, rco.CustomName))
                        {
                            rco.CustomName = trimmedName;
                        }

                        if (IsIntuneNamingConventionAutoDefaulted(target, rco.IntuneNamingConvention))
                        {
                            rco.IntuneNamingConvention = trimmedName;
                        }
                    }
                }
            }

            return plan;
        }

        // --- Dirty tracking ---

        private void MarkDirty()
        {
            // Before tracking starts (construction), add, duplicate and remove do not mark the
            // dialog dirty.
            if (!_trackChanges)
            {
                return;
            }

            _explicitDirty = true;
            HasPendingChanges = true;
        }

        /// <summary>
        /// The prompt signal: explicit edits since the last commit, or any target's
        /// current state differing from its just-preloaded baseline. Because dependent
        /// fields only become tracked once a target has been visited and preloaded,
        /// preloading alone changes nothing -- visiting an unchanged target stays clean,
        /// while any real field change still counts.
        /// </summary>
        private void EvaluateChanges()
        {
            if (!_trackChanges)
            {
                return;
            }

            // _explicitDirty stays set once any watched field, collection or draft add/remove
            // raises it. Only RebaselineAfterApply clears it. The signature comparison is the part
            // that can turn back to clean when a loaded section is put back to its baseline.
            HasPendingChanges = _explicitDirty ||
                _entries.Values.Any(HasSignatureChanged);
        }

        private static bool HasSignatureChanged(WizardTargetEntry entry)
        {
            // An entry still preloading has no baseline, so it never counts as changed here. Any
            // edit during preload is caught by the explicit watchers instead.
            return entry.IsPreloaded &&
                !string.Equals(entry.BaselineSignature, CaptureSignature(entry), StringComparison.Ordinal);
        }

        private static string CaptureSignature(WizardTargetEntry entry)
        {
            // Only the requirements selection and the two Advanced tabs feed the signature. Every
            // other field is tracked through the explicit dirty flag. A section added to
            // WatchLoadedSections must also be added here, or its edits can never make the dialog
            // dirty.
            return string.Join("~", new[]
            {
                entry.GeneralTab?.RequirementsSection?.GetSelectionSignature() ?? string.Empty,
                entry.SccmAdvancedTab?.GetStateSignature() ?? string.Empty,
                entry.IntuneAdvancedTab?.GetStateSignature() ?? string.Empty
            });
        }

        private void BeginPreload(WizardTargetEntry entry)
        {
            entry.PreloadTask = PreloadAsync(entry);
        }

        internal Task WaitForPreloadAsync()
        {
            // Only the selected target's preload is returned. Other visited targets may still be
            // loading when this completes.
            if (SelectedTarget != null && _entries.TryGetValue(SelectedTarget, out var entry))
            {
                return entry.PreloadTask ?? Task.CompletedTask;
            }

            return Task.CompletedTask;
        }

        // Hydrates the tabs that live on UserControls, which WPF creates lazily on first
        // display. Doing it per target at creation time means there is never a moment
        // where the user is looking at a half-bound control, even when they jump
        // straight to a later configuration. It yields to the UI between steps, since
        // each step materializes a whole control subtree, and kicks off every flow's
        // server round-trip up front so the per-section loads overlap.
        private async Task PreloadAsync(WizardTargetEntry entry)
        {
            var inFlight = new List<Task>();
            foreach (var step in GetPreloadSteps(entry))
            {
                // The code yields before each step, so each step runs after the dispatcher has
                // handled pending rendering and input. Each step's server call is started here but
                // not awaited, so the calls overlap.
                await YieldToUiAsync();
                try
                {
                    // This catch only covers a step that throws before it returns its task. A task
                    // that faults later is caught at the WhenAll below. WhenAll rethrows just the
                    // first fault, so only that one is logged.
                    inFlight.Add(step());
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogException("while starting a Configuration Wizard section preload", ex);
                }
            }

            try
            {
                // This await runs to completion even if sections fail, so every visited target
                // ends up preloaded and gets a baseline.
                await Task.WhenAll(inFlight);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while preloading a Configuration Wizard target's sections", ex);
            }

            // The baseline is taken only after every step has finished, including steps that
            // failed and were only logged. Its state at this moment becomes "unchanged". It is
            // stored before IsPreloaded is set, so HasSignatureChanged never compares against a
            // missing baseline.
            entry.BaselineSignature = CaptureSignature(entry);
            entry.IsPreloaded = true;
            // The loaded sections are watched only after the baseline is taken. Changes made while
            // the sections fill in from the server therefore never reach EvaluateChanges as edits.
            WatchLoadedSections(entry);
            EvaluateChanges();
        }

        // Every server round-trip a target has to make, one step per flow.
        private static IEnumerable<Func<Task>> GetPreloadSteps(WizardTargetEntry entry)
        {
            return (entry.GeneralTab?.GetPreloadSteps() ?? Enumerable.Empty<Func<Task>>())
                .Concat(entry.SccmAdvancedTab?.GetPreloadSteps() ?? Enumerable.Empty<Func<Task>>())
                .Concat(entry.IntuneAdvancedTab?.GetPreloadSteps() ?? Enumerable.Empty<Func<Task>>());
        }

        private static Task YieldToUiAsync()
        {
            var dispatcher = Application.Current?.Dispatcher;
            if (dispatcher == null)
            {
                return Task.CompletedTask;
            }

            var resumed = new TaskCompletionSource<bool>();
            // Background priority runs after input and render work already queued. Without a WPF
            // application (no dispatcher), the yield completes at once and the steps start back to
            // back.
            dispatcher.BeginInvoke(new Action(() => resumed.TrySetResult(true)), DispatcherPriority.Background);
            return resumed.Task;
        }

        private void WatchForChanges(ConfigurationWizardTarget target, WizardTargetEntry entry)
        {
            Watch(target);
            Watch(entry.GeneralTab);
            Watch(entry.GeneralTab?.MstCabViewModel);
            Watch(entry.GeneralTab?.LoggingTab);
            Watch(entry.GeneralTab?.PauseViewModel);
            Watch(entry.GeneralTab?.ReturnCodesTab);
            WatchCollection(entry.GeneralTab?.ReturnCodesTab?.ReturnCodes);
            Watch(entry.ConfigMgrTab);
            Watch(entry.SccmAdvancedTab);
            Watch(entry.SccmAdvancedTab?.ContentDistribution);
            Watch(entry.WsusTab);
            Watch(entry.IntuneTab);
            Watch(entry.AppExperienceTab);
            Watch(entry.ConfigMgrCustomAppPropertiesTab);
            Watch(entry.IntuneCustomAppPropertiesTab);
            Watch(entry.ScriptsTab);
            WatchCollection(entry.ScriptsTab?.AdditionalFiles);
            WatchCollection(entry.ScriptsTab?.AdditionalFolders);
        }

        /// <summary>
        /// Sections that only exist once preloaded. A selection or command flips
        /// <c>HasChanges</c> here and raises a prompt-eligible signal; the baseline
        /// comparison then decides whether the target is actually dirty, so a section
        /// the user explored without changing anything still saves silently.
        /// </summary>
        private void WatchLoadedSections(WizardTargetEntry entry)
        {
            WatchSelection(entry.GeneralTab?.RequirementsSection);
            Watch(entry.GeneralTab?.ConflictingProcessSection?.Picker);
            Watch(entry.GeneralTab?.CommandLineTab);
            if (entry.SccmAdvancedTab != null)
            {
                WatchTrigger(entry.SccmAdvancedTab.ConsoleFolderBrowser);
                WatchSelection(entry.SccmAdvancedTab.SccmRoleScopeTagsSection);
                WatchSelection(entry.SccmAdvancedTab.ContentDistribution.ContentDistributionSection);
                if (entry.SccmAdvancedTab.SccmCategoriesSection?.Picker is ConfigMgrCategorySelectorViewModel sccmCategories)
                {
                    WatchTriggerCollection(sccmCategories.AdminCategories);
                    WatchTriggerCollection(sccmCategories.UserCategories);
                }
            }

            if (entry.IntuneAdvancedTab != null)
            {
                WatchSelection(entry.IntuneAdvancedTab.IntuneCategoriesSection);
                WatchSelection(entry.IntuneAdvancedTab.IntuneEspSection);
                WatchSelection(entry.IntuneAdvancedTab.IntuneRoleScopeTagSection);
                Watch(entry.IntuneAdvancedTab.Win32OverridesSection?.Picker);
                Watch(entry.IntuneAdvancedTab.AssignmentsViewModel);
                WatchCollection(entry.IntuneAdvancedTab.AssignmentsViewModel?.RequiredAssignments);
                WatchCollection(entry.IntuneAdvancedTab.AssignmentsViewModel?.AvailableAssignments);
                WatchCollection(entry.IntuneAdvancedTab.AssignmentsViewModel?.UninstallAssignments);
            }
        }

        // Narrower than Watch: track a section's own collection replacement and the
        // items inside it without also subscribing HasChanges, which over-fires on
        // DB-load and hides the per-item signal.
        private void WatchSelection(WizardPickerSection section)
        {
            if (!(section?.Picker is SelectionViewModelBase picker))
            {
                return;
            }

            WatchTrigger(picker);
            WatchTriggerCollection(picker.View?.SourceCollection);
        }

        private void Watch(object candidate)
        {
            // _watched.Add rejects repeats, so each object gets at most one handler. An object
            // already passed to Watch is never also given the trigger handler, and the reverse
            // holds too.
            if (!(candidate is INotifyPropertyChanged observable) || !_watched.Add(candidate))
            {
                return;
            }

            observable.PropertyChanged += OnWatchedPropertyChanged;
        }

        private void WatchCollection(IEnumerable collection)
        {
            if (collection is INotifyCollectionChanged observable && _watched.Add(collection))
            {
                observable.CollectionChanged += OnWatchedCollectionChanged;
            }

            // Items are subscribed individually, so an edit inside an item counts, not just adds
            // and removes. A null collection is skipped.
            foreach (var item in collection ?? Enumerable.Empty<object>())
            {
                Watch(item);
            }
        }

        // Prompt-eligible, unlike Watch: raises a signal but not the *explicit* dirty
        // flag, so a target that was preloaded and then visited unchanged (HasChanges
        // legitimately flips during load) still saves silently.
        private void WatchTrigger(object candidate)
        {
            if (!(candidate is INotifyPropertyChanged observable) || !_watched.Add(candidate))
            {
                return;
            }

            observable.PropertyChanged += OnLoadedSectionPropertyChanged;
        }

        private void WatchTriggerCollection(IEnumerable collection)
        {
            if (collection is INotifyCollectionChanged observable && _watched.Add(collection))
            {
                observable.CollectionChanged += OnLoadedSectionCollectionChanged;
            }

            foreach (var item in collection ?? Enumerable.Empty<object>())
            {
                WatchTrigger(item);
            }
        }

        private void OnWatchedPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Field validation re-runs on every render and updates ValidationErrors;
            // counting that as a change would prompt on a tab that was visited but not
            // changed.
            if (IsTransientProperty(e.PropertyName))
            {
                return;
            }

            // Renaming a target carries its auto-defaulted publishing identity names
            // along with it.
            if (sender is ConfigurationWizardTarget renamedTarget &&
                e.PropertyName == nameof(ConfigurationWizardTarget.DisplayName))
            {
                // The linked names are updated before MarkDirty. Those assignments fire their own
                // tab change events, which are also counted as dirty.
                OnTargetDisplayNameChanged(renamedTarget);
            }

            MarkDirty();
        }

        private void OnTargetDisplayNameChanged(ConfigurationWizardTarget target)
        {
            if (target == null || target.IsBaseConfiguration)
            {
                return;
            }

            var newName = target.DisplayName?.Trim();
            // Clearing the name leaves the linked identities alone, so they do not become empty.
            if (string.IsNullOrEmpty(newName))
            {
                return;
            }

            if (_entries.TryGetValue(target, out var loadedEntry))
            {
                // Each check runs against the target's new name, but the old original name and any
                // "%OriginalName% - " form still count as auto-defaulted. Only untouched values
                // move.
                if (loadedEntry.ConfigMgrCustomAppPropertiesTab != null &&
                    IsCustomNameAutoDefaulted(target, loadedEntry.ConfigMgrCustomAppPropertiesTab.CustomName))
                {
                    loadedEntry.ConfigMgrCustomAppPropertiesTab.CustomName = newName;
                }

                if (loadedEntry.WsusTab != null &&
                    IsCustomNameAutoDefaulted(target, loadedEntry.WsusTab.NamingConvention))
                {
                    loadedEntry.WsusTab.NamingConvention = newName;
                }

                if (loadedEntry.IntuneCustomAppPropertiesTab != null &&
                    IsIntuneNamingConventionAutoDefaulted(target, loadedEntry.IntuneCustomAppPropertiesTab.NamingConvention))
                {
                    loadedEntry.IntuneCustomAppPropertiesTab.NamingConvention = newName;
                }

                if (loadedEntry.IntuneTab != null &&
                    IsIntuneNamingConventionAutoDefaulted(target, loadedEntry.IntuneTab.NamingConvention))
                {
                    loadedEntry.IntuneTab.NamingConvention = newName;
                }

                // Keep the raw seed (and any not-yet-built tab reading it) in step with a
                // rename immediately, rather than waiting for Apply/Save's BuildCommitPlan.
                if (loadedEntry.Rco != null)
                {
                    if (IsCustomNameAutoDefaulted(target, loadedEntry.Rco.CustomName))
                    {
                        loadedEntry.Rco.CustomName = newName;
                    }

                    if (IsIntuneNamingConventionAutoDefaulted(target, loadedEntry.Rco.IntuneNamingConvention))
                    {
                        loadedEntry.Rco.IntuneNamingConvention = newName;
                        loadedEntry.Rco.InheritIntuneNamingConvention = false;
                    }
                }
            }

            // This also covers drafts never visited, whose tabs have not been built yet.
            if (_draftSeedRco.TryGetValue(target, out var draftSeedRco))
            {
                if (IsCustomNameAutoDefaulted(target, draftSeedRco.CustomName))
                {
                    draftSeedRco.CustomName = newName;
                }

                if (IsIntuneNamingConventionAutoDefaulted(target, draftSeedRco.IntuneNamingConvention))
                {
                    draftSeedRco.IntuneNamingConvention = newName;
                    draftSeedRco.InheritIntuneNamingConvention = false;
                }
            }

            _lastRenamedNames[target] = newName;
        }

        private void OnWatchedCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Added items are subscribed. Removed items keep their handler until
            // StopWatchingForChanges.
            foreach (var added in e.NewItems ?? System.Array.Empty<object>())
            {
                Watch(added);
            }

            MarkDirty();
        }

        private void OnLoadedSectionPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (IsTransientProperty(e.PropertyName))
            {
                return;
            }

            EvaluateChanges();
        }

        private void OnLoadedSectionCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            foreach (var added in e.NewItems ?? System.Array.Empty<object>())
            {
                WatchTrigger(added);
            }

            EvaluateChanges();
        }

        /// <summary>
        /// Whether a property belongs to the UI machinery around a tab rather than to
        /// its *state* (a selection, a text value, a target's name). Validation output
        /// and busy flags change on every render without anything having been edited,
        /// so counting them would make merely *visiting* a target mark it dirty.
        /// </summary>
        private static bool IsTransientProperty(string propertyName)
        {
            if (string.IsNullOrEmpty(propertyName))
            {
                return false;
            }

            // A substring match, so any property containing "ValidationError" is ignored, whatever
            // its case.
            if (propertyName.IndexOf("ValidationError", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return true;
            }

            return propertyName == nameof(ViewModelBase.HasChanges)
                || propertyName == nameof(ViewModelBase.HasErrors)
                || propertyName == nameof(ViewModelBase.IsLoading)
                || propertyName == nameof(ViewModelBase.IsBusy)
                || propertyName == nameof(ViewModelBase.IsUploading)
                || propertyName == nameof(ViewModelBase.ValidationErrors);
        }

        private void StopWatchingForChanges()
        {
            foreach (var observable in _watched)
            {
                if (observable is INotifyPropertyChanged propertyNotifier)
                {
                    // Both handlers are removed from every object, since the set does not record
                    // which handler each object received. Removing one that was never added has no
                    // effect.
                    propertyNotifier.PropertyChanged -= OnWatchedPropertyChanged;
                    propertyNotifier.PropertyChanged -= OnLoadedSectionPropertyChanged;
                }

                if (observable is INotifyCollectionChanged collectionNotifier)
                {
                    collectionNotifier.CollectionChanged -= OnWatchedCollectionChanged;
                    collectionNotifier.CollectionChanged -= OnLoadedSectionCollectionChanged;
                }
            }

            _watched.Clear();
        }
    }
}
