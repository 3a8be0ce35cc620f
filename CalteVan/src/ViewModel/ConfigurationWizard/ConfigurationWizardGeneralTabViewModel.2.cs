using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel.ConflictingProcess;
using CalteVan.Wrapper;
using evlaDex.Shared.Models;
using ApplicationRequirementArchitecture = PelbeFen.Enums.ApplicationRequirementArchitecture;
using OSRequirement = PelbeFen.Enums.OSRequirement;
using ProductType = PelbeFen.Enums.ProductType;
using SupportedProductTarget = PelbeFen.Enums.SupportedProductTarget;

namespace CalteVan.ViewModel.ConfigurationWizard
{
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

        // Original context captured at construction so ApplyApplicationRequirementsIfNeeded
        // can report whether the user actually changed anything in the child view model.
        private readonly Product _applicationRequirementsProduct;
        private readonly SupportedProductTarget _applicationRequirementsProductType;
        private readonly ISubFormFactory _subFormFactory;
        private readonly ApplicationRequirementArchitecture _applicationRequirementsOriginalArchitectures;
        private readonly OSRequirement _applicationRequirementsOriginalOsRequirement;

        // Original context captured at construction so ApplyBlockingProcessesIfNeeded
        // can push the user's edits back onto the RightClickOptions snapshot the
        // save path will consume.
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly Tenant _blockingProcessesTenant;
        private readonly bool _isMultitenantEnabled;
        private readonly ProductType _productType;
        private readonly Product _blockingProcessesProduct;

        // Mutable Conflicting Process state — initialised from the caller's
        // RightClickOptions snapshot and updated when the nested Conflicting
        // Process picker is applied.
        private BlockingProcessManagementPolicy _blockingProcessManagementPolicy;
        private string _customizedKillProcessList;
        private string _customizedSkipProcessList;
        private int _blockingProcessesMaxRuntime;
        private PublishingOptions _blockingProcessesPublishingOptionsOverride;
        private bool _blockingProcessesMaxRuntimeTouched;
        private readonly ConflictingProcessOptionsViewModel _conflictingProcessViewModel;

        /// <summary>
        /// This overload passes no product, so return codes, command line, requirements and
        /// conflicting-process handling are all off, and every applicability override is null,
        /// which counts as false.
        /// </summary>
        public ConfigurationWizardGeneralTabViewModel(ConfigurationWizardTarget target, RightClickOptions sourceRco, bool isMstFileApplicable)
            : this(target, sourceRco, isMstFileApplicable, null, null, false, false, null, null,
                default(ProductType), null, null, SupportedProductTarget.Undefined, false, null,
                null, null, false, null, null, null, null) { }

