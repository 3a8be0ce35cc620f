using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View.ConflictingProcess;
using CalteVan.ViewModel.ConflictingProcess;
using CalteVan.Services;
using CalteVan.Wrapper;

namespace CalteVan.ViewModel.ConfigurationWizard
{
    /// <summary>
    /// ViewModel backing the new wizard's General tab. Owns the configuration's identity
    /// (<see cref="Target"/>, <see cref="ConfigurationName"/>) plus every sub-panel that
    /// belongs on this tab - the MST/CAB picker, the uninstall Return Codes editor,
    /// the per-target Logging override, the delete-shortcut toggle, and the
    /// disable-self-updater toggle - along with the visibility scaffolding each
    /// sub-panel needs.
    ///
    /// Each sub-panel keeps its own existing view + ViewModel; this class only wires
    /// them up so the wizard host view can lay them out alongside the configuration
    /// name without needing to know each sub-panel's internals. Logic for the
    /// sub-panels themselves stays in their owning ViewModels.
    /// </summary>
    public class ConfigurationWizardGeneralTabViewModel : ViewModelBase
    {
        private bool _isDeleteShortcutEnabled;
        private bool _isDisableSelfUpdaterEnabled;
        private bool _isInstallBehaviorEnabled;
        private bool _isFeatured;
        private bool _isExcludedFromAutoEnroll;
        private bool _isMetadataOnly;
        private bool _isRecreateDetectionEnabled;
        private bool _isPublishNowEnabled;
        private bool _isRepublishEnabled;
        private readonly Product _applicationRequirementsProduct;
        private readonly SupportedProductTarget _applicationRequirementsProductType;
        private readonly ISubFormFactory _subFormFactory;
        private readonly ApplicationRequirementArchitecture _applicationRequirementsOriginalArchitectures;
        private readonly OSRequirement _applicationRequirementsOriginalOsRequirement;

        private readonly ICoreSettingsService? _coreSettingsService;
        private readonly Tenant? _blockingProcessesTenant;
        private readonly bool _isMultitenantEnabled;
        private readonly ProductType _productType;
        private readonly Product? _blockingProcessesProduct;
        private BlockingProcessManagementPolicy? _blockingProcessManagementPolicy;
        private string _customizedKillProcessList;
        private string _customizedSkipProcessList;
        private int _blockingProcessesMaxRuntime;
        private PublishingOptions? _blockingProcessesPublishingOptionsOverride;
        private bool _blockingProcessesMaxRuntimeTouched;

        private readonly ConflictingProcessOptionsViewModel? _conflictingProcessViewModel;

        private readonly DelegateCommand _toggleRecreateDetectionCommand;
        private readonly DelegateCommand _toggleRepublishCommand;
        private readonly DelegateCommand _togglePublishNowCommand;
        private bool _isQuickFlagBusy;
        private bool _isPauseSaveInFlight;
        private ProductPauseViewModel? _pauseViewModel;

        // Catalog return codes: deferred to section-load (warm-up) time.
        private readonly IPackageRepository? _catalogReturnCodesRepository;
        private readonly Product? _catalogReturnCodesProduct;

        /// <summary>Test/back-compat overload (no quick-flag callbacks).</summary>
        public ConfigurationWizardGeneralTabViewModel(
            ConfigurationWizardTarget target,
            RightClickOptions sourceRco,
            bool isMstFileApplicable)
            : this(target, sourceRco, isMstFileApplicable, null, null, false)
        {
        }

