/*
 * Builds the application's dialogs, windows and view models from the DI container held in
 * _serviceProvider. Most Create methods follow one path. They resolve the view from the container,
 * then build its view model either from the container or with new, using the caller's arguments
 * plus container services. Both go to SetupWindowOwnership, the view's DataContext is set, and the
 * unshown view is returned so the caller chooses between Show and ShowDialog. SetupWindowOwnership
 * uses the view's ShowInTaskbar flag to pick an owner window and a centring mode, then injects the
 * shared services that every ViewModelBase receives. A few methods return only a view model,
 * compose several sub-views, or show the window themselves.
 */
using Microsoft.Extensions.DependencyInjection;
using CalteVan.View;
using CalteVan.ViewModel;
using System;
using System.Windows;
using System.Windows.Interop;
using System.Linq;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using CalteVan.Services;
using CalteVan.Wrapper.Intune;
using System.Net;
using TallaLin.Interfaces;
using AlroRex.ConfigApi.Client.Interfaces;
using TordeNia;
using AlroRex.Settings;
using AlroRex.Services.Interfaces;
using CalteVan.ViewModel.Wsus;
using CalteVan.Wrapper.ConfigMgr;
using System.Collections.Generic;
using System.Threading;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Repositories;
using TordeNia.Intune;
using TordeNia.ConfigMgr;
using CalteVan.ViewModel.Intune;
using CalteVan.ViewModel.Intune.AssignmentManager;
using CalteVan.ViewModel.Intune.TenantMismatchChecker;
using CalteVan.ViewModel.Certificates;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.ViewModel.Settings;
using CalteVan.ViewModel.Settings.General;
using CalteVan.ViewModel.Settings.Advanced;
using CalteVan.View.Settings.Advanced;
using CalteVan.View.Settings.General;
using CalteVan.ViewModel.SaaS;
using CalteVan.View.SaaS;
using CalteVan.ViewModel.Migration;
using CalteVan.View.Migration;
using CalteVan.View.Wsus;
using CalteVan.View.Intune.AssignmentManager;
using CalteVan.View.ConfigMgr;
using CalteVan.View.ConfigurationWizard;
using CalteVan.View.Intune;
using CalteVan.View.Certificates;
using CalteVan.View.Settings;
using CalteVan.ViewModel.ConflictingProcess;
using CalteVan.View.ConflictingProcess;
using static PelbeFen.Enums;
using CalteVan.ViewModel.ConfigurationWizard;
using evlaDex.Shared.Models;
using evlaDex.Shared.Enums;
using velveren.Logger.Extensions;
using AlroRex.UI.Services;
using AlroRex.Events;
using CalteVan.ViewModel.ProcessList;
using BlockingProcessManagementPolicy = TordeNia.BlockingProcessManagementPolicy;
using MessageDialogImage = CalteVan.ViewModel.MessageDialogImage;
using PublishingOptions = TordeNia.Intune.PublishingOptions;
using System.Threading.Tasks;

namespace CalteVan.DI
{
    /// <summary>
    /// Factory for creating sub-form instances with proper dependency injection and Window Ownership setup.
    /// This ensures that all forms created from within the application have correct infrastructural dependancies 
    /// as well as proper ShowDialog() behavior where they are registered as owned windows.
    /// </summary>
    public class SubFormFactory : ISubFormFactory
    {
        /// <summary>
        /// Container from which every view, view model and service is drawn. It is set once in the
        /// constructor and only read afterwards, so what each Create method can build depends
        /// entirely on what was registered in it.
        /// </summary>
        private readonly IServiceProvider _serviceProvider;

        /// <summary>
        /// The provider is stored as given and nothing is resolved here. A missing registration
        /// only surfaces when a Create method first asks for that type.
        /// </summary>
        public SubFormFactory(IServiceProvider serviceProvider)
        {
            // No null check is made on the provider; every later Retrieve or GetService call goes
            // through this field.
            _serviceProvider = serviceProvider;
        }

        /// <summary>
        /// Retrieves an instance of the specified type from the DI container.
        /// </summary>
        /// <typeparam name="T">Type to retrieve</typeparam>
        /// <returns>The instance</returns>
        public T Retrieve<T>() where T : class
        {
            // GetRequiredService throws InvalidOperationException when T is not registered, so
            // each Retrieve call is a hard dependency. Methods below switch to GetService where a
            // service may be absent, and they pass the possible null on to the view model.
            return _serviceProvider.GetRequiredService<T>();
        }

        /// <summary>
        /// Wires a view model to its XAML view via DataContext and sets up window ownership.
        /// The view model is auto-resolved from the DI container with all its injected dependencies.
        /// </summary>
        public TViewModel WireViewModel<TViewModel>(FrameworkElement view)
            where TViewModel : ViewModelBase
        {
            // Resolving through Retrieve lets the container build the view model and supply its
            // constructor arguments. Whether a fresh instance comes back on each call depends on
            // how TViewModel was registered.
            var viewModel = Retrieve<TViewModel>();
            view.DataContext = viewModel;
            // DataContext is assigned before ownership setup here. SetupWindowOwnership works only
            // from its two arguments, so its result does not depend on that order.
            SetupWindowOwnership(view, viewModel);
            return viewModel;
        }

        /// <summary>
        /// Wires a view by type: resolves the view instance and view model from DI,
        /// assigns DataContext, and sets up window ownership. Returns the typed view model.
        /// </summary>
        public TViewModel WireViewModel<TViewModel, TView>()
            where TViewModel : ViewModelBase
            where TView : FrameworkElement
        {
            // Both the view and the view model come from the container, but this overload returns
            // only the view model. A caller that also needs the view uses CreateViewWithViewModel,
            // or reads the view model back from the view's DataContext.
            var view = Retrieve<TView>();
            return WireViewModel<TViewModel>(view);
        }

        /// <summary>
        /// Creates a view and resolves its view model from DI in one step.
        /// The view's DataContext is set and window ownership is configured.
        /// </summary>
        public TView CreateViewWithViewModel<TView, TViewModel>()
            where TView : FrameworkElement
            where TViewModel : ViewModelBase
        {
            var view = Retrieve<TView>();
            // The returned view model is dropped because it is already the view's DataContext.
            // Callers that need it cast DataContext back, as CreateCloudView and
            // CreateMainSettingsWindow do.
            WireViewModel<TViewModel>(view);
            return view;
        }