        /// <summary>
        /// When <paramref name="isInstallBehaviorApplicable"/> is true, the Install Behavior
        /// checkbox is surfaced in the section. The install-behavior value is persisted on
        /// RightClickOptions.EnableInstallBehavior.
        ///
        /// When <paramref name="product"/> is supplied, the Return Codes tab is enabled; otherwise it stays hidden.
        /// Quick Flags (Featured / Exclude from Auto-Enroll / Metadata Only / Recreate Detection) appear only when
        /// <paramref name="quickFlagCallbacks"/> is supplied.
        ///
        /// <paramref name="supportedProductTarget"/> is passed on to the nested
        /// ApplicableArchitecture view.
        /// </summary>
        public ConfigurationWizardGeneralTabViewModel(
            ConfigurationWizardTarget target,
            RightClickOptions sourceRco,
            bool isMstFileApplicable,
            Product product,
            IValidationService validationService,
            bool useProgramDataForLogging,
            bool isInstallBehaviorApplicable = false,
            ConfigurationWizardQuickFlagCallbacks quickFlagCallbacks = null,
            IPackageRepository packageRepository = null,
            ProductType productType = default(ProductType),
            IMessageDialogService messageDialogService = null,
            IProgressService progressService = null,
            SupportedProductTarget supportedProductTarget = SupportedProductTarget.Undefined,
            bool isApplicationRequirementsApplicable = false,
            ISubFormFactory subFormFactory = null,
            ICoreSettingsService coreSettingsService = null,
            Tenant blockingProcessesTenant = null,
            bool isMultitenantEnabled = false,
            bool? isDeleteShortcutApplicableOverride = null,
            bool? isDisableSelfUpdaterApplicableOverride = null,
            bool? isLoggingApplicableOverride = null,
            string contentAppId = null,
            IAdditionalContentClient additionalContentClient = null,
            ILoggerFactory loggerFactory = null)
            : base(null)
        {
            // Both arguments are required, because every member below reads from them.
            Target = target ?? throw new ArgumentNullException(nameof(target));
            if (sourceRco == null)
            {
                throw new ArgumentNullException(nameof(sourceRco));
            }

            IsMstFileApplicable = isMstFileApplicable;
            MstCabViewModel = new ManageMstFileViewModel(sourceRco.TransformFile, sourceRco.CabTransformFile, productType, contentAppId, additionalContentClient, loggerFactory);

            QuickFlagCallbacks = quickFlagCallbacks;
            if (quickFlagCallbacks != null)
            {
                // Each missing reader counts as false. These seeded values are the only sync until
                // a toggle re-reads them.
                _isFeatured = quickFlagCallbacks.ReadIsFeatured?.Invoke() ?? false;
                _isExcludedFromAutoEnroll = quickFlagCallbacks.ReadExcludedFromAutoEnroll?.Invoke() ?? false;
                _isMetadataOnly = quickFlagCallbacks.ReadMetadataOnly?.Invoke() ?? false;
                _isRecreateDetectionEnabled = quickFlagCallbacks.ReadRecreateDetection?.Invoke() ?? false;
                _isPublishNowEnabled = quickFlagCallbacks.ReadPublishNow?.Invoke() ?? false;
                _isRepublishEnabled = quickFlagCallbacks.ReadRepublish?.Invoke() ?? false;

                // The handler is attached only here. The child is kept for the life of this view
                // model and nothing detaches it.
                PauseViewModel = quickFlagCallbacks.CreatePauseViewModel?.Invoke();
                if (PauseViewModel != null)
                {
                    PauseViewModel.PropertyChanged += OnPauseViewModelPropertyChanged;
                }
            }

            ToggleFeaturedAppCommand = new DelegateCommand(OnToggleFeaturedApp);
            ToggleAutoEnrollCommand = new DelegateCommand(OnToggleAutoEnroll);
            ToggleMetadataOnlyCommand = new DelegateCommand(OnToggleMetadataOnly);
            ToggleRecreateDetectionCommand = new DelegateCommand(OnToggleRecreateDetection);
            ToggleRepublishCommand = new DelegateCommand(OnToggleRepublish);
            TogglePublishNowCommand = new DelegateCommand(OnTogglePublishNow);

            // With a product, the product alone decides whether these options apply and the
            // override arguments are ignored. Without a product, the override decides, and null
            // counts as false.
            IsDeleteShortcutApplicable = product != null ? !string.IsNullOrEmpty(product.ShortcutFileName) : isDeleteShortcutApplicableOverride ?? false;
            IsDeleteShortcutEnabled = sourceRco.IsDeleteShortCutEnabled;
            // This assumes SelfUpdaterActions is not null whenever a product is given.
            IsDisableSelfUpdaterApplicable = product != null ? product.SelfUpdaterActions.Count > 0 : isDisableSelfUpdaterApplicableOverride ?? false;
            IsDisableSelfUpdaterEnabled = sourceRco.IsDisableSelfUpdaterEnabled;
            IsInstallBehaviorApplicable = isInstallBehaviorApplicable;
            IsInstallBehaviorEnabled = sourceRco.EnableInstallBehavior;

            ReturnCodesTab = product != null
                ? new ReturnCodesViewModel(product, validationService, sourceRco.ReturnCodes)
                : null;

            // A null LoggingOptions becomes a fresh default instance, so the tab is always
            // populated even when logging is not applicable.
            LoggingTab = new ManageLoggingOptionsViewModel(
                sourceRco.LoggingOptions ?? new LoggingOptions(),
                useProgramDataForLogging,
                validationService);
            IsLoggingApplicable = product != null ? product.SupportsLogging : isLoggingApplicableOverride ?? false;

            // The tab needs both a product and a repository. ApplyToRightClickOptions and
            // GetPreloadSteps skip it when it is null.
            CommandLineTab = product != null && packageRepository != null
                ? new AdditionalCommandLineViewModel(packageRepository, product, productType, false, null, messageDialogService, progressService, null, finalizeCommandLineOnSave: true)
                : null;

            IsApplicationRequirementsApplicable = isApplicationRequirementsApplicable;
            _applicationRequirementsProduct = product;
            _applicationRequirementsProductType = supportedProductTarget;
            _subFormFactory = subFormFactory;
            ApplicableArchitectureViewModel childVm = null;
            // The child view model exists only when the section applies and both a factory and a
            // product are given. Otherwise RequirementsSection wraps null for both the view model
            // and the command.
            if (IsApplicationRequirementsApplicable && subFormFactory != null && product != null)
            {
                childVm = subFormFactory.CreateApplicableArchitectureView(
                    product, supportedProductTarget).DataContext as ApplicableArchitectureViewModel;
                if (product.ApplicableArchitectures != null)
                {
                    _applicationRequirementsOriginalArchitectures = product.ApplicableArchitectures.SupportedArchitectures;
                    _applicationRequirementsOriginalOsRequirement = product.ApplicableArchitectures.OSRequirement;
                }
            }

            // The section is always created, even with a null child, so GetPreloadSteps and
            // ApplyIfNeeded can be called on it unconditionally.
            RequirementsSection = new WizardPickerSection(childVm, childVm?.OkCommand);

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
                _blockingProcessesPublishingOptionsOverride = sourceRco.PublishingOptionsOverride;

                // Only Release and the four Intune product types seed a runtime. Any other type
                // leaves it at 0, and ApplyBlockingProcessesRuntimeOverride never writes anything
                // for it.
                if (productType == ProductType.Release)
                {
                    _blockingProcessesMaxRuntime = sourceRco.MaxRuntime;
                }
                else if (IsIntuneProductType(productType))
                {
                    // Intune products read the runtime from the override first, then from the
                    // tenant's publishing settings, and fall back to 0. For example, no override
                    // and a tenant MaxRunTime of 60 gives 60.
                    _blockingProcessesMaxRuntime = _blockingProcessesPublishingOptionsOverride?.MaxRunTime
                        ?? blockingProcessesTenant?.PublishingSettings?.MaxRunTime
                        ?? 0;
                }

                // Without a factory there is no picker view model, so
                // ApplyBlockingProcessesIfNeeded returns early. ApplyToRightClickOptions still
                // writes back the values copied from the snapshot.
                if (_subFormFactory != null)
                {
                    var settings = coreSettingsService?.GetCoreSettings();
                    var isSWC = product.InstallationBehavior == evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior.System;

                    var conflictingView = _subFormFactory.CreateConflictingProcessOptionsView(
                        _blockingProcessManagementPolicy,
                        settings?.CompanyLogoImagePath,
                        settings?.OrganizationName,
                        _customizedKillProcessList,
                        product.KillProcessList,
                        _customizedSkipProcessList,
                        product.SkipProcessList,
                        blockingProcessesTenant,
                        isMultitenantEnabled,
                        productType,
                        true,
                        isSWC,
                        _blockingProcessesMaxRuntime,
                        _blockingProcessesPublishingOptionsOverride);

                    _conflictingProcessViewModel = conflictingView?.DataContext as ConflictingProcessOptionsViewModel;
                }
            }