        /// <summary>
        /// Loads the initial state from <paramref name="target"/> bootstrap,
        /// <paramref name="sourceRco"/> snapshot, and product flags that the host
        /// view supplies. The wizard host is responsible for threading the correct
        /// runtime values in for case 4 (delete shortcut visibility) and case 5
        /// (disable self-updater visibility) when no product template is available.
        /// </summary>
        public ConfigurationWizardGeneralTabViewModel(
            ConfigurationWizardTarget target,
            RightClickOptions sourceRco,
            bool isMstFileApplicable,
            Product? product,
            IValidationService? validationService,
            bool useProgramDataForLogging,
            bool isInstallBehaviorApplicable = false,
            ConfigurationWizardQuickFlagCallbacks? quickFlagCallbacks = null,
            IPackageRepository? packageRepository = null,
            ProductType productType = default,
            IMessageDialogService? messageDialogService = null,
            IProgressService? progressService = null,
            SupportedProductTarget supportedProductTarget = default,
            bool isApplicationRequirementsApplicable = false,
            ISubFormFactory? subFormFactory = null,
            ICoreSettingsService? coreSettingsService = null,
            Tenant? blockingProcessesTenant = null,
            bool isMultitenantEnabled = false,
            bool? isDeleteShortcutApplicableOverride = null,
            bool? isDisableSelfUpdaterApplicableOverride = null,
            bool? isLoggingApplicableOverride = null,
            string? contentAppId = null,
            IAdditionalContentClient? additionalContentClient = null,
            AlroRex.Factories.ILoggerFactory? loggerFactory = null)
            : base(loggerFactory)
        {
            // The target is required because ConfigurationName and IsBaseConfiguration read
            // through it.
            Target = target ?? throw new ArgumentNullException(nameof(target));
            if (sourceRco == null)
                throw new ArgumentNullException(nameof(sourceRco));

            IsMstFileApplicable = isMstFileApplicable;
            MstCabViewModel = new ManageMstFileViewModel(
                sourceRco.TransformFile,
                sourceRco.CabTransformFile,
                productType,
                contentAppId,
                additionalContentClient,
                loggerFactory);

            QuickFlagCallbacks = quickFlagCallbacks;
            if (quickFlagCallbacks != null)
            {
                // Each flag is seeded from its read callback. A missing reader leaves the flag
                // false.
                _isFeatured = quickFlagCallbacks.ReadIsFeatured?.Invoke() ?? false;
                _isExcludedFromAutoEnroll = quickFlagCallbacks.ReadExcludedFromAutoEnroll?.Invoke() ?? false;
                _isMetadataOnly = quickFlagCallbacks.ReadMetadataOnly?.Invoke() ?? false;
                _isRecreateDetectionEnabled = quickFlagCallbacks.ReadRecreateDetection?.Invoke() ?? false;
                _isPublishNowEnabled = quickFlagCallbacks.ReadPublishNow?.Invoke() ?? false;
                _isRepublishEnabled = quickFlagCallbacks.ReadRepublish?.Invoke() ?? false;
                AttachPauseViewModel(quickFlagCallbacks.CreatePauseViewModel?.Invoke());
            }

            ToggleFeaturedAppCommand = new DelegateCommand(OnToggleFeaturedApp);
            ToggleAutoEnrollCommand = new DelegateCommand(OnToggleAutoEnroll);
            ToggleMetadataOnlyCommand = new DelegateCommand(OnToggleMetadataOnly);
            // These three toggles may need a save first. They share the busy flag, so only one
            // runs at a time, and they are disabled while it is set. The featured, auto-enroll and
            // metadata-only commands are synchronous and not gated.
            _toggleRecreateDetectionCommand = new DelegateCommand(
                async () => await RunSaveRequiredToggleAsync(OnToggleRecreateDetectionAsync, nameof(IsRecreateDetectionEnabled)),
                () => !IsQuickFlagBusy);
            _toggleRepublishCommand = new DelegateCommand(
                async () => await RunSaveRequiredToggleAsync(OnToggleRepublishAsync, nameof(IsRepublishEnabled)),
                () => !IsQuickFlagBusy);
            _togglePublishNowCommand = new DelegateCommand(
                async () => await RunSaveRequiredToggleAsync(OnTogglePublishNowAsync, nameof(IsPublishNowEnabled)),
                () => !IsQuickFlagBusy);

            // Case 4: delete-shortcut is meaningful whenever the product template carries
            // a non-empty ShortcutFileName; case 5: disable-self-updater is meaningful
            // whenever the template carries any SelfUpdaterAction. Without a product
            // template, the host's pre-computed values are used.
            IsDeleteShortcutApplicable = product != null
                ? !string.IsNullOrEmpty(product.ShortcutFileName)
                : isDeleteShortcutApplicableOverride ?? false;
            // Loaded even when the toggle is not applicable. It is written back only when
            // applicable.
            IsDeleteShortcutEnabled = sourceRco.IsDeleteShortCutEnabled;

            IsDisableSelfUpdaterApplicable = product != null
                ? product.SelfUpdaterActions.Count > 0
                : isDisableSelfUpdaterApplicableOverride ?? false;
            IsDisableSelfUpdaterEnabled = sourceRco.IsDisableSelfUpdaterEnabled;

            IsInstallBehaviorApplicable = isInstallBehaviorApplicable;
            IsInstallBehaviorEnabled = sourceRco.EnableInstallBehavior;

            ReturnCodesTab = product != null
                ? new ReturnCodesViewModel(product, validationService, sourceRco.ReturnCodes)
                : null;
            if (ReturnCodesTab != null
                && packageRepository != null
                && CatalogReturnCodes.AppliesTo(productType))
            {
                // The catalog lookup runs only for a product with an ID and no template return
                // codes. Storing the repository is what turns LoadsCatalogReturnCodes on.
                // BeginCatalogReturnCodesLoad puts the editor into its loading state; the query
                // itself runs later as a preload step.
                if (product!.ProductId.HasValue &&
                    !product.ReturnCodes.Any())
                {
                    _catalogReturnCodesRepository = packageRepository;
                    _catalogReturnCodesProduct = product;
                    ReturnCodesTab.BeginCatalogReturnCodesLoad();
                }
            }

            LoggingTab = new ManageLoggingOptionsViewModel(
                sourceRco.LoggingOptions ?? new LoggingOptions(),
                useProgramDataForLogging,
                validationService);

            IsLoggingApplicable = product != null
                ? product.SupportsLogging
                : isLoggingApplicableOverride ?? false;

            CommandLineTab = product != null && packageRepository != null
                ? new AdditionalCommandLineViewModel(
                    packageRepository,
                    product,
                    productType,
                    useProgramData: false,
                    validationService: null,
                    messageDialogService: messageDialogService,
                    progressService: progressService,
                    null,
                    true)
                : null;

            IsApplicationRequirementsApplicable = isApplicationRequirementsApplicable;
            // Stored as given, even when null. ApplyApplicationRequirementsIfNeeded reads it
            // through a null-conditional.
            _applicationRequirementsProduct = product!;
            _applicationRequirementsProductType = supportedProductTarget;
            _subFormFactory = subFormFactory!;

            ApplicableArchitectureViewModel? applicableArchitectureViewModel = null;
            if (IsApplicationRequirementsApplicable && subFormFactory != null && product != null)
            {
                applicableArchitectureViewModel = subFormFactory
                    .CreateApplicableArchitectureView(product, supportedProductTarget)
                    .DataContext as ApplicableArchitectureViewModel;

                // The snapshot is taken only when the editor applies and the product already has
                // ApplicableArchitectures. Otherwise the originals stay at their defaults.
                if (product.ApplicableArchitectures != null)
                {
                    _applicationRequirementsOriginalArchitectures = product.ApplicableArchitectures.SupportedArchitectures;
                    _applicationRequirementsOriginalOsRequirement = product.ApplicableArchitectures.OSRequirement;
                }
            }

            // The section is built even without a view model, so the preload step and
            // ApplyIfNeeded can always be called on it.
            RequirementsSection = new WizardPickerSection(applicableArchitectureViewModel, applicableArchitectureViewModel?.OkCommand);

            // Blocking process management: the wizard hosts the same
            // ConflictingProcessOptionsView used by the management view window.
            // It is built only when a product is available.
            _coreSettingsService = coreSettingsService;
            _blockingProcessesTenant = blockingProcessesTenant;
            _isMultitenantEnabled = isMultitenantEnabled;
            _productType = productType;
            _blockingProcessesProduct = product;
            IsBlockingProcessesApplicable = product != null;

            if (IsBlockingProcessesApplicable)
            {
                _blockingProcessManagementPolicy = sourceRco.BlockingProcessManagementPolicy;
                _customizedKillProcessList = sourceRco.CustomizedKillProcessList;
                _customizedSkipProcessList = sourceRco.CustomizedSkipProcessList;

                // Seed the section's Max Runtime spinner with the runtime already in effect
                // for this configuration: the per-configuration value for ConfigMgr, otherwise
                // the PublishingOptions override, then the tenant's publishing settings, then 0.
                _blockingProcessesPublishingOptionsOverride = sourceRco.PublishingOptionsOverride;
                // Other product types keep a runtime of 0. Example for Intune: no override and a
                // tenant MaxRunTime of 60 seeds 60.
                if (IsConfigMgrProductType(productType))
                {
                    _blockingProcessesMaxRuntime = sourceRco.MaxRuntime;
                }
                else if (IsIntuneProductType(productType))
                {
                    _blockingProcessesMaxRuntime = _blockingProcessesPublishingOptionsOverride?.MaxRunTime
                                                   ?? blockingProcessesTenant?.PublishingSettings?.MaxRunTime
                                                   ?? 0;
                }

                if (_subFormFactory != null)
                {
                    // Seed the branding group with the global company logo path and name.
                    CoreSettings? coreSettings = coreSettingsService?.GetCoreSettings();

                    // Automatic process handling is offered only when the product installs as
                    // SYSTEM.
                    bool automaticProcessHandlingEnabled =
                        product!.InstallationBehavior == evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior.System;

                    ConflictingProcessOptionsView sectionView = _subFormFactory.CreateConflictingProcessOptionsView(
                        _blockingProcessManagementPolicy,
                        coreSettings?.CompanyLogoImagePath,
                        coreSettings?.OrganizationName,
                        _customizedKillProcessList,
                        product.KillProcessList,
                        _customizedSkipProcessList,
                        product.SkipProcessList,
                        blockingProcessesTenant,
                        isMultitenantEnabled,
                        productType,
                        true,
                        automaticProcessHandlingEnabled,
                        _blockingProcessesMaxRuntime,
                        _blockingProcessesPublishingOptionsOverride);

                    // If the view's DataContext is not a ConflictingProcessOptionsViewModel, the
                    // section has no view model. ApplyBlockingProcessesIfNeeded then does nothing.
                    _conflictingProcessViewModel = sectionView?.DataContext as ConflictingProcessOptionsViewModel;
                }
            }

            ConflictingProcessSection = new WizardPickerSection(
                _conflictingProcessViewModel,
                _conflictingProcessViewModel?.OkCommand);
        }

