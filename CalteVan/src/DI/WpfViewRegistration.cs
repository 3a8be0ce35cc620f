/*
 * Registers the WPF windows, dialogs and tab views, plus the UI services they depend on, with the
 * dependency-injection container. The theme, dialog, validation, session-state and progress
 * services are singletons: one instance is created on first request and reused until the provider
 * is disposed. Windows, dialogs, and the product-tree context-menu factory and service are
 * transient, so each resolution gives a fresh object. Nothing is constructed here. Registration
 * order matters only where a type is added more than once, because single resolution takes the
 * last registration.
 */
using Microsoft.Extensions.DependencyInjection;
using AlroRex.UI.Services;
using CalteVan.Services;
using CalteVan.Services.Interfaces;
using CalteVan.Services.Validation;
using CalteVan.View;
using CalteVan.View.ConfigMgr;
using CalteVan.View.ConfigurationWizard;
using CalteVan.View.Intune;
using CalteVan.View.Intune.AssignmentManager;
using CalteVan.View.Migration;
using CalteVan.View.Settings;
using CalteVan.View.Settings.Advanced;
using CalteVan.View.Settings.General;
using CalteVan.View.Settings.Tabs;
using CalteVan.View.Wsus;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.ViewModel.Migration;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.ViewModel.Wsus;
using System;
using System.IO.Packaging;