        /// <summary>
        /// Creates the Settings Conflict Resolution View.
        /// </summary>
        public SettingsConflictView CreateSettingsConflictView(
            string changedBy,
            IEnumerable<CalteVan.ViewModel.Settings.SettingsConflictItem> conflicts,
            IEnumerable<string> nonConflictingIncomingSettings = null)
        {
            // The conflict view model needs caller data (who made the change and the conflicting
            // items), so it is built with new and only the logger factory comes from the
            // container. A null nonConflictingIncomingSettings is handed through unchanged.
            var viewModel = new CalteVan.ViewModel.Settings.SettingsConflictViewModel(
                changedBy, conflicts, nonConflictingIncomingSettings,
                Retrieve<ILoggerFactory>());
            // The view is resolved after the view model is built, so a missing view registration
            // throws only after the view model constructor has run.
            var view = Retrieve<SettingsConflictView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        #region RunSyncPicker Factory Method

        /// <summary>
        /// Shows the "Run Sync" picker. Returns the user's pick, or <c>null</c> if they cancelled.
        /// </summary>
        /// <remarks>
        /// <paramref name="flaggedProducts"/> is the product pool offered by the picker.
        /// </remarks>
        public CalteVan.ViewModel.Settings.RunSyncPickerOptionViewModel ShowRunSyncPicker(
            AlroRex.ConfigApi.DTOs.SyncRunOptionsDto options,
            System.Collections.Generic.IList<TordeNia.SelectiveSyncDisplay> flaggedProducts)
        {
            // Passing this as subFormFactory lets the picker view model open further dialogs
            // through the same factory, and those dialogs get the same ownership and service
            // setup. The theme service is a required dependency.
            var viewModel = new CalteVan.ViewModel.Settings.RunSyncPickerViewModel(
                Retrieve<ILoggerFactory>(),
                options,
                flaggedProducts,
                subFormFactory: this,
                themeService: Retrieve<CalteVan.Services.IThemeService>());
            var view = Retrieve<CalteVan.View.Settings.RunSyncPickerView>();

            // The view is a Window, so ownership is configured here before ShowDialog below needs
            // an owner to stay on top of.
            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;

            // Show as modal dialog - only return the selected option
            var result = view.ShowDialog();
            // ShowDialog returns a nullable bool. Only true keeps SelectedOption; false or null
            // both yield null, which callers treat as a cancel. Example: the user presses Cancel,
            // ShowDialog returns false and the method returns null, even if an option was
            // highlighted at that moment.
            return result == true ? viewModel.SelectedOption : null;
        }
        #endregion
        #region SelectiveSync Factory Method - CreateSelectiveSyncView

        /// <summary>
        /// Reuses the shared InformationDialogView; what it presents comes from the
        /// SelectiveSyncViewModel bound to it. That view model is built only from the given list,
        /// with no container services passed to its constructor.
        /// </summary>
        public InformationDialogView CreateSelectiveSyncView(List<SelectiveSyncDisplay> enabledForSelectiveSync)
        {
            var viewModel = new SelectiveSyncViewModel(enabledForSelectiveSync);
            var view = Retrieve<InformationDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }


        #endregion


        /// <summary>
        /// The details view model gets the factory itself plus the local content client and the
        /// logger factory, so it can open its own sub-dialogs through this factory. The view is
        /// returned unshown.
        /// </summary>
        public CalteVan.SdpDetailsView CreateSdpDetailsView(List<TordeNia.Dtos.PackageDto> updatesToDisplay, string header, string localContentFolder)
        {
            var viewModel = new CalteVan.ViewModel.SdpDetailsViewModel(updatesToDisplay, header, localContentFolder, this, Retrieve<ILocalContentClient>(), Retrieve<ILoggerFactory>());
            var view = Retrieve<CalteVan.SdpDetailsView>();
            SetupWindowOwnership(view, viewModel);
            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// PickerDialogView is a shared picker window, here paired with
        /// ApplicableArchitectureViewModel built from the chosen product and its target type.
        /// </summary>
        public PickerDialogView CreateApplicableArchitectureView(Product selectedProduct, SupportedProductTarget productType)
        {
            var viewModel = new ApplicableArchitectureViewModel(selectedProduct, productType, Retrieve<ILoggerFactory>());
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }
        /// <summary>
        /// resolvedReturnCodes defaults to null and is handed to the view model as is. Only the
        /// validation service comes from the container.
        /// </summary>
        public CalteVan.View.ReturnCodeView CreateReturnCodeView(Product selectedProduct, List<TordeNia.ReturnCodeEntry> resolvedReturnCodes = null)
        {
            var viewModel = new ReturnCodesViewModel(selectedProduct, Retrieve<IValidationService>(), resolvedReturnCodes);
            var view = Retrieve<ReturnCodeView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// ManageLoggingOptionsViewModel receives no container services through its constructor. It
        /// still gets the shared services from SetupWindowOwnership.
        /// </summary>
        public CalteVan.View.ManageLoggingOptionsView CreateLoggingOptionsView(LoggingOptions loggingOptions, bool useProgramData)
        {
            var viewModel = new ManageLoggingOptionsViewModel(loggingOptions, useProgramData);
            var view = Retrieve<CalteVan.View.ManageLoggingOptionsView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Three container services are resolved up front and passed with the caller's product
        /// data. useProgramData defaults to false, and progressService and loggerFactory are passed
        /// by name.
        /// </summary>
        public AdditionalCommandLineView CreateAdditionalCommandLineView(Product product, ProductType productType, bool useProgramData = false)
        {
            var packageRepository = Retrieve<IPackageRepository>();
            var progressService = Retrieve<IProgressService>();
            var validationService = Retrieve<IValidationService>();
            var viewModel = new AdditionalCommandLineViewModel(packageRepository, product, productType, useProgramData, validationService, progressService: progressService, loggerFactory: Retrieve<ILoggerFactory>());
            var view = Retrieve<AdditionalCommandLineView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public CalteVan.View.ManageMstFileView CreateManageMstFileView(string mstFilePath = null, string cabFilePath = null, ProductType productType = ProductType.Unknown, string appId = null)
        {
            // GetService rather than Retrieve: when IAdditionalContentClient is not registered,
            // the view model receives null instead of this method throwing.
            var additionalContentClient = _serviceProvider.GetService<IAdditionalContentClient>();
            var viewModel = new ManageMstFileViewModel(mstFilePath, cabFilePath, productType, appId, additionalContentClient, Retrieve<ILoggerFactory>());
            var view = Retrieve<CalteVan.View.ManageMstFileView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public CalteVan.View.ManageScriptsView CreateManageScriptsView(Product selectedProduct, bool uninstallAllowed, ScriptManagementMode scriptManagementMode, ProductType productType, string appId)
        {
            // Both additional-content dependencies are optional lookups and may reach the view
            // model as null. The remaining constructor arguments come from the caller and are
            // mostly passed by name.
            var additionalContentClient = _serviceProvider.GetService<IAdditionalContentClient>();
            var additionalContentRepository = _serviceProvider.GetService<IAdditionalContentRepository>();
            var viewModel = new ManageScriptsViewModel(selectedProduct, uninstallAllowed, scriptManagementMode, productType: productType, appId: appId, client: additionalContentClient, loggerFactory: Retrieve<ILoggerFactory>(), additionalContentRepository: additionalContentRepository);
            var view = Retrieve<CalteVan.View.ManageScriptsView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public CalteVan.View.ProductPauseView CreateProductPauseView(Product product, PauseFlag pauseFlag, ProductType productType, PackageSource packageSource, Guid? tenantId)
        {
            // The core settings service is a required dependency here. tenantId is nullable and is
            // forwarded without a check.
            var coreSettingsService = Retrieve<ICoreSettingsService>();
            var viewModel = new ProductPauseViewModel(product, pauseFlag, productType, packageSource, tenantId, coreSettingsService, loggerFactory: Retrieve<ILoggerFactory>());
            var view = Retrieve<CalteVan.View.ProductPauseView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public ConflictingProcessOptionsView CreateConflictingProcessOptionsView(BlockingProcessManagementPolicy currentPolicy, string companyLogoPath, string organizationName, Tenant tenant, bool isMultitenant, ProductType productType, bool allowProcessBlock, bool isUserBasedApp)
        {
            // Short overload: it uses the view model constructor without process lists, maximum
            // runtime or a publishing override. The factory passes itself so the options dialog
            // can open its own sub-dialogs, and the ConfigMgr and message dialog services are
            // required.
            var viewModel = new ConflictingProcessOptionsViewModel(currentPolicy, companyLogoPath, organizationName, tenant, isMultitenant, productType, allowProcessBlock, isUserBasedApp, this, Retrieve<IConfigMgrService>(), Retrieve<IMessageDialogService>(), Retrieve<ILoggerFactory>());
            var view = Retrieve<ConflictingProcessOptionsView>();
            SetupWindowOwnership(view, viewModel);
            view.DataContext = viewModel;
            return view;
        }
        public ConflictingProcessOptionsView CreateConflictingProcessOptionsView(BlockingProcessManagementPolicy currentPolicy, string companyLogoPath, string organizationName, string customizedKillProcessList, string defaultKillProcessList, string customizedSkipProcessList, string defaultSkipProcessList, Tenant tenant, bool isMultitenant, ProductType productType, bool allowProcessBlock, bool isUserBasedApp, int currentMaxRuntime, PublishingOptions publishingOptionsOverride)
        {
            // Full overload: it adds the customized and default kill and skip lists, the current
            // maximum runtime and a publishing options override to the same dependencies. Argument
            // order must match the view model constructor exactly, because several adjacent
            // parameters are strings and a swap would still compile.
            var viewModel = new ConflictingProcessOptionsViewModel(currentPolicy, companyLogoPath, organizationName, customizedKillProcessList, defaultKillProcessList, customizedSkipProcessList, defaultSkipProcessList, tenant, isMultitenant, productType, allowProcessBlock, isUserBasedApp, this, currentMaxRuntime, publishingOptionsOverride, Retrieve<IConfigMgrService>(), Retrieve<IMessageDialogService>(), Retrieve<ILoggerFactory>());
            var view = Retrieve<ConflictingProcessOptionsView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public PickerDialogView CreateManageProcessListView(string customizedProcessList, string defaultProcessList, bool startEmpty = false)
        {
            // The two nulls fill constructor slots for which this factory has no values.
            // startEmpty is forwarded from the caller and defaults to false.
            var viewModel = new ManageProcessListViewModel(customizedProcessList, defaultProcessList, null, null, startEmpty);
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public ConflictingProcessLanguagesView CreateConflictingProcessLanguagesView(LocalizedNotificationSettingsCollection selectedLanguages, LocalizedNotificationSettings defaultLanguage)
        {

            // The trailing null fills the third constructor argument; no container services are
            // passed in.
            var viewModel = new ConflictingProcessLanguagesViewModel(selectedLanguages, defaultLanguage, null);
            var view = Retrieve<ConflictingProcessLanguagesView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public CalteVan.View.ConflictingProcess.ConflictingProcessGlobalSettingsView CreateConflictingProcessGlobalSettingsView(string companyLogoPath, string organizationName, LocalizedNotificationSettingsCollection selectedLanguages, ScriptRunnerEnums.DeferPolicy deferPolicy, int deferCount, int deferUntil, ScriptRunnerEnums.DeferPolicyDefaultAction deferPolicyDefaultAction, Tenant tenant, bool isMultitenant)
        {
            // Most dependencies are required. The additional content client and the settings
            // config API client are looked up with GetService and may be null.
            var viewModel = new ConflictingProcessGlobalSettingsViewModel(companyLogoPath, organizationName, selectedLanguages, deferPolicy, deferCount, deferUntil, deferPolicyDefaultAction, tenant, isMultitenant, this, Retrieve<IRegistry>(), Retrieve<IValidationService>(), Retrieve<IMessageDialogService>(), _serviceProvider.GetService<IAdditionalContentClient>(), Retrieve<ILoggerFactory>(), _serviceProvider.GetService<ISettingsConfigApiClient>());

            var view = Retrieve<ConflictingProcessGlobalSettingsView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public CalteVan.View.ConflictingProcess.NotificationPreviewView CreateNotificationPreviewView(NotificationPreviewViewModel viewModel)
        {
            // The caller supplies a ready view model, so this method only adds the view, ownership
            // and the shared services.
            var view = Retrieve<CalteVan.View.ConflictingProcess.NotificationPreviewView>();
            SetupWindowOwnership(view, viewModel);
            view.DataContext = viewModel;
            return view;
        }

        public InformationDialogView CreateProductListDialogView(string title, string message, List<string> products)
        {
            // The product list is shown in the shared information dialog; title, message and list
            // are passed as given.
            var viewModel = new ProductListDialogViewModel(title, message, products);
            var view = Retrieve<InformationDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public InformationDialogView CreateLocalContentListDialogView(string repositoryPath, List<LocalContentFileInfo> files, string initialFilter = null, bool allowOpenFolder = false, long totalBytes = 0, long availableBytes = 0)
        {
            // First overload of the local-content list, used when the caller already has the file
            // list and the size figures. totalBytes and availableBytes default to 0 when not
            // given, and allowOpenFolder defaults to false.
            var viewModel = new LocalContentListDialogViewModel(repositoryPath, files, initialFilter, allowOpenFolder, totalBytes, availableBytes, Retrieve<ILocalContentClient>(), Retrieve<IPermissionsClient>(), Retrieve<ILoggerFactory>());
            var view = Retrieve<InformationDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Renders the conflict-detected dialog. Returns both the resulting view (so the caller
        /// can call ShowDialog) and the underlying view model through the out-param (so the caller
        /// can read the user's choice).
        /// </summary>
        public InformationDialogView CreateLocalContentConflictDialogView(
            string fileName,
            string incomingVersion,
            long incomingSizeBytes,
            string incomingDigest,
            List<LocalContentFileInfo> existingMatches,
            bool hasRootMatch,
            out LocalContentConflictDialogViewModel viewModel)
        {
            // The view model is assigned to the out parameter before the view is resolved. The
            // caller therefore holds the same instance that becomes the DataContext, and can read
            // the user's choice from it after ShowDialog.
            viewModel = new LocalContentConflictDialogViewModel(
                fileName, incomingVersion, incomingSizeBytes, incomingDigest,
                existingMatches, hasRootMatch);
            var view = Retrieve<InformationDialogView>();
            SetupWindowOwnership(view, viewModel);
            view.DataContext = viewModel;
            return view;
        }

        public InformationDialogView CreateLocalContentListDialogView(bool allowOpenFolder, string initialFilter = null)
        {
            // Second overload: no file list or sizes are passed, only the two clients the view
            // model needs. Here initialFilter sits after the two clients in the constructor call,
            // unlike in the first overload.
            var viewModel = new LocalContentListDialogViewModel(
                allowOpenFolder,
                Retrieve<ILocalContentClient>(),
                Retrieve<IPermissionsClient>(),
                initialFilter,
                Retrieve<ILoggerFactory>());
            var view = Retrieve<InformationDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public InformationDialogView CreatePermissionsDialogView(AlroRex.ConfigApi.DTOs.PermissionsResponse response)
        {
            // The permissions response is the view model's only input; no container service is
            // passed to its constructor.
            var viewModel = new PermissionsDialogViewModel(response);
            var view = Retrieve<InformationDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public InformationDialogView CreateNetworkReachabilityDialogView(NetworkReachabilityDialogViewModel viewModel)
        {
            // Like the notification preview, the view model arrives ready-made, and this method
            // only binds it to the shared information dialog.
            var view = Retrieve<InformationDialogView>();
            SetupWindowOwnership(view, viewModel);
            view.DataContext = viewModel;
            return view;
        }

        #region ConfigMgrCollection Factory Methods

        public CalteVan.View.PickerDialogView CreateConfigMgrCollectionView(bool interactiveScan)
        {
            // Both the ConfigMgr service and the SQL repository are required registrations.
            // interactiveScan is forwarded from the caller.
            var viewModel = new ConfigMgrCollectionViewModel(Retrieve<IConfigMgrService>(), Retrieve<ConfigMgrSqlDbRepository>(), interactiveScan, Retrieve<ILoggerFactory>());
            var view = Retrieve<CalteVan.View.PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        #endregion

        public CustomAppPropertiesView CreateConfigMgrCustomAppPropertiesView(string customName, string customLocalizedName, string customDescription, string customIconPath, string defaultDescription, ProductType productType = ProductType.Unknown, string appId = null)
        {
            // Both services are resolved before the view model is built. The message dialog
            // service is required; the additional content client may be null.
            var messageDialogService = Retrieve<IMessageDialogService>();
            var additionalContentClient = _serviceProvider.GetService<IAdditionalContentClient>();
            // Properties are set through the object initializer, so they are in place before
            // SetupWindowOwnership sees the view model. Each null argument becomes string.Empty;
            // for example, customIconPath null gives CustomIconPath "".
            var viewModel = new CustomAppPropertiesViewModel(
                CalteVan.ViewModel.CustomAppPropertiesMode.ConfigMgr,
                string.Empty,
                messageDialogService,
                false,
                productType: productType,
                appId: appId,
                client: additionalContentClient,
                loggerFactory: Retrieve<ILoggerFactory>())
            {
                CustomName = customName ?? string.Empty,
                CustomLocalizedName = customLocalizedName ?? string.Empty,
                CustomDescription = customDescription ?? string.Empty,
                CustomIconPath = customIconPath ?? string.Empty,
                DefaultDescription = defaultDescription ?? string.Empty
            };
            var view = Retrieve<CalteVan.View.CustomAppPropertiesView>();
            // DataContext is set before ownership setup here, the reverse of most methods.
            // SetupWindowOwnership reads only its arguments, so the result is the same.
            view.DataContext = viewModel;
            SetupWindowOwnership(view, viewModel);
            return view;
        }

        public CustomAppPropertiesView CreateIntuneCustomAppPropertiesView(string namingConvention, string customDescription, string customIconPath, string defaultDescription, ProductType productType = ProductType.Unknown, string appId = null)
        {
            var messageDialogService = Retrieve<IMessageDialogService>();
            var additionalContentClient = _serviceProvider.GetService<IAdditionalContentClient>();
            // Intune variant of the same view model. NamingConvention takes the place of the
            // ConfigMgr name fields, and null arguments again become string.Empty.
            var viewModel = new CustomAppPropertiesViewModel(
                CustomAppPropertiesMode.Intune,
                string.Empty,
                messageDialogService,
                false,
                productType: productType,
                appId: appId,
                client: additionalContentClient,
                loggerFactory: Retrieve<ILoggerFactory>()) { NamingConvention = namingConvention ?? string.Empty, CustomDescription = customDescription ?? string.Empty, CustomIconPath = customIconPath ?? string.Empty, DefaultDescription = defaultDescription ?? string.Empty };
            var view = Retrieve<CalteVan.View.CustomAppPropertiesView>();
            view.DataContext = viewModel;
            SetupWindowOwnership(view, viewModel);
            return view;
        }

        public CustomAppPropertiesView CreateNamingConventionView(string targetName, string namingConvention, bool requireAtLeastOneToken = true)
        {
            var messageDialogService = Retrieve<IMessageDialogService>();
            // Naming-convention-only mode: targetName fills the second slot, where the other two
            // modes pass string.Empty, and requireAtLeastOneToken fills the fourth, where they
            // pass false. No additional content client or logger factory is given.
            var viewModel = new CustomAppPropertiesViewModel(CustomAppPropertiesMode.NamingConventionOnly, targetName, messageDialogService, requireAtLeastOneToken)
            {
                NamingConvention = namingConvention ?? string.Empty
            };
            var view = Retrieve<CustomAppPropertiesView>();
            SetupWindowOwnership(view, viewModel);
            view.DataContext = viewModel;
            return view;
        }


        public CveImportWizardView CreateCveImportWizard(List<Vendor> supportedProductsForUpdate, CancellationToken token)
        {
            // Four required container services are passed together with the caller's vendor list.
            // The caller's token goes to the view model; it is separate from the
            // CancellationTokenSource that SetupWindowOwnership assigns later.
            var packageRepository = Retrieve<IPackageRepository>();
            var coreSettingsService = Retrieve<ICoreSettingsService>();
            var cvePatchService = Retrieve<ICvePatchService>();
            var serviceActionClient = Retrieve<IServiceActionClient>();
            var viewModel = new CveImportWizardViewModel(supportedProductsForUpdate, packageRepository, coreSettingsService, cvePatchService, serviceActionClient, token, loggerFactory: Retrieve<ILoggerFactory>());
            var view = Retrieve<CveImportWizardView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }



        /// <summary>
        /// Async because the repository's supported-product list may not be loaded yet. No view or
        /// ownership setup is involved; only the tree view model is returned.
        /// </summary>
        public async Task<ProductTreeviewControlViewModel> CreateProductTreeviewControlViewModel(
            PelbeFen.Enums.ProductType productType,
            IList<string> selectedProducts,
            CancellationToken cancellationToken = default)
        {
            var packageRepository = Retrieve<IPackageRepository>();

            // Waits until the repository reports the supported products as ready before querying
            // it. The cancellation token reaches only this wait, not the GetSupportedProducts call
            // that follows.
            await packageRepository.WaitForSupportedProductsToBeReady(cancellationToken);
            List<Vendor> supportedProductsForUpdate = await packageRepository.GetSupportedProducts(productType);

            // The vendor list and the caller's selection go straight into the view model;
            // selectedProducts is not checked here.
            return new ProductTreeviewControlViewModel(supportedProductsForUpdate, selectedProducts);
                
        }

        public MainSettingsWindow CreateMainSettingsWindow()
        {
            // startupLogger is handed to every Measure call below, so each using block times one
            // construction step under its own label.
            var startupLogger = AlroRex.Diagnostics.StartupTimer.TryCreateLogger(Retrieve<ILoggerFactory>());

            // Resolve from DI - constructor injection handles all dependencies
            MainSettingsWindowViewModel mainWindowViewModel;
            using (AlroRex.Diagnostics.StartupTimer.Measure(startupLogger, "UI.VM MainSettingsWindowViewModel"))
            {
                // The main window view model is resolved straight from the container; it does not
                // pass through SetupWindowOwnership in this method.
                mainWindowViewModel = Retrieve<MainSettingsWindowViewModel>();
            }

            // Create child ViewModels via WireViewModel
            SyncScheduleTabViewModel syncScheduleTabViewModel;
            using (AlroRex.Diagnostics.StartupTimer.Measure(startupLogger, "UI.VM SyncScheduleTabViewModel"))
            {
                // WireViewModel resolves the view, binds it and returns only the view model. The
                // child view models are collected here for SetChildViewModels further down.
                syncScheduleTabViewModel = WireViewModel<SyncScheduleTabViewModel, CalteVan.View.SyncScheduleView>();
            }

            AdvancedTabViewModel advancedTabViewModel;
            using (AlroRex.Diagnostics.StartupTimer.Measure(startupLogger, "UI.VM AdvancedTabViewModel"))
            {
                // Same pattern for the advanced tab; the AdvancedOptions view is resolved from the
                // container and bound to its view model.
                advancedTabViewModel = WireViewModel<AdvancedTabViewModel, CalteVan.View.AdvancedOptions>();
            }

            SmtpSettingsViewModel smtpSettingsViewModel;
            using (AlroRex.Diagnostics.StartupTimer.Measure(startupLogger, "UI.VM SmtpSettingsViewModel"))
            {
                smtpSettingsViewModel = WireViewModel<SmtpSettingsViewModel, CalteVan.View.SmtpSettingsView>();
            }

            WebhookListControlViewModel webhookListControlViewModel;
            using (AlroRex.Diagnostics.StartupTimer.Measure(startupLogger, "UI.VM WebhookListControlViewModel"))
            {
                // The webhook control is resolved here and bound through
                // CreateWebhookListControlViewModel, which ends in the same WireViewModel binding
                // and ownership setup.
                webhookListControlViewModel = CreateWebhookListControlViewModel(Retrieve<CalteVan.View.WebhookListControl>());
            }

            MigrationViewModel migrationViewModel;
            using (AlroRex.Diagnostics.StartupTimer.Measure(startupLogger, "UI.VM MigrationViewModel"))
            {
                migrationViewModel = WireViewModel<MigrationViewModel, MigrationView>();
            }

            ManageConnectionViewModel manageConnectionViewModel;
            using (AlroRex.Diagnostics.StartupTimer.Measure(startupLogger, "UI.VM ManageConnectionViewModel"))
            {
                // Going through CreateManageConnectionView also applies the cloud feature flag to
                // the view model. The view model is read back from the view's DataContext, which
                // that method sets.
                manageConnectionViewModel = (ManageConnectionViewModel)CreateManageConnectionView().DataContext;
            }

            CloudViewModel cloudViewModel;
            using (AlroRex.Diagnostics.StartupTimer.Measure(startupLogger, "UI.VM CloudViewModel"))
            {
                // Must come after the two blocks above, because the cloud view model takes the
                // connection and migration view models as arguments.
                cloudViewModel = CreateCloudViewModel(manageConnectionViewModel, migrationViewModel);
            }

            // Resolve from DI
            var viewPreferenceService = Retrieve<IViewPreferenceService>();
            var messageDialogService = Retrieve<IMessageDialogService>();

            // Set child ViewModels after creating them
            mainWindowViewModel.SetChildViewModels(syncScheduleTabViewModel, advancedTabViewModel, smtpSettingsViewModel, webhookListControlViewModel, migrationViewModel, manageConnectionViewModel, cloudViewModel);

            // Resolve from DI for checking service availability
            var serviceAvailabilityChecker = Retrieve<IServiceAvailabilityChecker>();

            // Construct the view - it receives its dependencies through the constructor
            using (AlroRex.Diagnostics.StartupTimer.Measure(startupLogger, "UI.MainSettingsWindow.InitializeComponent"))
            {
                // The child view models are attached with SetChildViewModels before the window is
                // constructed, so the window receives a complete view model. Returning inside the
                // using block disposes the timer after the constructor finishes, so this measure
                // covers the whole window construction.
                return new MainSettingsWindow(mainWindowViewModel, serviceAvailabilityChecker, Retrieve<ILoggerFactory>());
            }
        }


        /// <summary>
        /// Computes the licence flag synchronously and builds the cloud view model. Unlike most
        /// methods here, it does no ownership setup and binds no view.
        /// </summary>
        public CloudViewModel CreateCloudViewModel(ManageConnectionViewModel manageConnectionViewModel, MigrationViewModel migrationViewModel)
        {
            var isSubscriptionLevelUnlimited = false;
            try
            {
                var licenseService = Retrieve<AlroRex.Services.Interfaces.ILicenseService>();
                // GetAwaiter().GetResult() blocks the calling thread until the licence lookup
                // completes.
                var license = licenseService.GetLicense().GetAwaiter().GetResult();
                // Only the MSP and MSP_Plus levels count, as in CloudViewModel's own licence check
                // (the value is its isMspLicense). A null license or any other level gives false.
                isSubscriptionLevelUnlimited = license != null && 
                    (license.SubscriptionLevel == FeatureLevel.MSP || license.SubscriptionLevel == FeatureLevel.MSP_Plus);
            }
            catch
            {
                // Any exception, including a missing ILicenseService registration, falls back to
                // false, so the cloud view model is still created.
                isSubscriptionLevelUnlimited = false;
            }

            // The event aggregator is a required dependency, resolved for each new cloud view
            // model.
            var viewModel = new CloudViewModel(manageConnectionViewModel, migrationViewModel, isSubscriptionLevelUnlimited, Retrieve<AlroRex.Events.IEventAggregator>());
            return viewModel;
        }


        /// <summary>
        /// Composes the cloud page from two sub-views. Each is built through its own factory
        /// method, which binds its view model and sets up ownership; their view models then feed
        /// CreateCloudViewModel.
        /// </summary>
        public CloudView CreateCloudView()
        {
            //Retrieve the CalteVan.View.SaaS.ManageConnectionView from DI logic
            var manageConnectionView = CreateManageConnectionView();
            // Retrieve the CalteVan.View.Migration.MigrationView from DI logic
            var migrationView = CreateMigrationView();

            // The casts rely on CreateManageConnectionView and CreateMigrationView having bound
            // exactly these view model types, which their code does.
            var manageConnectionViewModel = (ManageConnectionViewModel)manageConnectionView.DataContext;
            var migrationViewModel = (MigrationViewModel)migrationView.DataContext;

            var viewModel = CreateCloudViewModel(manageConnectionViewModel, migrationViewModel);
            var cloudView = Retrieve<CalteVan.View.SaaS.CloudView>();

            // The composite view only gets its DataContext and the two sub-views.
            // SetupWindowOwnership is not run for it or for the cloud view model in this method.
            cloudView.DataContext = viewModel;
            cloudView.TopView = manageConnectionView;
            cloudView.BottomView = migrationView;

            return cloudView;
        }

        public MigrationView CreateMigrationView()
        {
            // Both the view and its view model come from the container through the generic helper.
            return CreateViewWithViewModel<MigrationView, MigrationViewModel>();
        }

        public ManageConnectionView CreateManageConnectionView()
        {
            // The view and view model are resolved separately so the feature flag can be applied
            // to the view model before it is bound.
            var view = Retrieve<CalteVan.View.SaaS.ManageConnectionView>();
            var viewModel = Retrieve<ManageConnectionViewModel>();

            // Apply cloud availability from the Feature Manager's cloud sync flag.
            try
            {
                var featureManagerService = Retrieve<AlroRex.Services.Interfaces.IFeatureManagerService>();
                // Blocking call: the flag lookup runs synchronously and its result goes straight
                // to ApplyCloudFeatureState.
                var syncAllowed = featureManagerService.GetFeatureEnablement(FeatureFlags.AllowCloudConnection).GetAwaiter().GetResult();
                viewModel.ApplyCloudFeatureState(syncAllowed);
            }
            catch (Exception ex)
            {
                // On failure the exception is only logged, under the name SubFormFactory. The view
                // model keeps the cloud state it had, and the view is still bound and returned.
                var loggerFactory = Retrieve<ILoggerFactory>();
                var logger = loggerFactory.CreateInstance("SubFormFactory");
                logger.LogException("while applying Cloud availability from Feature Manager", ex, "");
            }

            view.DataContext = viewModel;

            // Setup Window Ownership
            SetupWindowOwnership(view, viewModel);
            return view;
        }

        public PickerDialogView CreateCompanySelectionView()
        {
            // The company selection reuses the shared picker window, with both parts resolved from
            // the container.
            return CreateViewWithViewModel<PickerDialogView, CompanySelectionViewModel>();
        }

        #region Certificate Export

        public ConfigApiExternalAccessWindow CreateConfigApiExternalAccessWindow()
        {
            var registry = Retrieve<IRegistry>();
            var certClient = Retrieve<ICertificateClient>();
            // The factory passes itself so the external access dialog can open further sub-forms.
            // The registry, certificate and service action clients are required.
            var viewModel = new ConfigApiExternalAccessViewModel(registry, this, certClient, Retrieve<IServiceActionClient>(), Retrieve<ILoggerFactory>());
            var view = Retrieve<ConfigApiExternalAccessWindow>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }
        #endregion

        #region Content Inventory

        /// <summary>
        /// Opens the additional-content inventory dialog. When the caller already has an
        /// inventory in hand it passes the response in.
        /// </summary>
        public AdditionalContentInventoryWindow CreateAdditionalContentInventoryDialogView(
            AdditionalContentInventoryResponse inventory = null)
        {
            // inventory may be null when the caller has none yet, and it is forwarded as is.
            var viewModel = new AdditionalContentInventoryViewModel(inventory);
            var view = Retrieve<AdditionalContentInventoryWindow>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }
        #endregion

        #region License Key Window
        /// <summary>
        /// Creates the License Key modal dialog.
        /// </summary>
        public LicenseKeyWindow CreateLicenseKeyWindow()
        {
            var configApiClient = Retrieve<ISettingsConfigApiClient>();
            var licenseClient = Retrieve<ILicenseClient>();
            // Both clients are required registrations and go to the licence key view model
            // together with the logger factory.
            var viewModel = new LicenseKeyViewModel(configApiClient, licenseClient, Retrieve<ILoggerFactory>());
            var view = Retrieve<LicenseKeyWindow>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }
        #endregion

        #region Remote Service Connection
        public RemoteServiceConnectionWindow CreateRemoteServiceConnectionWindow()
        {
            var registry = Retrieve<IRegistry>();
            var messageDialogService = Retrieve<IMessageDialogService>();
            var remoteUiProxyStore = Retrieve<IRemoteUiProxyStore>();
            // The registry, the message dialog service and the proxy store are all required and go
            // to the view model in that order.
            var viewModel = new RemoteServiceConnectionViewModel(registry, messageDialogService, remoteUiProxyStore, Retrieve<ILoggerFactory>());
            var view = Retrieve<RemoteServiceConnectionWindow>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }
        #endregion

        #region ConfigurationWizard
        public ConfigurationDeletionImpactView CreateConfigurationDeletionImpactView(ConfigurationDeletionImpact impact)
        {
            // The deletion impact is the view model's only input.
            var viewModel = new ConfigurationDeletionImpactViewModel(impact);
            var view = Retrieve<CalteVan.View.ConfigurationWizard.ConfigurationDeletionImpactView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates a configuration-wizard view for a product. Pass
        /// <paramref name="scopeDisplayName"/> to show the scope the wizard is about to modify.
        /// </summary>
        public CalteVan.View.ConfigurationWizard.ConfigurationWizardView CreateConfigurationWizardView(
            TordeNia.Product product,
            TordeNia.ProductConfiguration initialConfiguration,
            CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab initialTab,
            Func<Guid?, TordeNia.RightClickOptions> resolveRco,
            Func<string, string> validateExistingName,
            int globalDelayValue,
            bool showConfigMgrTab,
            bool isMstFileApplicable,
            bool showWsusTab,
            bool showIntuneTab,
            bool useProgramDataForLogging,
            string scopeDisplayName = null,
            ScriptRunnerEnums.InstallationBehavior? installationBehaviorOverride = null,
            bool? showAppExperienceTab = null,
            bool? showConfigMgrCustomAppPropertiesTab = null,
            Func<Guid?, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardQuickFlagCallbacks> quickFlagCallbacksFactory = null,
            SupportedProductTarget supportedProductTarget = default,
            ProductType productType = default,
            Tenant currentTenant = null,
            bool showScriptsTab = false,
            bool? showIntuneCustomAppPropertiesTab = null,
            bool showSccmAdvancedTab = false,
            bool showIntuneAdvancedTab = false,
            bool isApplicationRequirementsApplicable = false,
            bool showIntuneAssignmentsAzureFilters = false,
            bool isMultitenantEnabled = false,
            bool? deleteShortcutApplicableOverride = null,
            bool? disableSelfUpdaterApplicableOverride = null,
            bool? loggingApplicableOverride = null,
            Func<TordeNia.RightClickOptions> resolveNewConfigurationFloor = null)
        {
            // Arguments are positional and must stay in the constructor's order. Container
            // services sit between caller values, and only resolveNewConfigurationFloor is passed
            // by name. The two additional-content services are optional lookups and may be null,
            // while the rest are required.
            var viewModel = new ConfigurationWizardViewModel(
                product,
                initialConfiguration,
                initialTab,
                resolveRco,
                validateExistingName,
                globalDelayValue,
                showConfigMgrTab,
                isMstFileApplicable,
                showWsusTab,
                showIntuneTab,
                useProgramDataForLogging,
                Retrieve<IValidationService>(),
                Retrieve<IMessageDialogService>(),
                scopeDisplayName,
                installationBehaviorOverride,
                showAppExperienceTab,
                showConfigMgrCustomAppPropertiesTab,
                quickFlagCallbacksFactory,
                this,
                supportedProductTarget,
                productType,
                currentTenant,
                Retrieve<IPackageRepository>(),
                Retrieve<IProgressService>(),
                showScriptsTab,
                showIntuneCustomAppPropertiesTab,
                showSccmAdvancedTab,
                showIntuneAdvancedTab,
                isApplicationRequirementsApplicable,
                showIntuneAssignmentsAzureFilters,
                Retrieve<ICoreSettingsService>(),
                isMultitenantEnabled,
                deleteShortcutApplicableOverride,
                disableSelfUpdaterApplicableOverride,
                loggingApplicableOverride,
                Retrieve<IConfigurationDeletionService>(),
                _serviceProvider.GetService<IAdditionalContentClient>(),
                _serviceProvider.GetService<IAdditionalContentRepository>(),
                Retrieve<ILoggerFactory>(),
                resolveNewConfigurationFloor: resolveNewConfigurationFloor);

            // The wizard view is resolved only after the view model is built, so every required
            // service above must be registered before a view exists.
            var view = Retrieve<ConfigurationWizardView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        #endregion
        #region ConfigMgr

        /// <summary>
        /// Creates the SMS Provider Connection dialog view with its ViewModel
        /// </summary>
        public SmsProviderConnectionView CreateSmsProviderConnectionView()
        {
            // Both the view and the view model are resolved from the container, so the view model
            // receives its dependencies by injection.
            return CreateViewWithViewModel<SmsProviderConnectionView, SmsProviderConnectionViewModel>();
        }

        /// <summary>
        /// Creates the User Experience configuration view for ConfigMgr applications
        /// </summary>
        public AppUserExperience CreateAppUserExperienceView(
                            ScriptRunnerEnums.InstallationBehavior appInstallBehavior,
                            ScriptRunnerEnums.InstallationBehavior installationBehavior,
                            LogonRequirement configMgrAppLogonRequirement,
                            ProgramVisibility configMgrAppProgramVisibility,
                            RestartBehavior configMgrAppRestartBehavior,
                            bool configMgrAllowUserInteraction,
                            int maxRuntime,
                            int estimatedRuntime,
                            bool nonBlockingAppRemoval,
                            bool inheritInstallationBehavior,
                            bool inheritLogonRequirement,
                            bool inheritProgramVisibility,
                            bool inheritUserInteraction,
                            bool inheritMaxRuntime,
                            bool inheritEstimatedRuntime,
                            bool inheritRestartBehavior)
        {
            // Every caller value is forwarded positionally. The seven inherit flags sit next to
            // each other and all are bools, so their order must match the constructor or values
            // land on the wrong setting.
            var viewModel = new UserExperienceViewModel(appInstallBehavior, installationBehavior,
                                                           configMgrAppLogonRequirement,
                                                           configMgrAppProgramVisibility,
                                                           configMgrAppRestartBehavior,
                                                           configMgrAllowUserInteraction,
                                                           maxRuntime,
                                                           estimatedRuntime,
                                                           nonBlockingAppRemoval,
                                                           inheritInstallationBehavior,
                                                           inheritLogonRequirement,
                                                           inheritProgramVisibility,
                                                           inheritUserInteraction,
                                                           inheritMaxRuntime,
                                                           inheritEstimatedRuntime,
                                                           inheritRestartBehavior);
            var view = Retrieve<CalteVan.View.AppUserExperience>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Console Folder Browser view with its ViewModel for ConfigMgr folder selection.
        /// </summary>
        public ConsoleFolderBrowserView CreateConsoleFolderBrowserView(string initialFolder = null)
        {
            // InitialFolder is set through the initializer so it is in place before ownership
            // setup; a null initialFolder stays null.
            var viewModel = new ConsoleFolderBrowserViewModel(Retrieve<IConfigMgrService>(), Retrieve<ILoggerFactory>())
            {
                InitialFolder = initialFolder
            };
            var view = Retrieve<ConsoleFolderBrowserView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }


        /// <summary>
        /// Creates the Manage SCCM Content Distribution View with its ViewModel.
        /// </summary>
        public ManageSccmContentDistributionView CreateManageSccmContentDistributionView(string targetDisplayName, ConfigMgrDistributionOverride sourceOverride)
        {
            // The distribution view model receives the factory so it can open further dialogs,
            // together with the target name and the source override.
            var viewModel = new ManageSccmContentDistributionViewModel(this, targetDisplayName, sourceOverride);
            var view = Retrieve<ManageSccmContentDistributionView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }


        public ConfigMgrAppManagerView CreateConfigMgrAppManagerView()
        {
            // Container-built view and view model, bound by the generic helper.
            return CreateViewWithViewModel<ConfigMgrAppManagerView, ConfigMgrAppManagerViewModel>();
        }

        /// <summary>
        /// Creates the Duplicate Resolution View showing which applications are selected for syncing
        /// </summary>
        public DuplicateResolutionView CreateDuplicateResolutionView()
        {
            // Same generic path; the duplicate resolution view model gets its dependencies from
            // the container.
            return CreateViewWithViewModel<DuplicateResolutionView, DuplicateResolutionViewModel>();
        }

        /// <summary>
        /// Creates the Distribution Point Group selection view with its ViewModel.
        /// </summary>
        public PickerDialogView CreateSmsDistributionPointGroupView(string target, List<string> selectedDistributionPointGroups)
        {
            // The ConfigMgr service is required; the current group selection is passed as given.
            var smsService = Retrieve<IConfigMgrService>();
            var viewModel = new SmsDistributionPointGroupViewModel(smsService, target, selectedDistributionPointGroups);
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Distribution Point selection view with its ViewModel.
        /// </summary>
        public PickerDialogView CreateSmsDistributionPointView(List<DistributionPointInfo> allDistributionPoints, List<string> preferredDistributionPoints)
        {
            // Neither list is checked here; both go to the view model as given.
            var viewModel = new SmsDistributionPointViewModel(allDistributionPoints, preferredDistributionPoints);
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Secured Category selection view with its ViewModel.
        /// </summary>
        /// <param name="target">Target name (e.g., app name)</param>
        /// <param name="selectedRoleScopTags">Currently selected role scope tags</param>
        public PickerDialogView CreateSmsSecuredCategoryView(string target, List<string> selectedRoleScopTags, bool enforceScopes)
        {
            var smsService = Retrieve<IConfigMgrService>();
            // enforceScopes is forwarded with the target and the current tags; the ConfigMgr
            // service is required.
            var viewModel = new SmsSecuredCategoryViewModel(smsService, target, selectedRoleScopTags, enforceScopes);
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }


        public BulkExtractView CreateConfigMgrBulkExtractView(List<SmsApplicationWrapper> selectedApps)
        {
            var smsService = Retrieve<IConfigMgrService>();
            var validationService = Retrieve<IValidationService>();
            var progressService = Retrieve<IProgressService>();
            var heartbeatClient = Retrieve<IHeartbeatClient>();

            // All four services are required registrations and are passed with the caller's
            // selected applications.
            var viewModel = new ConfigMgrExtractContentViewModel(smsService, selectedApps, validationService, progressService, heartbeatClient);
            var view = Retrieve<BulkExtractView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the category selector view with its ViewModel
        /// </summary>
        public ConfigMgrCategorySelectorView CreateConfigMgrCategorySelectorView(string target, List<string> selectedAdminCategories, List<string> selectedUserCategories)
        {
            // Calls GetRequiredService directly, which behaves like Retrieve.
            var smsService = _serviceProvider.GetRequiredService<IConfigMgrService>();
            // The view is created with new rather than resolved, so no container registration for
            // ConfigMgrCategorySelectorView is used.
            var view = new ConfigMgrCategorySelectorView();
            // Null selection lists are replaced by empty lists, so the view model always receives
            // two non-null lists.
            var viewModel = new ConfigMgrCategorySelectorViewModel(target, smsService, selectedAdminCategories ?? new List<string>(), selectedUserCategories ?? new List<string>());

            view.DataContext = viewModel;
            SetupWindowOwnership(view, viewModel);
            return view;
        }

        /// <summary>
        /// Creates the app retention options dialog view for ConfigMgr uninstall behavior
        /// </summary>
        /// <param name="rightClickOptions">The current right-click options containing retention settings</param>
        /// <param name="globalDelayValue">The global delay value</param>
        public ConfigMgrAppRetentionOptionsView CreateConfigMgrAppRetentionOptionsView(RightClickOptions rightClickOptions, int globalDelayValue = 0)
        {
            // globalDelayValue defaults to 0 when the caller omits it.
            var viewModel = new ConfigMgrAppRetentionOptionsViewModel(rightClickOptions, globalDelayValue);
            var view = Retrieve<ConfigMgrAppRetentionOptionsView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Managed Device View with its ViewModel for showing devices where an application is deployed.
        /// </summary>
        public ManagedDeviceView CreateConfigMgrManagedDeviceView(List<ManagedApp> managedApps, string applicationName, bool interactiveScan)
        {
            // Same dependencies as the collection view: the ConfigMgr service and SQL repository
            // are required, and interactiveScan comes from the caller.
            var viewModel = new ConfigMgrManagedDeviceViewModel(Retrieve<IConfigMgrService>(), Retrieve<ConfigMgrSqlDbRepository>(), managedApps, applicationName, interactiveScan, Retrieve<ILoggerFactory>());
            var view = Retrieve<ManagedDeviceView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }
        #endregion


        #region Intune


        /// <summary>
        /// Creates the Intune application options control.
        /// </summary>
        public CalteVan.View.Intune.IntuneAppOptionsView CreateIntuneAppOptionsView(string productName, PelbeFen.Enums.SupportedProductTarget productType, PublishingOptions appOptions, PublishingOptions globalOptions)
        {

            // The factory passes itself so the options view model can open further dialogs; app
            // and global options are passed separately.
            var viewModel = new CalteVan.ViewModel.Intune.IntuneAppOptionsViewModel(productName, productType, appOptions, globalOptions, this);
            var view = Retrieve<CalteVan.View.Intune.IntuneAppOptionsView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Intune role-validation view with a view model built from the given role states.
        /// </summary>
        public IntuneRoleValidation CreateIntuneRoleValidationView(
            System.Collections.Generic.List<TordeNia.Intune.IntuneRoleState> roleStates,
            string appRegistrationId)
        {
            // Role states and the app registration id come from the caller; only the logger
            // factory is resolved.
            var viewModel = new CalteVan.ViewModel.Settings.IntuneRoleValidationViewModel(
                roleStates, appRegistrationId,
                Retrieve<AlroRex.Factories.ILoggerFactory>());
            var view = Retrieve<IntuneRoleValidation>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the reusable Intune assignment manager view with optional tab controls.
        /// </summary>
        public ManageAssignmentsView CreateIntuneAssignmentManagerView(Tenant tenant, TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime installTimeManagementMethod, List<MobileAppAssignment> assignments, string target, bool hideAvailableTab = false, bool enforceAssignments = false, bool hideAdditionalOptions = false, bool showAzureFilters = false, bool isTargetingUpdates = false, bool showDeliveryOptimizationPriority = false, bool fillAvailableSpace = false)
        {
            // A proxy is created from the registered IWebProxy factory on each call and handed to
            // the assignments view model along with the Intune client.
            var proxy = Retrieve<AlroRex.Factories.Interfaces.IFactory<IWebProxy>>().CreateInstance();
            var intuneClient = Retrieve<IIntuneClient>();
            // The positional order puts enforceAssignments before hideAvailableTab, the reverse of
            // this method's own parameter list. fillAvailableSpace and loggerFactory are passed by
            // name.
            var viewModel = new ManageAssignmentsViewModel(tenant, installTimeManagementMethod, assignments, proxy, intuneClient, this, target, enforceAssignments, hideAvailableTab, hideAdditionalOptions, showAzureFilters, isTargetingUpdates, showDeliveryOptimizationPriority, Retrieve<IValidationService>(), fillAvailableSpace: fillAvailableSpace, loggerFactory: Retrieve<ILoggerFactory>());
            var view = Retrieve<ManageAssignmentsView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }


        /// <summary>
        /// Creates the filter editor control with its ViewModel
        /// </summary>
        public CalteVan.View.Intune.AssignmentManager.FilterEditorView CreateFilterEditorViewModel(Guid tenantId)
        {
            // The tenant id, Intune client, logger factory and core settings service go to the
            // filter editor in that order.
            var viewModel = new CalteVan.ViewModel.Intune.AssignmentManager.FilterEditorViewModel(tenantId, Retrieve<IIntuneClient>(), Retrieve<ILoggerFactory>(), Retrieve<ICoreSettingsService>());
            var view = Retrieve<CalteVan.View.Intune.AssignmentManager.FilterEditorView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Intune app manager view for browsing and selecting Intune applications.
        /// </summary>
        public IntuneAppManagerView CreateIntuneAppManagerView(Tenant tenant, bool isUpdatesManager)
        {
            var intuneClient = Retrieve<IIntuneClient>();
            var progressService = Retrieve<IProgressService>();
            var productSelectionsClient = Retrieve<IProductSelectionsClient>();
            var cloudConnectionApiClient = Retrieve<ICloudConnectionApiClient>();
            // Four services resolved above are passed with the tenant and the isUpdatesManager
            // flag; the factory passes itself for further sub-forms.
            var viewModel = new IntuneAppManagerViewModel(tenant, intuneClient, progressService, this, productSelectionsClient, cloudConnectionApiClient, isUpdatesManager, Retrieve<ILoggerFactory>());
            var view = Retrieve<IntuneAppManagerView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public TenantMismatchCheckerView CreateTenantMismatchCheckerView()
        {
            // Container-built view and view model for the tenant mismatch check.
            return CreateViewWithViewModel<TenantMismatchCheckerView, TenantMismatchCheckerViewModel>();
        }

        public PickerDialogView CreateDeviceEnrollmentConfigurationView(Tenant tenant, string target, List<string> selectedESP, bool isBulk = false)
        {
            // The proxy is cast to WebProxy for this view model. If the factory returns another
            // IWebProxy implementation, the cast throws InvalidCastException.
            var proxy = Retrieve<AlroRex.Factories.Interfaces.IFactory<IWebProxy>>().CreateInstance();
            var viewModel = new DeviceEnrollmentConfigurationViewModel(tenant, (WebProxy)proxy, Retrieve<IIntuneClient>(), target, selectedESP, isBulk);
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public BulkExtractView CreateIntuneBulkExtractView(Tenant tenant, PackageEncryptionInfoCollection packageEncryptionInfos, List<Win32LoBAppWrapper> selectedApps)
        {
            var validationService = Retrieve<IValidationService>();
            // tenant is dereferenced for its Id, so it must not be null.
            var viewModel = new IntuneExtractPackageViewModel(tenant.Id, Retrieve<IIntuneClient>(), packageEncryptionInfos, selectedApps, Retrieve<IProgressService>(), validationService, Retrieve<IHeartbeatClient>());
            var view = Retrieve<BulkExtractView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public CalteVan.View.Intune.IntuneReportDashboardView CreateIntuneReportDashboardView(System.Collections.Generic.List<CalteVan.Wrapper.Intune.Win32LoBAppWrapper> applications, string tenantDisplayName)
        {
            // The dashboard view model is built only from the application list and the tenant
            // display name.
            var viewModel = new CalteVan.ViewModel.Intune.IntuneReportDashboardViewModel(applications, tenantDisplayName);
            var view = Retrieve<CalteVan.View.Intune.IntuneReportDashboardView>();
            SetupWindowOwnership(view, viewModel);
            view.DataContext = viewModel;
            return view;
        }


        /// <summary>
        /// Creates the Intune app category view with single-target behavior
        /// </summary>
        public PickerDialogView CreateIntuneAppCategoryView(Tenant tenant, string target, List<string> selectedAppCategories)
        {
            // Single-target overload: one target name and its current categories.
            var viewModel = new IntuneAppCategoryViewModel(tenant, Retrieve<IIntuneClient>(), Retrieve<IProgressService>(), target, selectedAppCategories, Retrieve<IValidationService>());
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Intune app category view with multi-target (bulk) behavior
        /// </summary>
        public PickerDialogView CreateIntuneAppCategoryView(Tenant tenant, List<Dictionary<string, string>> applications)
        {
            // Bulk overload: a list of per-application dictionaries instead of a single target.
            var viewModel = new IntuneAppCategoryViewModel(tenant, Retrieve<IIntuneClient>(), Retrieve<IProgressService>(), applications, Retrieve<IValidationService>());
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the view for managing the delivery optimization priority of the given apps
        /// </summary>
        public PickerDialogView CreateIntuneManageDeliveryOptimizationPriorityView(Guid tenantId, string target, List<string> appIds, TordeNia.Intune.mobileAppAssignmentSettings.win32LobAppDeliveryOptimizationPriority doPriority)
        {
            // The priority value is passed with the target and app ids; the Intune client,
            // progress service and logger factory come from the container.
            var viewModel = new IntuneManageDeliveryOptimizationPriorityViewModel(tenantId, Retrieve<IIntuneClient>(), target, appIds, doPriority, Retrieve<IProgressService>(), Retrieve<ILoggerFactory>());
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the view for managing the enrollment status pages of several apps at once
        /// </summary>
        public PickerDialogView CreateIntuneManageEspBulkViewModel(Guid tenantId, string targetName, List<string> appIds, List<string> selectedEspIds)
        {
            // Bulk enrollment-status-page editing takes the app ids and the currently selected
            // page ids as given.
            var viewModel = new IntuneManageEspBulkViewModel(tenantId, Retrieve<IIntuneClient>(), targetName, appIds, selectedEspIds);
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }


        public CalteVan.View.Intune.AssignmentManager.EntraIDGroupSelectorView CreateEntraIDGroupSelectorView(
            Guid tenantId,
            List<MobileAppAssignment> selectedGroupList)
        {
            // The factory passes itself so the group selector can open further sub-forms; the
            // Intune client, core settings service and logger factory are required.
            var viewModel = new EntraIDGroupSelectorViewModel(tenantId, Retrieve<IIntuneClient>(), this, selectedGroupList, Retrieve<ICoreSettingsService>(), Retrieve<ILoggerFactory>());
            var view = Retrieve<CalteVan.View.Intune.AssignmentManager.EntraIDGroupSelectorView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public IntuneDynamicAssignmentView CreateIntuneDynamicAssignmentView(Tenant tenant)
        {
            var proxy = Retrieve<AlroRex.Factories.Interfaces.IFactory<IWebProxy>>().CreateInstance();
            // The view model is built from the tenant and the factory only.
            var viewModel = new IntuneDynamicAssignmentViewModel(tenant, this);
            var view = Retrieve<IntuneDynamicAssignmentView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public IntuneDynamicAssignmentRuleView CreateIntuneDynamicAssignmentRuleView(IntuneDynamicAssignmentRule selectedRule, Tenant tenant)
        {
            var proxy = Retrieve<AlroRex.Factories.Interfaces.IFactory<IWebProxy>>().CreateInstance();
            // The rule editor receives the proxy created above together with the package
            // repository and the Intune client.
            var viewModel = new IntuneDynamicAssignmentRuleViewModel(selectedRule, tenant, Retrieve<IPackageRepository>(), proxy, Retrieve<IIntuneClient>(), this);
            var view = Retrieve<IntuneDynamicAssignmentRuleView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public CalteVan.View.DynamicAssignmentListRuleView CreateIntuneDynamicAssignmentSeverityRuleView(List<IntuneADRFilterValue> rules)
        {
            // The severity and classification rules share DynamicAssignmentListRuleView and differ
            // only in the bound view model.
            var viewModel = new DynamicAssignmentSeverityRuleViewModel(rules);
            var view = Retrieve<CalteVan.View.DynamicAssignmentListRuleView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public CalteVan.View.DynamicAssignmentRuleTitleView CreateIntuneDynamicAssignmentTitleRuleView(IntuneDynamicAssignmentFilter filter)
        {
            // The title rule view model takes the filter directly.
            var viewModel = new DynamicAssignmentRuleTitleViewModel(filter);
            var view = Retrieve<CalteVan.View.DynamicAssignmentRuleTitleView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public CalteVan.View.DynamicAssignmentListRuleView CreateIntuneDynamicAssignmentClassificationRuleView(List<IntuneADRFilterValue> values)
        {
            // Same list view as the severity rule, bound to the classification view model.
            var viewModel = new DynamicAssignmentClassificationRuleViewModel(values);
            var view = Retrieve<CalteVan.View.DynamicAssignmentListRuleView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public EvaluateDynamicAssignmentView CreateEvaluateDynamicAssignmentView(Guid tenantId, IntuneDynamicAssignmentRule rule)
        {
            // The evaluation view model uses the package repository to check the rule for the
            // given tenant.
            var viewModel = new EvaluateDynamicAssignmentViewModel(tenantId, rule, Retrieve<IPackageRepository>(), Retrieve<ILoggerFactory>());
            var view = Retrieve<EvaluateDynamicAssignmentView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the scope tag selector view with its ViewModel
        /// </summary>
        /// <param name="selectedTenant">The selected Intune tenant</param>
        /// <param name="target">Target name (e.g., app name)</param>
        /// <param name="intuneAppRoleScopeTagIds">Currently selected scope tag IDs</param>
        public PickerDialogView CreateIntuneScopeView(Tenant selectedTenant, string target, List<string> intuneAppRoleScopeTagIds)
        {
            // The current scope tag ids are passed with the tenant and target; the Intune client
            // is required.
            var viewModel = new IntuneScopeViewModel(selectedTenant, Retrieve<IIntuneClient>(), target, intuneAppRoleScopeTagIds);
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the assignment editor view for configuring individual group assignments
        /// </summary>
        public AssignmentEditorView CreateIntuneAssignmentEditorView(mobileAppAssignmentSettings settings, MobileAppAssignment.installIntent intent, TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime installTimeManagementMethod, string groupName)
        {
            // All four values come from the caller; no container service goes to the constructor.
            var viewModel = new AssignmentEditorViewModel(settings, intent, installTimeManagementMethod, groupName);
            var view = Retrieve<AssignmentEditorView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Intune group member view with its ViewModel for viewing group members.
        /// </summary>
        /// <param name="displayName">The group display name.</param>
        /// <param name="members">The list of group members to display.</param>
        /// <returns>A configured PickerDialogView for displaying group members.</returns>
        public PickerDialogView CreateIntuneGroupMemberViewModel(string displayName, List<AzureDirectoryObject> members)
        {
            // Group members are shown in the shared picker window, built from the display name and
            // member list.
            var viewModel = new IntuneGroupMemberViewModel(displayName, members);
            var view = Retrieve<PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Intune Managed Device view with its ViewModel for showing devices where an application is deployed.
        /// </summary>
        public ManagedDeviceView CreateIntuneManagedDeviceView(Guid tenantId, string applicationName, List<ManagedApp> managedApps = null, bool reload = false, List<TordeNia.ApplicationDiscovery.DeviceAppInstance> prepopulatedData = null)
        {
            // managedApps and prepopulatedData are both optional. The constructor receives them in
            // the order client, apps, prepopulated data, reload, which differs from this method's
            // parameter order.
            var viewModel = new IntuneManagedDeviceViewModel(tenantId, applicationName, Retrieve<IIntuneClient>(), managedApps, prepopulatedData, reload);
            var view = Retrieve<ManagedDeviceView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates an Intune Managed Device view with prepopulated DeviceAppInstances data.
        /// </summary>
        public ManagedDeviceView CreateIntuneManagedDeviceView(Guid tenantId, List<TordeNia.ApplicationDiscovery.DeviceAppInstance> DeviceAppInstances, string applicationName)
        {
            // Forwarding overload: its parameters put the instances before applicationName, and it
            // maps them by name onto prepopulatedData with managedApps null and reload false.
            return CreateIntuneManagedDeviceView(tenantId, applicationName, managedApps: null, reload: false, prepopulatedData: DeviceAppInstances);
        }


        public CalteVan.ViewModel.Intune.IntuneAppOptionsControlViewModel CreateIntuneAppOptionsControlViewModel(CalteVan.Wrapper.Intune.PublishingOptionsWrapper publishingOptionsWrapper, CalteVan.ViewModel.ViewModelBase parentViewModel = null, bool showCertificateSection = true, bool showAppSpecificOptions = true, bool showUpdateSpecificOptions = true)
        {
            
            // Built with new and returned without a view or ownership setup, so no shared services
            // are injected by this method.
            var viewModel = new CalteVan.ViewModel.Intune.IntuneAppOptionsControlViewModel(publishingOptionsWrapper, Retrieve<ICertificateClient>(), this, parentViewModel, Retrieve<IMessageDialogService>());
            // The three visibility flags are set after construction and all default to true.
            viewModel.ShowCertificateSection = showCertificateSection;
            viewModel.ShowAppSpecificOptions = showAppSpecificOptions;
            viewModel.ShowUpdateSpecificOptions = showUpdateSpecificOptions;
            return viewModel;
        }

        /// <summary>
        /// Creates the Intune Options ViewModel with proxy services
        /// </summary>
        public CalteVan.ViewModel.Intune.IntuneOptionsViewModel CreateIntuneOptionsViewModel(CoreSettings settings, Tenant tenant)
        {
            // Returns only the view model with its dependencies. CreateIntuneOptionsView reuses it
            // and adds the window.
            var viewModel = new CalteVan.ViewModel.Intune.IntuneOptionsViewModel(
                settings,
                tenant,
                Retrieve<AlroRex.Services.Interfaces.ILicenseService>(),
                Retrieve<IIntuneClient>(),
                Retrieve<ICertificateClient>(),
                Retrieve<ICoreSettingsService>(),
                Retrieve<IEventAggregator>(),
                this,
                Retrieve<IValidationService>(),
                Retrieve<IMessageDialogService>(),
                Retrieve<ITenantIconClient>(),
                Retrieve<ILoggerFactory>()
                );

            return viewModel;
        }

        /// <summary>
        /// Creates the window that shows one tenant's Intune options (the IntuneOptionsTab with its view model).
        /// OK writes them into the given settings (a new tenant is added to them) and closes it with DialogResult true.
        /// </summary>
        public CalteVan.UIResources.BaseWindow CreateIntuneOptionsView(CoreSettings settings, Tenant tenant, PelbeFen.Enums.FeatureLevel subscriptionLevel)
        {
            // The window is assembled in code: an OK/Cancel row docked to the bottom and the
            // IntuneOptionsTab filling the rest, because a DockPanel gives its last child the
            // remaining space by default.
            var viewModel = CreateIntuneOptionsViewModel(settings, tenant);
            // IsDefault makes Enter trigger OK. IsCancel on the next button makes Escape trigger
            // Cancel, and in a window shown with ShowDialog a cancel button closes it with
            // DialogResult false.
            var ok = new System.Windows.Controls.Button { Content = "OK", IsDefault = true, MinWidth = 80, Margin = new Thickness(4) };
            var cancel = new System.Windows.Controls.Button { Content = "Cancel", IsCancel = true, MinWidth = 80, Margin = new Thickness(4) };
            var buttons = new System.Windows.Controls.StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            buttons.Children.Add(ok);
            buttons.Children.Add(cancel);
            System.Windows.Controls.DockPanel.SetDock(buttons, System.Windows.Controls.Dock.Bottom);
            var panel = new System.Windows.Controls.DockPanel();
            panel.Children.Add(buttons);
            panel.Children.Add(new CalteVan.View.Settings.Tabs.Intune.IntuneOptionsTab());
            // ShowInTaskbar false makes SetupWindowOwnership treat this window as an owned dialog
            // centred on its owner. tenant must not be null, since its OrganizationName becomes
            // the title.
            var view = new CalteVan.UIResources.BaseWindow { Title = tenant.OrganizationName, Content = panel, Width = 640, Height = 560, ShowInTaskbar = false };
            ok.Click += (s, e) =>
            {
                // Settings are written only on OK; Cancel leaves the passed CoreSettings untouched
                // by this method. SetSettings runs before DialogResult is set, so the settings are
                // in place first.
                viewModel.SetSettings(settings);
                viewModel.DialogResult = true;
            };

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        #endregion RegionIntune


        #region WSUS

        public UpdatesModificationWizardView CreateUpdatesModificationWizardView(List<SearchPattern> enabledProducts, bool enableResign)
        {
            // Core settings are read once, when the wizard is created, and passed to its view
            // model. serviceProvider is passed explicitly as null, while registry comes from the
            // container.
            var coreSettings = Retrieve<ICoreSettingsService>().GetCoreSettings();
            var viewModel = new CalteVan.ViewModel.Wsus.UpdatesModificationWizardViewModel(coreSettings, enabledProducts, enableResign, Retrieve<IWsusService>(), this, Retrieve<IProgressService>(), Retrieve<ILoggerFactory>(), Retrieve<IEventAggregator>(), serviceProvider: null, registry: Retrieve<IRegistry>());
            var view = Retrieve<UpdatesModificationWizardView>();
            SetupWindowOwnership(view, viewModel);
            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the update details view with its ViewModel for displaying detailed information about a WSUS update.
        /// </summary>
        /// <param name="update">Update entity populated with metadata and template output</param>
        public UpdateDetailsView CreateUpdateDetailsView(TordeNia.Wsus.WsusUpdateDto update)
        {
            // The update DTO and logger factory are the only inputs.
            var viewModel = new UpdateDetailsViewModel(update, Retrieve<ILoggerFactory>());
            var view = Retrieve<UpdateDetailsView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the unreferenced folders view with its ViewModel for selecting orphaned update folders to remove.
        /// </summary>
        public UnreferencedFoldersView CreateUnreferencedFoldersView()
        {
            // Container-built view and view model for selecting unreferenced folders.
            return CreateViewWithViewModel<UnreferencedFoldersView, UnreferencedFoldersViewModel>();
        }

        /// <summary>
        /// Creates the applicability rules view with its ViewModel for viewing rules from a local package.
        /// </summary>
        public CalteVan.View.ApplicabilityRulesView CreateApplicabilityRulesView(TordeNia.Dtos.PackageDto packageDto)
        {
            // The package DTO is passed as given; no container service is used.
            var viewModel = new CalteVan.ViewModel.ApplicabilityRulesViewModel(packageDto);
            var view = Retrieve<CalteVan.View.ApplicabilityRulesView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        public BulkExtractView CreateWsusExtractUpdateView(List<CalteVan.ViewModel.Wsus.UpdatesModificationWizardViewModel.UpdateItemWrapper> selectedUpdates, IWsusService wsusService)
        {
            var validationService = Retrieve<IValidationService>();
            var progressService = Retrieve<IProgressService>();
            var heartbeatClient = Retrieve<IHeartbeatClient>();
            // Unlike the other extract views, this one receives the WSUS service from the caller
            // instead of resolving it; the other three services are required.
            var viewModel = new WsusExtractUpdateViewModel(wsusService, selectedUpdates, validationService, progressService, heartbeatClient);
            var view = Retrieve<BulkExtractView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }
        #endregion


        #region Certificates 

        /// <summary>
        /// Creates the Certificate Details view with its ViewModel for displaying detailed information about a certificate
        /// </summary>
        /// <param name="certDto">Certificate details DTO</param>
        /// <param name="canValidate">Whether the certificate can be validated</param>
        /// <param name="isWsusCert">Whether this is a WSUS certificate</param>
        public CertificateView CreateCertificateView(CertificateWithValidationDto certDto, bool canValidate = true, bool isWsusCert = false)
        {
            // canValidate and isWsusCert default to true and false and are forwarded with the
            // certificate client.
            var viewModel = new CertificateViewModel(certDto, Retrieve<ICertificateClient>(), canValidate, isWsusCert);
            var view = Retrieve<CertificateView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Certificate Selector view with its ViewModel for selecting an existing certificate
        /// </summary>
        /// <param name="certificates">Collection of certificates to display</param>
        /// <param name="selectedThumbprint">Optional thumbprint of already selected certificate</param>
        /// <param name="selectedStoreName">Optional store name of already selected certificate</param>
        /// <param name="certType">Optional certificate type filter</param>
        public CertificateSelectorView CreateCertificateSelectorView(IEnumerable<Certificate> certificates, string selectedThumbprint = null, string selectedStoreName = null, string certType = null)
        {
            var certClient = Retrieve<ICertificateClient>();
            var viewModel = new CertificateSelectorViewModel(certificates, this, certClient, selectedThumbprint, selectedStoreName, certType);
            // The view takes the view model through its constructor, so this method does not
            // assign DataContext; ownership and service injection still run.
            var view = new CertificateSelectorView(viewModel);

            SetupWindowOwnership(view, viewModel);

            return view;
        }

        /// <summary>
        /// Creates the Certificate Password view with its ViewModel for encrypting PFX files
        /// </summary>
        /// <param name="certificateFilePath">Path to the certificate file to encrypt</param>
        public CertificatePasswordView CreateCertificatePasswordView(string certificateFilePath)
        {
            var certClient = Retrieve<ICertificateClient>();
            // The file path and certificate client go to the view model; the view is resolved from
            // the container.
            var viewModel = new CertificatePasswordViewModel(certificateFilePath, certClient, Retrieve<ILoggerFactory>());
            var view = Retrieve<CertificatePasswordView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the Certificate Options dialog with its ViewModel
        /// </summary>
        public CertificateOptionsView CreateCertificateOptionsView()
        {
            // Container-built view and view model for certificate options.
            return CreateViewWithViewModel<CertificateOptionsView, CertificateOptionsViewModel>();
        }
        #endregion

        #region WebhookListControl

        public WebhookListControlViewModel CreateWebhookListControlViewModel(CalteVan.View.WebhookListControl webhookListControl)
        {
            // Wraps WireViewModel for a webhook control the caller already holds;
            // CreateMainSettingsWindow uses it.
            return WireViewModel<WebhookListControlViewModel>(webhookListControl);
        }

        public WebhookEditorView CreateWebhookEditorView(TordeNia.NotificationWebhook webhook)
        {
            // The factory is passed so the editor can open further dialogs; every service after it
            // is resolved as required.
            var viewModel = new WebhookEditorViewModel(webhook, this, Retrieve<AlroRex.Services.Interfaces.ICoreSettingsService>(), Retrieve<AlroRex.Services.Interfaces.IFeatureManagerService>(), Retrieve<IMessageDialogService>(), Retrieve<AlroRex.UI.Services.IValidationService>());
            var view = Retrieve<WebhookEditorView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }
        #endregion


        #region MessageDialogService

        /// <summary>
        /// Creates the message dialog view with its ViewModel for showing modal message dialogs
        /// </summary>
        public MessageDialogView CreateMessageDialogView(string messageText, string caption, MessageDialogButton button, MessageDialogImage icon, MessageDialogDefaultButton defaultButton = MessageDialogDefaultButton.Button1, string moreInfoUrl = null)
        {
            // Chains to the seven-argument overload with suppressionText null, which fills the
            // expander header and items with null. enableFormattedText keeps its default of false.
            return CreateMessageDialogView(messageText, caption, button, icon, defaultButton, moreInfoUrl, null);
        }

        public MessageDialogView CreateMessageDialogView(string messageText, string caption, MessageDialogButton button, MessageDialogImage icon, MessageDialogDefaultButton defaultButton, string moreInfoUrl, string suppressionText)
        {
            // Intermediate overload: it adds suppression text but passes null for both expander
            // values.
            return CreateMessageDialogView(messageText, caption, button, icon, defaultButton, moreInfoUrl, suppressionText, null, null);
        }

        /// <summary>
        /// Creates the message dialog view with its ViewModel for showing modal message dialogs.
        /// When <paramref name="enableFormattedText"/> is false (the default), the message is shown
        /// as plain text; pass <c>true</c> to enable formatted text.
        /// </summary>
        public MessageDialogView CreateMessageDialogView(string messageText, string caption, MessageDialogButton button, MessageDialogImage icon, MessageDialogDefaultButton defaultButton, string moreInfoUrl, string suppressionText, string expanderHeader, System.Collections.Generic.IReadOnlyList<System.Collections.Generic.KeyValuePair<string, string>> expanderItems, bool enableFormattedText = false)
        {
            // Only the first six values go to the constructor. The rest are set through the
            // initializer, before ownership setup.
            var viewModel = new MessageDialogViewModel(messageText, caption, button, icon, defaultButton, moreInfoUrl)
            {
                SuppressionText = suppressionText,
                ExpanderHeader = expanderHeader,
                ExpanderItems = expanderItems,
                EnableFormattedText = enableFormattedText
            };
            var view = Retrieve<MessageDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates a Yes/No message dialog with custom displayed label strings. The result still maps to Yes / No; only the visible button captions change.
        /// </summary>
        public MessageDialogView CreateCustomButtonMessageDialogView(string messageText, string caption, MessageDialogImage icon, MessageDialogDefaultButton defaultButton, string yesButtonText, string noButtonText)
        {
            // The button set is fixed to YesNo. moreInfoUrl is passed by name as null, so the two
            // caption strings follow it in order.
            var viewModel = new MessageDialogViewModel(messageText, caption, MessageDialogButton.YesNo, icon, defaultButton, moreInfoUrl: null, yesButtonText, noButtonText);
            var view = Retrieve<MessageDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        #endregion


        #region WelcomeDialogView

        /// <summary>
        /// Creates the welcome dialog view with its ViewModel for showing a welcome message after upgrade
        /// </summary>
        public WelcomeDialogView CreateWelcomeDialogView(string versionText, string releaseNotesUrl, string callToActionText = null)
        {
            // callToActionText defaults to null and is forwarded as is.
            var viewModel = new WelcomeDialogViewModel(versionText, releaseNotesUrl, callToActionText);
            var view = Retrieve<WelcomeDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        #endregion


        #region CustomMessageDialogs
        /// <summary>
        /// Creates the input dialog view with its ViewModel for showing text input dialogs
        /// </summary>
        public CalteVan.View.InputDialogView CreateInputDialogView(string title, string prompt, string defaultValue = "", Func<string, string> validationFunc = null)
        {
            // defaultValue defaults to an empty string rather than null; the short overload
            // forwards with no help items.
            return CreateInputDialogView(title, prompt, defaultValue, validationFunc, null);
        }

        /// <summary>
        /// Creates the input dialog view with optional help items for contextual help
        /// </summary>
        /// <param name="title">The title of the dialog window</param>
        /// <param name="prompt">The prompt message shown above the input field</param>
        /// <param name="defaultValue">The default value pre-filled in the input field</param>
        /// <param name="validationFunc">Optional custom validation function</param>
        /// <param name="helpItems">Optional help items for contextual help (pass null for no help indicators)</param>
        public CalteVan.View.InputDialogView CreateInputDialogView(string title, string prompt, string defaultValue, Func<string, string> validationFunc, List<string> helpItems)
        {
            // All five values go to the view model; validationFunc and helpItems may be null.
            var viewModel = new InputDialogViewModel(title, prompt, defaultValue, validationFunc, helpItems);
            var view = Retrieve<CalteVan.View.InputDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the text viewer dialog view with its ViewModel for showing read-only multi-line text
        /// </summary>
        public CalteVan.View.TextViewerDialog CreateTextViewerDialogView(string text, string title)
        {
            // Single-text constructor; the overload below takes a sequence of lines instead.
            var viewModel = new TextViewerDialogViewModel(text, title);
            var view = Retrieve<CalteVan.View.TextViewerDialog>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the text viewer dialog view from a collection of strings
        /// </summary>
        public CalteVan.View.TextViewerDialog CreateTextViewerDialogView(System.Collections.Generic.IEnumerable<string> items, string title)
        {
            // The sequence overload passes the items straight to the view model, which owns how
            // they are joined.
            var viewModel = new TextViewerDialogViewModel(items, title);
            var view = Retrieve<CalteVan.View.TextViewerDialog>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Creates the script viewer dialog view with its ViewModel for showing scripts
        /// </summary>
        public CalteVan.View.ScriptViewerDialog CreateScriptViewerDialogView(string scriptContent, string title)
        {
            // The script content and title are the view model's only inputs.
            var viewModel = new ScriptViewerDialogViewModel(scriptContent, title);
            var view = Retrieve<CalteVan.View.ScriptViewerDialog>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }

        /// <summary>
        /// Factory entry point for opening the destination picker dialog used by the Copy
        /// Products scenario, with a caller-supplied view model.
        /// </summary>
        public CalteVan.View.PickerDialogView CreateCopyProductsDestinationPickerView(CalteVan.ViewModel.Settings.Tabs.CopyProductsDestinationPickerViewModel viewModel)
        {
            // As with the other caller-supplied view models, the method only adds the picker
            // window, ownership and the shared services.
            var view = Retrieve<CalteVan.View.PickerDialogView>();

            SetupWindowOwnership(view, viewModel);

            view.DataContext = viewModel;
            return view;
        }
        #endregion

        #region Feedback

        /// <summary>
        /// Creates and shows the feedback form
        /// </summary>
        /// <param name="feedbackType">The type of feedback</param>
        /// <returns>The created FeedbackView</returns>
        public FeedbackView CreateFeedbackView(string feedbackType)
        {
            // Resolve dependencies from service provider
            var feedbackService = _serviceProvider.GetService<IFeedbackService>() 
                ?? new CalteVan.Services.FeedbackService(Retrieve<ILoggerFactory>());
            // The feedback service falls back to a locally built FeedbackService when none is
            // registered. The core settings and licence services are optional and may reach the
            // view model as null.
            var coreSettingsService = _serviceProvider.GetService<ICoreSettingsService>();
            var licenseService = _serviceProvider.GetService<ILicenseService>();
            
            var viewModel = new CalteVan.ViewModel.FeedbackViewModel(
                feedbackService,
                feedbackType,
                coreSettingsService,
                licenseService,
                loggerFactory: Retrieve<ILoggerFactory>());
            
            // The view is created with new and gets its view model in the initializer, before
            // ownership setup.
            var feedbackView = new FeedbackView
            {
                DataContext = viewModel
            };
            
            SetupWindowOwnership(feedbackView, viewModel);

            // Show returns at once, so the caller gets a window that is already open, unlike the
            // other Create methods.
            feedbackView.Show();// Show non-modal so user can interact with the product while feedback form is open
            return feedbackView;
        }

        #endregion

        #region AdvancedOptions
        /// <summary>
        /// Creates an AdvancedTabViewModel with all necessary service dependencies
        /// </summary>
        /// <param name="advancedOptions">The AdvancedOptions view</param>
        /// <returns>A configured ViewModel assigned to the view's DataContext</returns>
        public AdvancedTabViewModel CreateAdvancedOptionsViewModel(CalteVan.View.AdvancedOptions advancedOptions)
        {
            // Wraps WireViewModel for an AdvancedOptions view the caller already holds.
            return WireViewModel<AdvancedTabViewModel>(advancedOptions);
        }
        #endregion


        #region SyncScheduleView
        public SyncScheduleTabViewModel CreateSyncScheduleViewModel(CalteVan.View.SyncScheduleView syncScheduleView)
        {
            // Same wrapper for the sync schedule view.
            return WireViewModel<SyncScheduleTabViewModel>(syncScheduleView);
        }

        #endregion


        #region Window Ownership Helper

        /// <summary>
        /// Sets up window ownership for proper ShowDialog() behavior.
        /// Determines the owner window and calling window, then configures the view model.
        /// </summary>
        private void SetupWindowOwnership(FrameworkElement view, ViewModelBase viewModel)
        {
            // Set up window ownership for proper ShowDialog() behavior
            if (view is Window window)
            {
                // Starts null and is assigned in every branch below, so inside the Window case the
                // view model always receives a helper.
                WindowInteropHelper newWindowInteropHelper = null;
                // ShowInTaskbar selects the setup. False means an owned dialog centred on its
                // owner; true means an independent window centred on the screen.
                bool newWindowShowsInTaskbar = window.ShowInTaskbar;

                // Priority 1: For WPF windows, use the active WPF window, else the main window
                var ownerWpfWindow =
                    Application.Current?.Windows.OfType<Window>().FirstOrDefault(w => w.IsActive) ??
                    Application.Current?.MainWindow;

                // The active window is preferred over MainWindow, so a dialog opened from another
                // dialog is owned by that dialog. When Application.Current is null, both lookups
                // give null and the Windows Forms path is tried.
                if (ownerWpfWindow != null)
                {
                    if (!newWindowShowsInTaskbar)
                    {
                        // Modal dialog - configure proper ownership for parent-child relationship
                        window.Owner = ownerWpfWindow;
                        window.WindowStartupLocation = WindowStartupLocation.CenterOwner;

                        // The owner is linked both through Window.Owner and through the native
                        // handle on the interop helper; the helper is kept on the view model.
                        newWindowInteropHelper = new WindowInteropHelper(window)
                        {
                            Owner = new WindowInteropHelper(ownerWpfWindow).Handle
                        };
                    }
                    else
                    {
                        // Non-modal dialog - just position it properly
                        window.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                        // An independent window keeps no owner; its helper only wraps the window
                        // itself.
                        newWindowInteropHelper = new WindowInteropHelper(window);
                    }
                }
                // Priority 2: If no WPF window is available, check if this is being called from a Windows Forms context
                else
                {
                    // Form.ActiveForm is this application's active Windows Forms form, or null
                    // when none is active.
                    var ownerForm = System.Windows.Forms.Form.ActiveForm;

                    if (ownerForm != null)
                    {
                        if (!newWindowShowsInTaskbar)
                        {
                            // Modal dialog from Windows Forms - use native Windows Forms parent
                            newWindowInteropHelper = new WindowInteropHelper(window) { Owner = ownerForm.Handle };
                            // A Forms parent can only be linked through its native handle, which
                            // the helper's Owner carries; CenterOwner then centres the window on
                            // that form.
                            window.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                        }
                        else
                        {
                            newWindowInteropHelper = new WindowInteropHelper(window);
                            window.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                        }
                    }
                    else
                    {
                        // With no owner of either kind, the window gets a helper without an owner.
                        newWindowInteropHelper = new WindowInteropHelper(window);

                        // Priority 3: Fallback to screen positioning
                        window.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                    }
                }

                // This check passes in every branch above. A view that is not a Window skips the
                // whole block, and its view model's helper is left as it was.
                if (newWindowInteropHelper != null)
                {
                    viewModel.WindowInteropHelper = newWindowInteropHelper;
                }
            }

            // Inject services (from DI) into the ViewModel
            viewModel.MessageDialogService = Retrieve<IMessageDialogService>();
            // These assignments replace whatever the view model already held, including services
            // its constructor received. Each comes from Retrieve and must be registered.
            viewModel.ValidationService = Retrieve<IValidationService>();
            viewModel.EventAggregator = Retrieve<IEventAggregator>();
            viewModel.ProgressService = Retrieve<IProgressService>();
            // The two usage clients are optional lookups and may be set to null.
            viewModel.UiUsageClient = _serviceProvider.GetService<AlroRex.ConfigApi.Client.Interfaces.IUiUsageClient>();
            viewModel.UsageSessionClient = _serviceProvider.GetService<AlroRex.ConfigApi.Client.Interfaces.IUsageSessionClient>();

            // FeatureUsageKey is read at this point, so it must already be set by the constructor
            // or an initializer to be tracked. Each call of this method calls TrackFeatureUsage
            // again for the same key.
            if (!string.IsNullOrWhiteSpace(viewModel.FeatureUsageKey))
            {
                viewModel.TrackFeatureUsage(viewModel.FeatureUsageKey);
            }

            // Assigned last and resolved as required; whether each view model gets its own source
            // depends on the container registration.
            viewModel.CancellationTokenSource = Retrieve<CancellationTokenSource>();

        }

        #endregion
    }
}