        /// <summary>
        /// Configuration slot the wizard saves into.
        /// </summary>
        public ConfigurationWizardTarget Target { get; }

        /// <summary>
        /// Convenience pass-through so the view can disable the rename row when the
        /// target is the root configuration.
        /// </summary>
        public bool IsBaseConfiguration => Target.IsBaseConfiguration;

        /// <summary>
        /// Set once at construction. When false the host hides the MST/CAB picker and
        /// the transform files are not written back on save.
        /// </summary>
        public bool IsMstFileApplicable { get; }

        /// <summary>
        /// Editable display name shown at the top of the tab, passed through to
        /// <see cref="ConfigurationWizardTarget.DisplayName"/>.
        /// </summary>
        public string ConfigurationName
        {
            get => Target.DisplayName;
            set => Target.DisplayName = value;
        }

        /// <summary>
        /// Pass-through ViewModel for the reused MST + CAB picker.
        /// </summary>
        public ManageMstFileViewModel MstCabViewModel { get; }

        /// <summary>
        /// Pass-through ViewModel for the reused uninstall ReturnCodes editor.
        /// Null when no product template is available.
        /// </summary>
        public ReturnCodesViewModel? ReturnCodesTab { get; }

        /// <summary>
        /// Pass-through ViewModel for the per-target Logging options.
        /// </summary>
        public ManageLoggingOptionsViewModel? LoggingTab { get; }

