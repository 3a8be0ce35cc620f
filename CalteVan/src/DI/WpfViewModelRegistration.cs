/*
 * Adds the product-tree, settings, migration, ConfigMgr, WSUS, Intune and SaaS view models to an
 * IServiceCollection, so their constructors receive dependencies from the container. Only
 * registrations happen here. Nothing is built until a type is resolved, and the container then
 * supplies its constructor parameters. Every view model is transient, so each resolution yields a
 * new object. The single filter-pane factory is a singleton, shared for the provider's lifetime.
 */
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Factories.Interfaces;
using CalteVan.View.ConfigMgr;
using CalteVan.View.ConfigurationWizard;
using CalteVan.View.Migration;
using CalteVan.View.Settings;
using CalteVan.View.Wsus;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.ViewModel.Migration;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
using CalteVan.ViewModel.Wsus;

namespace CalteVan.DI
{
    /// <summary>
    /// Extension methods for registering WPF ViewModels with dependency injection
    /// </summary>
    public static class WpfViewModelRegistration
    {
        /// <summary>
        /// Registers WPF ViewModels and UI services that have been refactored to use constructor injection
        /// </summary>
        /// <param name="services">The service collection</param>
        /// <returns>The service collection for chaining</returns>
        public static IServiceCollection RegisterWpfViewModels(this IServiceCollection services)
        {
            // Product Tree ViewModels
            services.AddSingleton<IFactory<AdvancedFilterPaneViewModel>, AdvancedFilterPaneViewModelFactory>();
            // Transient, so each resolution yields a separate pane view model, while the factory
            // registered above is created once on first request and reused by every consumer.
            services.AddTransient<AdvancedFilterPaneViewModel>();

            // ViewModels - register with dependencies resolved via constructor injection
            services.AddTransient<DataLoaderFactory>();
            // Registered again further down with the same transient lifetime. GetService takes the
            // last registration and IEnumerable resolution yields two entries, but each call still
            // builds one new instance.
            services.AddTransient<ViewModel.Certificates.CertificateOptionsViewModel>();
            services.AddTransient<WsusOptionsViewModel>();
            services.AddTransient<BaseInstallOptionsViewModel>();
            services.AddTransient<SmsProviderConnectionViewModel>();
            services.AddTransient<ConfigMgrAppManagerViewModel>();
            services.AddTransient<DuplicateResolutionViewModel>();
            services.AddTransient<ViewModel.Intune.TenantMismatchChecker.TenantMismatchCheckerViewModel>();
            services.AddTransient<UnreferencedFoldersViewModel>();
            services.AddTransient<ViewModel.Certificates.CertificateOptionsViewModel>();
            // Each tab view model is built independently per resolution, so two tabs share no
            // state unless they receive a common singleton dependency.
            services.AddTransient<GeneralTabViewModel>();
            services.AddTransient<LicenseInformationViewModel>();
            services.AddTransient<LoggingViewModel>();
            services.AddTransient<LatestInformationViewModel>();
            services.AddTransient<WsusUpdatesTabViewModel>();
            services.AddTransient<ConfigMgrAppsTabViewModel>();
            services.AddTransient<IntuneAppsTabViewModel>();
            services.AddTransient<IntuneUpdatesTabViewModel>();
            services.AddTransient<SmtpSettingsViewModel>();
            services.AddTransient<SyncScheduleTabViewModel>();
            services.AddTransient<ViewModel.SaaS.ManageConnectionViewModel>();
            services.AddTransient<ViewModel.SaaS.CompanySelectionViewModel>();
            services.AddTransient<MigrationViewModel>();
            services.AddTransient<AdvancedTabViewModel>();
            services.AddTransient<AboutTabViewModel>();
            services.AddTransient<ViewModel.ServiceStatus.ServiceStatusViewModel>();
            services.AddTransient<MainSettingsWindowViewModel>();
            services.AddTransient<WebhookListControlViewModel>();

            // Returns the same collection it was given, so registration calls can be chained.
            return services;
        }
    }
}