namespace CalteVan.DI
{
    /// <summary>
    /// Extension methods for registering WPF Views with dependency injection
    /// </summary>
    public static class WpfViewRegistration
    {
        /// <summary>
        /// Registers WPF Views and Forms that have been refactored to use constructor injection
        /// </summary>
        /// <param name="services">The service collection</param>
        /// <returns>The service collection for chaining</returns>
        public static IServiceCollection RegisterWpfViews(this IServiceCollection services)
        {
            // Singletons in this group are built lazily on first resolution. Any transient they
            // take through their constructor is created once with them and kept for their whole
            // lifetime.
            services.AddSingleton<ISubFormFactory, SubFormFactory>();
            services.AddSingleton<IWpfBootstrapper, WpfBootstrapper>();
            services.AddSingleton<IThemeService, ThemeService>();
            // Because this is a singleton, one view-preference instance serves every consumer for
            // the life of the provider.
            services.AddSingleton<IViewPreferenceService, ViewPreferenceService>();
            
            // UI Services
            services.AddSingleton<IMessageDialogService, View.Services.MessageDialogService>();
            services.AddSingleton<IValidationService, ValidationService>();
            services.AddSingleton<IServiceAvailabilityChecker, ServiceAvailabilityChecker>();
            // Singleton, so every view or view model that receives this service sees the same
            // session state.
            services.AddSingleton<Services.Interfaces.IUiSessionStateService, UiSessionStateService>();
            
            // Transient: each consumer gets its own context-menu factory and service. The
            // exception is a singleton consumer, which holds one instance for good.
            services.AddTransient<IProductTreeContextMenuFactory, ProductTreeContextMenuFactory>();
            services.AddTransient<IProductTreeContextMenuService, ProductTreeContextMenuService>();

            // Views - new instances for each resolution to avoid singleton window reuse
            services.AddTransient<MainSettingsWindow>();
            // For types deriving from WPF Window, a closed instance cannot be shown again, so a
            // new one has to be resolved for every showing.
            services.AddTransient<SettingsConflictView>();
            services.AddTransient<RunSyncPickerView>();
            services.AddTransient<AdvancedOptions>();
            services.AddTransient<SyncScheduleView>();
            services.AddTransient<SmtpSettingsView>();
            services.AddTransient<MigrationView>();
            services.AddTransient<CalteVan.View.SaaS.CloudView>();
            services.AddTransient<CalteVan.View.SaaS.ManageConnectionView>();
            services.AddTransient<ConfigApiExternalAccessWindow>();
            services.AddTransient<AdditionalContentInventoryWindow>();
            services.AddTransient<LicenseKeyWindow>();
            services.AddTransient<RemoteServiceConnectionWindow>();
            services.AddTransient<AboutTabView>();
            services.AddTransient<IntuneAppsTab>();
            // IntuneAppsTabViewModel is also added by RegisterWpfViewModels. Both registrations
            // are transient, so whichever runs last wins for single resolution with no change in
            // behaviour, while IEnumerable resolution returns one instance per registration.
            services.AddTransient<IntuneAppsTabViewModel>();
            services.AddTransient<SmsProviderConnectionView>();
            services.AddTransient<ConsoleFolderBrowserView>();
            services.AddTransient<ManageSccmContentDistributionView>();
            services.AddTransient<ConfigMgrAppManagerView>();
            services.AddTransient<DuplicateResolutionView>();
            services.AddTransient<ConfigMgrAppRetentionOptionsView>();
            services.AddTransient<AppUserExperience>();
            services.AddTransient<ConfigMgrCategorySelectorView>();
            services.AddTransient<ManagedDeviceView>();
            services.AddTransient<BulkExtractView>();
            services.AddTransient<IntuneAppOptionsView>();
            services.AddTransient<EntraIDGroupSelectorView>();
            services.AddTransient<ManageAssignmentsView>();
            services.AddTransient<IntuneDynamicAssignmentView>();
            services.AddTransient<IntuneDynamicAssignmentRuleView>();
            services.AddTransient<DynamicAssignmentListRuleView>();
            services.AddTransient<DynamicAssignmentRuleTitleView>();
            services.AddTransient<EvaluateDynamicAssignmentView>();
            services.AddTransient<AssignmentEditorView>();
            services.AddTransient<IntuneAppManagerView>();
            services.AddTransient<IntuneRoleValidation>();
            services.AddTransient<TenantMismatchCheckerView>();
            services.AddTransient<IntuneReportDashboardView>();
            services.AddTransient<CustomAppPropertiesView>();
            services.AddTransient<UpdatesModificationWizardView>();
            services.AddTransient<UpdateDetailsView>();
            services.AddTransient<UnreferencedFoldersView>();
            services.AddTransient<ApplicabilityRulesView>();
            services.AddTransient<View.Certificates.CertificateView>();
            services.AddTransient<View.Certificates.CertificatePasswordView>();
            services.AddTransient<View.Certificates.CertificateOptionsView>();
            services.AddTransient<WebhookEditorView>();
            services.AddTransient<WebhookListControl>();
            services.AddTransient<CveImportWizardView>();
            services.AddTransient<SdpDetailsView>();
            
            // FilterEditor Dialogs - transient for proper dispose pattern
            services.AddTransient<PickerDialogView>();
            // Filter-editor dialogs are resolved anew for each use. If a resolved instance
            // implements IDisposable and comes from the root provider, the container keeps a
            // reference to it until that provider is disposed.
            services.AddTransient<InformationDialogView>();
            services.AddTransient<FilterEditorView>();
            
            // Additional Views - transient for proper dispose pattern
            services.AddTransient<ReturnCodeView>();
            services.AddTransient<ManageLoggingOptionsView>();
            services.AddTransient<AdditionalCommandLineView>();
            services.AddTransient<ManageMstFileView>();
            services.AddTransient<ProductPauseView>();
            services.AddTransient<ManageScriptsView>();
            services.AddTransient<ConfigurationDeletionImpactView>();
            
            // ConflictingProcess Views - transient for proper dispose pattern
            services.AddTransient<View.ConflictingProcess.ConflictingProcessOptionsView>();
            // Each conflicting-process view is a separate object per resolution, so no two callers
            // share one.
            services.AddTransient<View.ConflictingProcess.ConflictingProcessLanguagesView>();
            services.AddTransient<View.ConflictingProcess.ConflictingProcessGlobalSettingsView>();
            services.AddTransient<View.ConflictingProcess.NotificationPreviewView>();

            // Dialog services - transient registration for testability
            services.AddTransient<View.TextViewerDialog>();
            // Dialog views are registered as concrete classes with no interface, so consumers
            // depend on the class itself.
            services.AddTransient<View.ScriptViewerDialog>();
            services.AddTransient<View.MessageDialogView>();
            services.AddTransient<View.WelcomeDialogView>();
            services.AddTransient<View.InputDialogView>();

            // Progress service - singleton to track form and update progress bar
            services.AddSingleton<IProgressService, ProgressService>();

            // ConfigurationWizard Views - transient for proper dispose pattern
            services.AddTransient<ConfigurationWizardView>();
            // Repeats the transient registration of ConfigurationDeletionImpactView made earlier.
            // Single resolution behaves the same, but IEnumerable resolution of this type yields
            // two instances.
            services.AddTransient<ConfigurationDeletionImpactView>();
            
            // Returns the collection passed in so further registrations can be chained.
            return services;
        }
    }
}