        /// <summary>
        /// True when the product supports logging, or the host's override when no
        /// product template is available. Gates writing the logging options back on save.
        /// </summary>
        public bool IsLoggingApplicable { get; }

        /// <summary>
        /// Pass-through ViewModel for the additional command line argument editor.
        /// Null when construction inputs aren't available (no active <see cref="Product"/>,
        /// or the host wasn't given a package repository to query product properties).
        /// </summary>
        public AdditionalCommandLineViewModel? CommandLineTab { get; }

        /// <summary>
        /// True when the host decided the Application Requirements editor applies
        /// to this target.
        /// </summary>
        public bool IsApplicationRequirementsApplicable { get; }

        /// <summary>
        /// Set by <see cref="ApplyApplicationRequirementsIfNeeded"/>: true when the
        /// supported architectures or the OS requirement differ from the snapshot taken
        /// when the tab view model was created.
        /// </summary>
        public bool ApplicationRequirementsChanged { get; private set; }

        public WizardPickerSection RequirementsSection { get; }

        /// <summary>
        /// Iterator of deferred steps. Nothing loads until the caller enumerates and invokes each
        /// delegate, and the optional steps are included only when their section exists.
        /// </summary>
        public IEnumerable<Func<Task>> GetPreloadSteps()
        {
            yield return () => RequirementsSection.EnsureLoadedAsync(true);
            yield return () => ConflictingProcessSection.EnsureLoadedAsync(true);
            if (CommandLineTab != null)
                yield return () => CommandLineTab.EnsureLoadedAsync(true);
            if (LoadsCatalogReturnCodes)
                yield return LoadCatalogReturnCodesAsync;
        }

        public bool LoadsCatalogReturnCodes =>
            _catalogReturnCodesRepository != null;

        private async Task LoadCatalogReturnCodesAsync()
        {
            try
            {
                // The packages must be ready before GetPackageDtos is queried.
                // CancellationToken.None means this wait cannot be cancelled from here.
                await _catalogReturnCodesRepository!.WaitForPackagesToBeReady(CancellationToken.None);
                var dtos = await _catalogReturnCodesRepository.GetPackageDtos(
                    _productType,
                    productId: _catalogReturnCodesProduct!.ProductId.ToString());
                // Takes the newest package that has any return codes. Example: packages created on
                // days 3 (none), 2 (two codes) and 1 (five codes) yield day 2's two codes. If none
                // qualify, null is applied.
                IReadOnlyList<ReturnCodeEntry>? returnCodes =
                    dtos?.OrderByDescending(static dto => dto.CreationDate)
                        .Select(static dto => dto.ReturnCodes)
                        .FirstOrDefault(static returnCodes =>
                            returnCodes is { Count: > 0 });

                _uiLogger?.LogDebug(
                    $"[ReturnCodes] Loaded {returnCodes?.Count ?? 0} catalog SDP return code(s) for product [{_catalogReturnCodesProduct!.Name}] ({_catalogReturnCodesProduct.ProductId}).");

                ReturnCodesTab!.ApplyCatalogReturnCodes(returnCodes);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException(
                    $"while loading catalog SDP return codes for product [{_catalogReturnCodesProduct!.Name}] ({_catalogReturnCodesProduct.ProductId})",
                    ex);
                // Failures stay inside this step. The editor is marked unavailable instead of the
                // exception reaching the preload runner.
                ReturnCodesTab!.MarkCatalogReturnCodesUnavailable();
            }
        }

        public void ApplyApplicationRequirementsIfNeeded()
        {
            if (!IsApplicationRequirementsApplicable)
            {
                return;
            }

            // Apply first, so the product's ApplicableArchitectures holds the section's edits
            // before it is compared with the construction-time snapshot.
            RequirementsSection.ApplyIfNeeded();

            if (_applicationRequirementsProduct?.ApplicableArchitectures != null)
            {
                // Without ApplicableArchitectures the flag keeps its previous value.
                ApplicationRequirementsChanged =
                    _applicationRequirementsProduct.ApplicableArchitectures.SupportedArchitectures !=
                        _applicationRequirementsOriginalArchitectures ||
                    _applicationRequirementsProduct.ApplicableArchitectures.OSRequirement !=
                        _applicationRequirementsOriginalOsRequirement;
            }
        }

        /// <summary>
        /// True when a product is available for the active target. Drives the host's
        /// Blocking Processes section visibility.
        /// </summary>
        public bool IsBlockingProcessesApplicable { get; }

        /// <summary>
        /// Host for the embedded ConflictingProcess options section shown under the
        /// "Blocking Processes" section header.
        /// </summary>
        public WizardPickerSection ConflictingProcessSection { get; }