            ConflictingProcessSection = new WizardPickerSection(
                _conflictingProcessViewModel, _conflictingProcessViewModel?.OkCommand);
        }

        /// <summary>Wizard context (target, save callback, tenant metadata).</summary>
        public ConfigurationWizardTarget Target { get; }

        /// <summary>True when the wizard is editing the setup baseline (not a named configuration version).</summary>
        public bool IsBaseConfiguration => Target.IsBaseConfiguration;

        public bool IsMstFileApplicable { get; }

        /// <summary>
        /// Convenience accessor for the wizard's display name (<see cref="ConfigurationWizardTarget.DisplayName"/>).
        /// The Configuration Name text box at the top of the General tab binds through this property.
        /// </summary>
        public string ConfigurationName
        {
            get => Target.DisplayName;
            set => Target.DisplayName = value;
        }

        public ManageMstFileViewModel MstCabViewModel { get; }

        /// <summary>
        /// Null when no <see cref="Product"/> is supplied.
        /// </summary>
        public ReturnCodesViewModel ReturnCodesTab { get; }

        /// <summary>
        /// Wizard's Logging tab. Always populated.
        /// </summary>
        public ManageLoggingOptionsViewModel LoggingTab { get; }

        /// <summary>
        /// True when the wizard's editing surface should expose the Logging tab. Mirrors
        /// Product.SupportsLogging when a product is supplied; otherwise
        /// isLoggingApplicableOverride lets the caller signal the value explicitly.
        /// </summary>
        public bool IsLoggingApplicable { get; }

        /// <summary>
        /// Wizard's Additional Command Line tab. Null when no product or package repository
        /// is supplied.
        /// </summary>
        public AdditionalCommandLineViewModel CommandLineTab { get; }

        /// <summary>
        /// True when the wizard's General tab should expose the Application Requirements section.
        /// </summary>
        public bool IsApplicationRequirementsApplicable { get; }

        /// <summary>
        /// True after <see cref="ApplyApplicationRequirementsIfNeeded"/> finds that the
        /// architecture or OS requirement of the captured product differs from the values
        /// captured at construction.
        /// </summary>
        public bool ApplicationRequirementsChanged { get; private set; }

        /// <summary>
        /// Pre-load + apply surface for the nested Applicable Architecture picker.
        /// </summary>
        public WizardPickerSection RequirementsSection { get; }

        /// <summary>
        /// Yields the async loaders that should run before the wizard opens: the Requirements
        /// section, the Conflicting Process section and, when present, the Command Line tab.
        /// </summary>
        public IEnumerable<Func<System.Threading.Tasks.Task>> GetPreloadSteps()
        {
            // Each step is a factory, so a loader starts only when the caller invokes it. The true
            // argument is passed on to every EnsureLoadedAsync.
            yield return () => RequirementsSection.EnsureLoadedAsync(true);
            yield return () => ConflictingProcessSection.EnsureLoadedAsync(true);
            if (CommandLineTab != null)
            {
                yield return () => CommandLineTab.EnsureLoadedAsync(true);
            }
        }

        /// <summary>
        /// Applies the Requirements section and sets ApplicationRequirementsChanged by
        /// comparing the product's architecture / OS requirement against those captured at
        /// construction.
        /// </summary>
        public void ApplyApplicationRequirementsIfNeeded()
        {
            if (!IsApplicationRequirementsApplicable)
            {
                return;
            }
            // Apply first, so the comparison below sees the values the picker has written onto the
            // product.
            RequirementsSection.ApplyIfNeeded();

            // The flag is recomputed only when the product has ApplicableArchitectures. Otherwise
            // it keeps its last value, false unless set before. The originals stay at their enum
            // defaults when ApplicableArchitectures was null at construction.
            if (_applicationRequirementsProduct?.ApplicableArchitectures != null)
            {
                ApplicationRequirementsChanged =
                    _applicationRequirementsProduct.ApplicableArchitectures.SupportedArchitectures
                        != _applicationRequirementsOriginalArchitectures
                    || _applicationRequirementsProduct.ApplicableArchitectures.OSRequirement
                        != _applicationRequirementsOriginalOsRequirement;
            }
        }

        /// <summary>
        /// True when the wizard should expose the Conflicting Process option expander.
        /// Derived from whether a Product was supplied by the caller.
        /// </summary>
        public bool IsBlockingProcessesApplicable { get; }

        /// <summary>
        /// Pre-load + apply surface for the nested Conflicting Process picker. Mirrors the
        /// <see cref="RequirementsSection"/> pattern.
        /// </summary>
        public WizardPickerSection ConflictingProcessSection { get; }

        /// <summary>
        /// Skips when there's nothing to pull back (section not loaded or process list
        /// invalid); otherwise runs <see cref="WizardPickerSection.ApplyIfNeeded"/> and pushes
        /// the new policy, process lists, runtime and tenant settings back to the
        /// wizard-local state so the upcoming save captures the updated values.
        /// </summary>
        public void ApplyBlockingProcessesIfNeeded()
        {
            if (!IsBlockingProcessesApplicable || _conflictingProcessViewModel == null)
            {
                return;
            }
            // Before the section has loaded, the picker holds only its constructor values, so
            // applying now would copy unedited state over the snapshot.
            if (!ConflictingProcessSection.HasLoaded)
            {
                return;
            }
            // An invalid process list is not pulled back at all, so the previous policy and lists
            // are kept for the save.
            if (!_conflictingProcessViewModel.IsProcessListValid)
            {
                return;
            }

            ConflictingProcessSection.ApplyIfNeeded();

            // This writes into the shared core settings object as well as wizard-local state, so
            // logo and organisation edits reach it even though this method saves nothing itself.
            var settings = _coreSettingsService?.GetCoreSettings();
            if (settings != null)
            {
                settings.CompanyLogoImagePath = _conflictingProcessViewModel.CompanyLogoPath;
                settings.OrganizationName = _conflictingProcessViewModel.OrganizationName;

                if (IsIntuneProductType(_productType)
                    && _blockingProcessesTenant != null
                    && settings.IntuneTenants != null)
                {
                    // Tenants are matched by Id. A tenant that is missing is added by reference. A
                    // different instance with the same Id gets only the notification and branding
                    // fields copied. The same instance needs no copy.
                    var tenantInList = settings.IntuneTenants.FirstOrDefault(t => t.Id == _blockingProcessesTenant.Id);
                    if (tenantInList == null)
                    {
                        settings.IntuneTenants.Add(_blockingProcessesTenant);
                    }
                    else if (!ReferenceEquals(tenantInList, _blockingProcessesTenant))
                    {
                        tenantInList.CompanyLogoPath = _blockingProcessesTenant.CompanyLogoPath;
                        tenantInList.OrganizationName = _blockingProcessesTenant.OrganizationName;
                        tenantInList.OverrideCompanyLogoPath = _blockingProcessesTenant.OverrideCompanyLogoPath;
                        tenantInList.OverrideEnduserNotificationLocalization = _blockingProcessesTenant.OverrideEnduserNotificationLocalization;
                        tenantInList.LastSelectedNotificationIntent = _blockingProcessesTenant.LastSelectedNotificationIntent;
                        tenantInList.LastSelectedNotificationLanguage = _blockingProcessesTenant.LastSelectedNotificationLanguage;
                    }
                }
            }

            // Clone the policy so later edits in the picker cannot reach the snapshot that
            // ApplyToRightClickOptions writes into the saved options.
            _blockingProcessManagementPolicy = _conflictingProcessViewModel.Policy.Model.Clone();
            _customizedKillProcessList = _conflictingProcessViewModel.CustomizedKillProcessList;
            _customizedSkipProcessList = _conflictingProcessViewModel.CustomizedSkipProcessList;

            // A runtime of zero or less is treated as "not changed": the stored runtime, the
            // override and the touched flag all stay as they were, so
            // ApplyBlockingProcessesRuntimeOverride stays a no-op.
            var newRuntime = _conflictingProcessViewModel.AdjustedMaxRuntime;
            if (newRuntime > 0)
            {
                if (_productType == ProductType.Release)
                {
                    _blockingProcessesMaxRuntime = newRuntime;
                    _blockingProcessesMaxRuntimeTouched = true;
                }
                else if (IsIntuneProductType(_productType))
                {
                    // Take a copy of the picker's override when it has one, otherwise keep the
                    // snapshot's override. When both are null the new runtime is dropped, yet the
                    // touched flag is still set, so the later apply writes null to
                    // PublishingOptionsOverride.
                    _blockingProcessesPublishingOptionsOverride = _conflictingProcessViewModel.PublishingOptionsOverride?.Clone()
                        ?? _blockingProcessesPublishingOptionsOverride;
                    if (_blockingProcessesPublishingOptionsOverride != null)
                    {
                        _blockingProcessesPublishingOptionsOverride.MaxRunTime = newRuntime;
                    }
                    _blockingProcessesMaxRuntimeTouched = true;
                }
            }
        }

        /// <summary>
        /// The product types treated as Intune here; every Intune branch in this class relies on
        /// this list.
        /// </summary>
        private static bool IsIntuneProductType(ProductType productType)
        {
            return productType == ProductType.IntuneApplication
                || productType == ProductType.IntuneWin32App
                || productType == ProductType.IntuneAddIn
                || productType == ProductType.IntuneDependency;
        }

        /// <summary>True when the General tab should expose the Delete Shortcut option.</summary>
        public bool IsDeleteShortcutApplicable { get; }

        /// <summary>True when the user has enabled Delete Shortcut.</summary>
        public bool IsDeleteShortcutEnabled
        {
            get => _isDeleteShortcutEnabled;
            set => SetProperty(ref _isDeleteShortcutEnabled, value);
        }

        /// <summary>True when the General tab should expose the Disable Self Updater option.</summary>
        public bool IsDisableSelfUpdaterApplicable { get; }

        /// <summary>True when the user has enabled Disable Self Updater.</summary>
        public bool IsDisableSelfUpdaterEnabled
        {
            get => _isDisableSelfUpdaterEnabled;
            set => SetProperty(ref _isDisableSelfUpdaterEnabled, value);
        }

        /// <summary>True when the General tab should expose the Install Behavior option.</summary>
        public bool IsInstallBehaviorApplicable { get; }

        /// <summary>True when the user has enabled Install Behavior.</summary>
        public bool IsInstallBehaviorEnabled
        {
            get => _isInstallBehaviorEnabled;
            set => SetProperty(ref _isInstallBehaviorEnabled, value);
        }

        public ConfigurationWizardQuickFlagCallbacks QuickFlagCallbacks { get; }

        public bool ShowQuickFlagsSection => QuickFlagCallbacks != null;

        /// <summary>
        /// Dedicated pause child VM owned by the Application Properties section. Non-null
        /// only when the quickFlagCallbacks supplied a factory.
        /// </summary>
        public ProductPauseViewModel PauseViewModel { get; }

        public bool ShowFeaturedAppFlag => QuickFlagCallbacks?.ToggleFeaturedApp != null;

        public bool ShowExcludeFromAutoEnrollFlag => QuickFlagCallbacks?.ToggleAutoEnroll != null;

        /// <summary>
        /// The section is visible either with a pause child or when pausing is deferred until Save
        /// with no child.
        /// </summary>
        public bool ShowPauseSection =>
            PauseViewModel != null || (QuickFlagCallbacks?.IsPauseDeferredUntilSaved ?? false);

        public bool ShowMetadataOnlyFlag => QuickFlagCallbacks?.SetMetadataOnly != null;

        public bool ShowRecreateDetectionFlag => QuickFlagCallbacks?.ToggleRecreateDetection != null;

        public bool IsProductFlagsAvailable => QuickFlagCallbacks?.IsProductFlagsAvailable ?? false;

        /// <summary>
        /// The message is shown only while the Quick Flags section is visible and the product flags
        /// are not available. Null hides it.
        /// </summary>
        public string QuickFlagsUnavailableMessage =>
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

        public ICommand ToggleRecreateDetectionCommand { get; }

        public ICommand ToggleRepublishCommand { get; }

        public ICommand TogglePublishNowCommand { get; }

        private void OnToggleFeaturedApp()
        {
            // The displayed value is re-read after the callback rather than inverted locally, so
            // it follows whatever the owner actually stored. A missing reader shows false.
            QuickFlagCallbacks?.ToggleFeaturedApp?.Invoke();
            IsFeatured = QuickFlagCallbacks?.ReadIsFeatured?.Invoke() ?? false;
            // SetProperty may already have raised this event. The explicit raise makes the UI
            // refresh even when the re-read value is unchanged.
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
            // The target value comes from the cached state, not a fresh read, and is set
            // explicitly rather than toggled.
            var desired = !IsMetadataOnly;
            QuickFlagCallbacks?.SetMetadataOnly?.Invoke(desired);
            IsMetadataOnly = QuickFlagCallbacks?.ReadMetadataOnly?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsMetadataOnly));
        }

        private void OnToggleRecreateDetection()
        {
            QuickFlagCallbacks?.ToggleRecreateDetection?.Invoke();
            IsRecreateDetectionEnabled = QuickFlagCallbacks?.ReadRecreateDetection?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsRecreateDetectionEnabled));
        }

        private void OnPauseViewModelPropertyChanged(
            object sender,
            System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(ProductPauseViewModel.IsPauseEnabled):
                case nameof(ProductPauseViewModel.SelectedResumeRange):
                case nameof(ProductPauseViewModel.CustomDate):
                    // Any change to pause state, resume range or custom date commits the pause at
                    // once through the child's own OK command, rather than waiting for the
                    // wizard's save.
                    PauseViewModel.OkCommand.Execute(null);
                    break;
            }
        }

        private void OnToggleRepublish()
        {
            QuickFlagCallbacks?.ToggleRepublish?.Invoke();
            IsRepublishEnabled = QuickFlagCallbacks?.ReadRepublish?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsRepublishEnabled));
        }

        private void OnTogglePublishNow()
        {
            QuickFlagCallbacks?.TogglePublishNow?.Invoke();
            IsPublishNowEnabled = QuickFlagCallbacks?.ReadPublishNow?.Invoke() ?? false;
            RaisePropertyChanged(nameof(IsPublishNowEnabled));
        }

        /// <summary>
        /// Pushes the values held on this tab and its child VMs (MST / CAB paths, return codes,
        /// logging, shortcut / self-updater / install-behavior flags, command line and
        /// conflicting-process settings) back into the supplied <see cref="RightClickOptions"/> snapshot.
        /// </summary>
        public void ApplyToRightClickOptions(RightClickOptions target)
        {
            if (target == null)
            {
                throw new ArgumentNullException(nameof(target));
            }

            // Each "Applicable" guard leaves the target's existing value untouched when the option
            // is hidden, rather than resetting it.
            if (IsMstFileApplicable)
            {
                target.TransformFile = MstCabViewModel.MstFilePath;
                target.CabTransformFile = MstCabViewModel.CabFilePath;
            }

            if (ReturnCodesTab != null)
            {
                // The list is rebuilt from the wrappers' models in the tab's order. Return codes
                // removed in the tab disappear from the target.
                target.ReturnCodes.Clear();
                foreach (var wrapper in ReturnCodesTab.ReturnCodes)
                {
                    target.ReturnCodes.Add(wrapper.Model);
                }
            }

            if (IsLoggingApplicable)
            {
                // The logging options are copied, so later edits in the tab do not change the
                // target after it is applied.
                target.LoggingOptions = LoggingTab.ProductLoggingOptions.CloneModel();
            }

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
                // The arguments are read before finalising, and the override only after
                // FinalizeCommandLineOverride, so the target receives the finalised value.
                target.AdditionalArg = CommandLineTab.AdditionalArguments;
                CommandLineTab.FinalizeCommandLineOverride();
                target.CommandLineOverride = CommandLineTab.CommandLineOverride;
            }

            // Runtime and publishing override are left out on purpose;
            // ApplyBlockingProcessesRuntimeOverride writes them.
            if (IsBlockingProcessesApplicable)
            {
                target.BlockingProcessManagementPolicy = _blockingProcessManagementPolicy;
                target.CustomizedKillProcessList = _customizedKillProcessList;
                target.CustomizedSkipProcessList = _customizedSkipProcessList;
            }
        }

        /// <summary>
        /// Applies the runtime retune from the Conflicting Process picker, separately from
        /// <see cref="ApplyToRightClickOptions"/>. A no-op when the runtime was not changed.
        /// </summary>
        public void ApplyBlockingProcessesRuntimeOverride(RightClickOptions target)
        {
            if (target == null)
            {
                throw new ArgumentNullException(nameof(target));
            }
            // This applies only after ApplyBlockingProcessesIfNeeded has seen a positive runtime
            // for a Release or Intune product.
            if (!IsBlockingProcessesApplicable || !_blockingProcessesMaxRuntimeTouched)
            {
                return;
            }

            if (_productType == ProductType.Release)
            {
                target.MaxRuntime = _blockingProcessesMaxRuntime;
            }
            else if (IsIntuneProductType(_productType))
            {
                target.PublishingOptionsOverride = _blockingProcessesPublishingOptionsOverride;
            }
        }
    }
}