        // Push the section's working state back into the wizard-owned copy before Save
        // writes it into the RCO. The embedded section binds to its own
        // ConflictingProcessOptionsViewModel instance, so its edits never reach the
        // wizard's policy / process lists / max runtime directly.
        public void ApplyBlockingProcessesIfNeeded()
        {
            if (!IsBlockingProcessesApplicable || _conflictingProcessViewModel == null)
                return;

            // Nothing to apply when the section was never loaded.
            if (!ConflictingProcessSection.HasLoaded)
                return;

            // An invalid process list blocks everything below, including the branding write to
            // CoreSettings.
            if (!_conflictingProcessViewModel.IsProcessListValid)
                return;

            ConflictingProcessSection.ApplyIfNeeded();

            // This changes the shared CoreSettings object returned by the service, so the branding
            // applies beyond this configuration. This method does not save it.
            CoreSettings? coreSettings = _coreSettingsService?.GetCoreSettings();
            if (coreSettings != null)
            {
                // Write the company logo path and organization name to the global CoreSettings.
                coreSettings.CompanyLogoImagePath = _conflictingProcessViewModel.CompanyLogoPath;
                coreSettings.OrganizationName = _conflictingProcessViewModel.OrganizationName;

                // Multitenant: make sure the tenant list carries the wizard's tenant, adding
                // it when missing or copying its branding and notification settings onto the
                // existing entry when it is a different instance.
                if (IsIntuneProductType(_productType) &&
                    _blockingProcessesTenant != null &&
                    coreSettings.IntuneTenants != null)
                {
                    // Tenants are matched by Id. When the list already holds the same instance,
                    // its values are already current and nothing is copied.
                    Tenant? existingTenant = coreSettings.IntuneTenants.FirstOrDefault(
                        t => t.Id == _blockingProcessesTenant.Id);

                    if (existingTenant == null)
                        coreSettings.IntuneTenants.Add(_blockingProcessesTenant);
                    else if (!ReferenceEquals(existingTenant, _blockingProcessesTenant))
                    {
                        existingTenant.CompanyLogoPath = _blockingProcessesTenant.CompanyLogoPath;
                        existingTenant.OrganizationName = _blockingProcessesTenant.OrganizationName;
                        existingTenant.OverrideCompanyLogoPath = _blockingProcessesTenant.OverrideCompanyLogoPath;
                        existingTenant.OverrideEnduserNotificationLocalization = _blockingProcessesTenant.OverrideEnduserNotificationLocalization;
                        existingTenant.LastSelectedNotificationIntent = _blockingProcessesTenant.LastSelectedNotificationIntent;
                        existingTenant.LastSelectedNotificationLanguage = _blockingProcessesTenant.LastSelectedNotificationLanguage;
                    }
                }
            }

            // The policy is cloned so later edits in the section cannot reach the wizard's copy
            // after Apply.
            _blockingProcessManagementPolicy = _conflictingProcessViewModel.Policy.Model.Clone();

            _customizedKillProcessList = _conflictingProcessViewModel.CustomizedKillProcessList;
            _customizedSkipProcessList = _conflictingProcessViewModel.CustomizedSkipProcessList;

            // Only a positive runtime is committed.
            int adjustedMaxRuntime = _conflictingProcessViewModel.AdjustedMaxRuntime;
            // Zero or a negative runtime leaves both the stored runtime and the touched flag
            // unchanged. ApplyBlockingProcessesRuntimeOverride then writes nothing.
            if (adjustedMaxRuntime > 0)
            {
                if (IsConfigMgrProductType(_productType))
                {
                    _blockingProcessesMaxRuntime = adjustedMaxRuntime;
                    _blockingProcessesMaxRuntimeTouched = true;
                }
                else if (IsIntuneProductType(_productType))
                {
                    // Take a clone of the section's PublishingOptions override, falling back
                    // to the wizard's current one, and store the new runtime on it.
                    _blockingProcessesPublishingOptionsOverride = _conflictingProcessViewModel.PublishingOptionsOverride?.Clone()
                        ?? _blockingProcessesPublishingOptionsOverride;
                    if (_blockingProcessesPublishingOptionsOverride != null)
                    {
                        _blockingProcessesPublishingOptionsOverride.MaxRunTime = adjustedMaxRuntime;
                    }

                    _blockingProcessesMaxRuntimeTouched = true;
                }
            }
        }

        /// <summary>
        /// True for the six Intune product types.
        /// </summary>
        private static bool IsIntuneProductType(ProductType productType) =>
            productType == ProductType.IntuneApp ||
            productType == ProductType.IntuneCustomApp ||
            productType == ProductType.IntuneWinGetApp ||
            productType == ProductType.IntuneUpdate ||
            productType == ProductType.IntuneCustomUpdate ||
            productType == ProductType.IntuneWinGetUpdate;

        /// <summary>
        /// True for the three ConfigMgr product types, whose configurations keep their own MaxRuntime.
        /// </summary>
        private static bool IsConfigMgrProductType(ProductType productType) =>
            productType is ProductType.ConfigMgrApp or ProductType.ConfigMgrCustomApp or ProductType.ConfigMgrWinGetApp;

        /// <summary>
        /// Case 4 visibility gate. True when the product template carries a non-empty
        /// ShortcutFileName; without a template, the host's override is used.
        /// </summary>
        public bool IsDeleteShortcutApplicable { get; }

        /// <summary>
        /// Case 4 checkbox state. Two-way bound by the view's checkbox. Initialized from
        /// <see cref="RightClickOptions.IsDeleteShortCutEnabled"/>; mutated in-memory only -
        /// the host wires the actual disk save on Save.
        /// </summary>
        public bool IsDeleteShortcutEnabled
        {
            get => _isDeleteShortcutEnabled;
            set => SetProperty(ref _isDeleteShortcutEnabled, value);
        }

        /// <summary>
        /// Case 5 visibility gate. True when the product template has any self-updater
        /// actions; without a template, the host's override is used.
        /// </summary>
        public bool IsDisableSelfUpdaterApplicable { get; }

        /// <summary>
        /// Case 5 checkbox state. Two-way bound by the view's checkbox; mirrors
        /// <see cref="IsDeleteShortcutEnabled"/>'s semantics.
        /// </summary>
        public bool IsDisableSelfUpdaterEnabled
        {
            get => _isDisableSelfUpdaterEnabled;
            set => SetProperty(ref _isDisableSelfUpdaterEnabled, value);
        }

        /// <summary>
        /// "Enable as a user installation" visibility gate. The host computes the
        /// matching boolean per dispatch context.
        /// </summary>
        public bool IsInstallBehaviorApplicable { get; }

        /// <summary>
        /// "Enable as a user installation" checkbox state. Two-way bound by the view's
        /// checkbox; mirrors <see cref="IsDeleteShortcutEnabled"/>'s semantics (initialized
        /// from <see cref="RightClickOptions.EnableInstallBehavior"/>, mutated in-memory
        /// only).
        /// </summary>
        public bool IsInstallBehaviorEnabled
        {
            get => _isInstallBehaviorEnabled;
            set => SetProperty(ref _isInstallBehaviorEnabled, value);
        }

        public ConfigurationWizardQuickFlagCallbacks? QuickFlagCallbacks { get; }

        public bool ShowQuickFlagsSection => QuickFlagCallbacks != null;

        public ProductPauseViewModel? PauseViewModel
        {
            get => _pauseViewModel;
            private set => SetProperty(ref _pauseViewModel, value);
        }

        public bool IsQuickFlagBusy
        {
            get => _isQuickFlagBusy;
            private set
            {
                // CanExecuteChanged is raised only on a real change. The null-conditionals matter
                // because the command fields are unset until the constructor assigns them.
                if (!SetProperty(ref _isQuickFlagBusy, value))
                {
                    return;
                }

                _toggleRecreateDetectionCommand?.RaiseCanExecuteChanged();
                _toggleRepublishCommand?.RaiseCanExecuteChanged();
                _togglePublishNowCommand?.RaiseCanExecuteChanged();
            }
        }

        public bool ShowFeaturedAppFlag => QuickFlagCallbacks?.ToggleFeaturedApp != null;
        public bool ShowExcludeFromAutoEnrollFlag => QuickFlagCallbacks?.ToggleAutoEnroll != null;
        /// <summary>
        /// The section also shows without a pause view model when pause is deferred until the
        /// configuration is saved.
        /// </summary>
        public bool ShowPauseSection => PauseViewModel != null || (QuickFlagCallbacks?.IsPauseDeferredUntilSaved ?? false);
        public bool ShowMetadataOnlyFlag => QuickFlagCallbacks?.SetMetadataOnly != null;
        public bool ShowRecreateDetectionFlag => QuickFlagCallbacks?.ToggleRecreateDetection != null;
        public bool IsProductFlagsAvailable => QuickFlagCallbacks?.IsProductFlagsAvailable ?? false;
        /// <summary>
        /// The message appears only when the quick-flags section is visible but the product flags
        /// cannot be used yet.
        /// </summary>
        public string? QuickFlagsUnavailableMessage =>
            ShowQuickFlagsSection && !IsProductFlagsAvailable
                ? "Save this configuration first to use Publishing Options and Pause Updates."
                : null;

        public bool IsFeatured
        {
            get => _isFeatured;
            private set => SetProperty(ref _isFeatured, value);
        }

        public bool IsExcludedFromAutoEnroll
        {
            get => _isExcludedFromAutoEnroll;
            private set => SetProperty(ref _isExcludedFromAutoEnroll, value);
        }

        public bool IsMetadataOnly
        {
            get => _isMetadataOnly;
            private set => SetProperty(ref _isMetadataOnly, value);
        }

        public bool IsRecreateDetectionEnabled
        {
            get => _isRecreateDetectionEnabled;
            private set => SetProperty(ref _isRecreateDetectionEnabled, value);
        }

        public bool IsPublishNowEnabled
        {
            get => _isPublishNowEnabled;
            private set => SetProperty(ref _isPublishNowEnabled, value);
        }

        public bool IsRepublishEnabled
        {
            get => _isRepublishEnabled;
            private set => SetProperty(ref _isRepublishEnabled, value);
        }

        public ICommand ToggleFeaturedAppCommand { get; }
        public ICommand ToggleAutoEnrollCommand { get; }
        public ICommand ToggleMetadataOnlyCommand { get; }
        public ICommand ToggleRecreateDetectionCommand => _toggleRecreateDetectionCommand;
        public ICommand ToggleRepublishCommand => _toggleRepublishCommand;
        public ICommand TogglePublishNowCommand => _togglePublishNowCommand;

        private void OnToggleFeaturedApp()
        {
            QuickFlagCallbacks?.ToggleFeaturedApp?.Invoke();
            // The value is re-read from the callback instead of flipped locally, so the checkbox
            // shows what the callback stored. The explicit raise is needed because SetProperty
            // stays silent when the value did not change, and the control would otherwise keep its
            // own flipped state.
            IsFeatured = QuickFlagCallbacks?.ReadIsFeatured?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsFeatured));
        }

        private void OnToggleAutoEnroll()
        {
            QuickFlagCallbacks?.ToggleAutoEnroll?.Invoke();
            IsExcludedFromAutoEnroll = QuickFlagCallbacks?.ReadExcludedFromAutoEnroll?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsExcludedFromAutoEnroll));
        }

        private void OnToggleMetadataOnly()
        {
            // The requested value comes from the displayed state. The value shown afterwards is
            // whatever ReadMetadataOnly returns, which may differ.
            bool next = !IsMetadataOnly;
            QuickFlagCallbacks?.SetMetadataOnly?.Invoke(next);
            IsMetadataOnly = QuickFlagCallbacks?.ReadMetadataOnly?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsMetadataOnly));
        }

        private async Task OnToggleRecreateDetectionAsync()
        {
            await InvokeQuickFlagToggleAsync(QuickFlagCallbacks?.ToggleRecreateDetection).ConfigureAwait(true);
            IsRecreateDetectionEnabled = QuickFlagCallbacks?.ReadRecreateDetection?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsRecreateDetectionEnabled));
        }

        /// <summary>
        /// Async void because it is an event handler. Every exception has to be caught inside it,
        /// since nothing can observe a faulted task here. Only the three pause fields trigger work;
        /// every other property change on the pause view model is ignored.
        /// </summary>
        private async void OnPauseViewModelPropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName != nameof(ProductPauseViewModel.IsPauseEnabled)
                && e.PropertyName != nameof(ProductPauseViewModel.SelectedResumeRange)
                && e.PropertyName != nameof(ProductPauseViewModel.CustomDate))
            {
                return;
            }

            // Without a save-first callback, the pause edit is committed at once through the pause
            // view model's own OK command.
            var ensureTargetSavedAsync = QuickFlagCallbacks?.EnsurePauseTargetSavedAsync;
            if (ensureTargetSavedAsync == null)
            {
                PauseViewModel?.OkCommand.Execute(null);
                return;
            }

            // Reentrancy guard. A pause edit that arrives while an earlier one is still saving is
            // dropped, not queued. The rebuild in the finally-less paths below is what brings the
            // view back in line with stored state.
            if (_isPauseSaveInFlight)
            {
                return;
            }

            _isPauseSaveInFlight = true;
            IsQuickFlagBusy = true;
            try
            {
                bool targetSaved = await ensureTargetSavedAsync().ConfigureAwait(true);

                if (targetSaved)
                {
                    PauseViewModel?.OkCommand.Execute(null);
                }
                else
                {
                    // The target could not be saved first, so the inline edit is discarded. A
                    // fresh pause view model is built from the callbacks, so the section shows
                    // what is actually stored.
                    RebuildPauseViewModel();
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException(
                    "while applying an inline Pause edit",
                    ex);
                // A failed save is treated like a refused one: the edit is logged and dropped, and
                // the section is rebuilt.
                RebuildPauseViewModel();
            }
            finally
            {
                _isPauseSaveInFlight = false;
                IsQuickFlagBusy = false;
            }
        }

        private void AttachPauseViewModel(ProductPauseViewModel? pauseViewModel)
        {
            // Unsubscribe before swapping. Otherwise a replaced pause view model would keep firing
            // saves through this handler and leak its subscription.
            if (_pauseViewModel != null)
            {
                _pauseViewModel.PropertyChanged -= OnPauseViewModelPropertyChanged;
            }

            PauseViewModel = pauseViewModel;

            if (pauseViewModel != null)
            {
                pauseViewModel.PropertyChanged += OnPauseViewModelPropertyChanged;
            }
        }

        private void RebuildPauseViewModel()
        {
            AttachPauseViewModel(QuickFlagCallbacks?.CreatePauseViewModel?.Invoke());
            RaisePropertyChanged(nameof(ShowPauseSection));
        }

        private async Task RunSaveRequiredToggleAsync(Func<Task> toggle, string propertyName)
        {
            // While another save-required toggle is running, the click is refused. Raising the
            // change makes the bound control re-read the unchanged value, so a toggle that already
            // flipped visually snaps back.
            if (IsQuickFlagBusy)
            {
                RaisePropertyChanged(propertyName);
                return;
            }

            IsQuickFlagBusy = true;
            try
            {
                await toggle().ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while toggling " + propertyName, ex);
                // On failure the stored value was not changed. Re-raising the property resyncs the
                // control, as in the busy case.
                RaisePropertyChanged(propertyName);
            }
            finally
            {
                // Clearing the flag raises CanExecuteChanged, which re-enables the three
                // save-required commands.
                IsQuickFlagBusy = false;
            }
        }

        private async Task OnToggleRepublishAsync()
        {
            await InvokeQuickFlagToggleAsync(QuickFlagCallbacks?.ToggleRepublish).ConfigureAwait(true);
            IsRepublishEnabled = QuickFlagCallbacks?.ReadRepublish?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsRepublishEnabled));
        }

        private async Task OnTogglePublishNowAsync()
        {
            await InvokeQuickFlagToggleAsync(QuickFlagCallbacks?.TogglePublishNow).ConfigureAwait(true);
            IsPublishNowEnabled = QuickFlagCallbacks?.ReadPublishNow?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsPublishNowEnabled));
        }

        public void ApplyToRightClickOptions(RightClickOptions target)
        {
            if (target == null)
                throw new ArgumentNullException(nameof(target));

            // When not applicable, the target's existing transform files are left as they are, not
            // cleared.
            if (IsMstFileApplicable)
            {
                target.TransformFile = MstCabViewModel.MstFilePath;
                target.CabTransformFile = MstCabViewModel.CabFilePath;
            }

            if (ReturnCodesTab != null && ReturnCodesTab.CanEditReturnCodes)
            {
                // Replace-not-merge: the RCO keeps only the user's overrides.
                target.ReturnCodes.Clear();
                // With no overrides the list is left empty, so nothing is inherited from the
                // previous save.
                if (ReturnCodesTab.HasReturnCodeOverrides)
                {
                    foreach (ReturnCodeWrapper rc in ReturnCodesTab.ReturnCodes)
                    {
                        target.ReturnCodes.Add(rc.Model);
                    }
                }
            }

            if (IsLoggingApplicable)
            {
                // LoggingTab is always created in the constructor, so it is non-null here. The
                // options are cloned so later edits in the tab do not reach the saved
                // configuration.
                target.LoggingOptions = LoggingTab.ProductLoggingOptions.CloneModel();
            }

            // An inapplicable toggle leaves the target's current value untouched instead of
            // resetting it. The same applies to the two toggles below.
            if (IsDeleteShortcutApplicable)
            {
                target.IsDeleteShortCutEnabled = IsDeleteShortcutEnabled;
            }

            if (IsDisableSelfUpdaterApplicable)
            {
                target.IsDisableSelfUpdaterEnabled = IsDisableSelfUpdaterEnabled;
            }

            if (IsInstallBehaviorApplicable)
            {
                target.EnableInstallBehavior = IsInstallBehaviorEnabled;
            }

            if (CommandLineTab != null)
            {
                target.AdditionalArg = CommandLineTab.AdditionalArguments;
                // Must run before CommandLineOverride is read, so the value written reflects the
                // finalized override.
                CommandLineTab.FinalizeCommandLineOverride();
                target.CommandLineOverride = CommandLineTab.CommandLineOverride;
            }

            // Write the wizard's working policy and process lists back into the RCO.
            // The max runtime is handled by ApplyBlockingProcessesRuntimeOverride.
            if (IsBlockingProcessesApplicable)
            {
                // These fields hold the values read in the constructor unless
                // ApplyBlockingProcessesIfNeeded ran first, so call it before this method.
                target.BlockingProcessManagementPolicy = _blockingProcessManagementPolicy;
                target.CustomizedKillProcessList = _customizedKillProcessList;
                target.CustomizedSkipProcessList = _customizedSkipProcessList;
            }

        }

        /// <summary>
        /// Mirrors the working tab's max-runtime outputs onto <paramref name="target"/>.
        /// ConfigMgr targets write <see cref="RightClickOptions.MaxRuntime"/>; Intune targets
        /// write the wizard's <see cref="PublishingOptions"/> onto
        /// <see cref="RightClickOptions.PublishingOptionsOverride"/>.
        /// No-op when the section doesn't apply or the runtime wasn't changed.
        /// </summary>
        public void ApplyBlockingProcessesRuntimeOverride(RightClickOptions target)
        {
            if (target == null)
                throw new ArgumentNullException(nameof(target));

            // The runtime is written only after ApplyBlockingProcessesIfNeeded committed a
            // positive value. Other product types never write it.
            if (!IsBlockingProcessesApplicable || !_blockingProcessesMaxRuntimeTouched)
                return;

            if (IsConfigMgrProductType(_productType))
            {
                target.MaxRuntime = _blockingProcessesMaxRuntime;
                return;
            }

            if (IsIntuneProductType(_productType))
            {
                target.PublishingOptionsOverride = _blockingProcessesPublishingOptionsOverride;
            }
        }

        private static Task InvokeQuickFlagToggleAsync(Func<Task>? toggle)
        {
            // A missing toggle callback becomes a completed task, so the read-back after it still
            // runs and resyncs the control.
            return (toggle?.Invoke()) ?? Task.CompletedTask;
        }
    }
}
