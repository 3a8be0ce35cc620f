using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Helpers;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
using TallaLin.Interfaces;
using TordeNia;
using TordeNia.Dtos;
using TordeNia.Intune;
using TordeNia.Licensing;
using Xunit;
using static PelbeFen.Enums;

namespace CalteVan.Tests
{
    /// <summary>
    /// A settings tab's catalog tree: the loader reads the catalog for the tree's product type and
    /// restores the selection saved in that type's own settings list (per tenant for Intune).
    /// </summary>
    public class ProductTreeLoaderTests
    {
        private static readonly Guid VendorId = Guid.NewGuid(), ProductA = Guid.NewGuid(), ProductB = Guid.NewGuid();

        /// <summary>The service's catalog: the same two products for every product type asked for.</summary>
        private sealed class CatalogRepository : IPackageRepository
        {
            public List<ProductType> Asked { get; } = new List<ProductType>();

            public Task<List<Vendor>> GetSupportedProducts(ProductType product)
            {
                Asked.Add(product);
                var vendor = new Vendor(VendorId, "Acme");
                vendor.Products.Add(new Product(ProductA, VendorId, "Acme Viewer", "Acme Viewer*", ""));
                vendor.Products.Add(new Product(ProductB, VendorId, "Acme Editor", "Acme Editor*", ""));
                return Task.FromResult(new List<Vendor> { vendor });
            }

            public Task WaitForSupportedProductsToBeReady(CancellationToken cancellationToken) => Task.CompletedTask;
            public Task<List<Package>> GetPackages(ProductType productType, string environmentId = "") => throw new NotSupportedException();
            public Task<List<SelectiveSyncDisplay>> GetSelectiveSyncProducts() => throw new NotSupportedException();
            public Task<List<Package>> GetPackages(ProductType productType, List<ProductFlags> productFlags, string environmentId = "") => throw new NotSupportedException();
            public Task<List<PackageDto>> GetPackageDtos(ProductType productType, string vendorId = null, string productId = null) => throw new NotSupportedException();
            public Task<Dictionary<Guid, ConfigMgrDuplicateHelper.SupersedenceChainInfo>> GetSupersedenceChains() => throw new NotSupportedException();
            public Task<List<PackageDto>> EvaluateAdr(EvaluateAdrDto evaluateAdr) => throw new NotSupportedException();
            public Task WaitForPackagesToBeReady(CancellationToken cancellationToken) => throw new NotSupportedException();
            public Task<string> GetCustomProductCommandLine(string productId) => throw new NotSupportedException();
            public Task<string> GetWinGetProductCommandLine(string catalogProductId, string categoryId) => throw new NotSupportedException();
            public Task<List<Guid>> GetProductIdsWithMissingCloudContent() => throw new NotSupportedException();
        }

        /// <summary>No cloud connection is configured in these settings, so the portal is never asked.</summary>
        private sealed class NoCloud : ICloudConnectionApiClient, IProductSelectionsClient
        {
            public Task<CloudConnectionDto> CreatePublisherConnectionKeysAsync() => throw new NotSupportedException();
            public Task<PublisherConnection> GetConnectionAsync() => throw new NotSupportedException();
            public Task<PublisherConnection> TryGetConnectionAsync() => throw new NotSupportedException();
            public Task<bool> TestConnectionAsync() => throw new NotSupportedException();
            public Task<int?> GetMigrationDiscoveredCountAsync() => throw new NotSupportedException();
            public Task<IDictionary<string, bool>> GetProductSelectionsAsync(Guid velverenTenantId) => throw new NotSupportedException();
            public Task<IDictionary<string, bool>> TryGetProductSelectionsAsync(Guid velverenTenantId, CancellationToken cancellationToken = default) => throw new NotSupportedException();
        }

        private sealed class NoFeatures : IFeatureManagerService
        {
            public Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement() => Task.FromResult(Enumerable.Empty<FeatureEnablementInfo>());
            public Task<bool> GetFeatureEnablement(FeatureFlags feature) => Task.FromResult(false);
            public IEnumerable<FeatureEnablementInfo> GetCachedFeatureEnablement() => Enumerable.Empty<FeatureEnablementInfo>();
            public Task PreviewFeatures(bool enablePreviewFeatures) => Task.CompletedTask;
            public Task<bool> IsArmSupportLicenseEligible() => Task.FromResult(false);
        }

        private static IEnumerable<Guid?> EnabledIds(List<Vendor> vendors) =>
            vendors.SelectMany(v => v.Products).Where(p => p.Enabled).Select(p => p.ProductId);

        [Fact]
        public void Each_catalog_tree_restores_the_selection_of_its_own_settings_list()
        {
            string folder = Path.Combine(Path.GetTempPath(), "CalteVan.Tests." + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                IRegistry registry = new TallaLin.Implementations.Registry(@"SOFTWARE\CalteVan.Tests");
                var repository = new XmlCoreSettingsRepository(Path.Combine(folder, "Settings.xml"), "test-private-key", "test-salt-value", "0123456789abcdef");
                var settingsService = new CoreSettingsService(repository, new EventAggregator(), SettingsJobTests.Loggers, registry);
                var settings = settingsService.GetCoreSettings();
                settings.InstallableApplications.Add(new SearchPattern(ProductA, VendorId));
                settings.UpdatableApplications.Add(new SearchPattern(ProductB, VendorId));
                var tenant = new Tenant { EnabledApplications = new List<SearchPattern> { new SearchPattern(ProductB, VendorId) } };
                settings.IntuneTenants = new List<Tenant> { tenant };

                var catalog = new CatalogRepository();
                var cloud = new NoCloud();
                PublicCatalogDataLoader Loader(ProductType type, Func<Guid?> tenantId = null) =>
                    new PublicCatalogDataLoader(catalog, cloud, cloud, settingsService, new ProductMatchingService(SettingsJobTests.Loggers),
                        new NoFeatures(), SettingsJobTests.Loggers, type, tenantId);

                // The ConfigMgr Apps tab's catalog tree takes the installable list, the WSUS tab's
                // the updatable list.
                Assert.Equal(new Guid?[] { ProductA }, EnabledIds(Loader(ProductType.ConfigMgrApp).LoadVendorsAsync(ProductType.ConfigMgrApp, CancellationToken.None).GetAwaiter().GetResult()));
                Assert.Equal(new Guid?[] { ProductB }, EnabledIds(Loader(ProductType.WsusUpdate).LoadVendorsAsync(ProductType.WsusUpdate, CancellationToken.None).GetAwaiter().GetResult()));

                // The Intune Apps tab's tree takes the selected tenant's list; with no tenant it
                // restores nothing.
                Assert.Equal(new Guid?[] { ProductB }, EnabledIds(Loader(ProductType.IntuneApp, () => tenant.Id).LoadVendorsAsync(ProductType.IntuneApp, CancellationToken.None).GetAwaiter().GetResult()));
                Assert.Empty(EnabledIds(Loader(ProductType.IntuneApp).LoadVendorsAsync(ProductType.IntuneApp, CancellationToken.None).GetAwaiter().GetResult()));

                Assert.Equal("ConfigMgrApp,WsusUpdate,IntuneApp,IntuneApp", string.Join(",", catalog.Asked));
            }
            finally
            {
                try { Directory.Delete(folder, true); } catch (IOException) { }
            }
        }

        /// <summary>Answers each load with the next of its answers.</summary>
        private sealed class ScriptedLoader : IProductTreeDataLoader
        {
            private readonly Queue<Func<List<Vendor>>> _answers;

            public ScriptedLoader(params Func<List<Vendor>>[] answers) => _answers = new Queue<Func<List<Vendor>>>(answers);

            public Task<List<Vendor>> LoadVendorsAsync(ProductType productType, CancellationToken cancellationToken) => Task.Run(_answers.Dequeue());
            public bool IsConnected => true;
            public string StatusMessage => string.Empty;
        }

        [Fact]
        public void A_reload_that_fails_or_is_cancelled_keeps_the_trees_last_good_vendors()
        {
            string folder = Path.Combine(Path.GetTempPath(), "CalteVan.Tests." + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                var settingsService = new CoreSettingsService(
                    new XmlCoreSettingsRepository(Path.Combine(folder, "Settings.xml"), "test-private-key", "test-salt-value", "0123456789abcdef"),
                    new EventAggregator(), SettingsJobTests.Loggers, new TallaLin.Implementations.Registry(@"SOFTWARE\CalteVan.Tests"));
                var catalog = new List<Vendor> { new Vendor(VendorId, "Acme") };
                var tree = new ProductTreeViewModel(ProductType.IntuneCustomApp, "Custom", "", new AdvancedFilterPaneViewModel(settingsService),
                    new ScriptedLoader(() => catalog, () => throw new OperationCanceledException(), () => throw new IOException("The service is not running.")));

                Assert.Equal(TreeLoadOutcome.Loaded, tree.ReloadVendorsAsync().GetAwaiter().GetResult());
                Assert.Equal(TreeLoadOutcome.Failed, tree.ReloadVendorsAsync().GetAwaiter().GetResult());
                Assert.Same(catalog, tree.Vendors);
                Assert.Equal(TreeLoadOutcome.Failed, tree.ReloadVendorsAsync().GetAwaiter().GetResult());
                Assert.Same(catalog, tree.Vendors);
            }
            finally
            {
                try { Directory.Delete(folder, true); } catch (IOException) { }
            }
        }

        [Fact]
        public void Saving_before_the_custom_and_external_trees_have_loaded_keeps_their_saved_selections()
        {
            void SaveWithNoTreeLoaded(Type tabType, object saved)
            {
                object tab = FormatterServices.GetUninitializedObject(tabType);
                typeof(ProductTreeTabViewModelBase).GetField("_productTreeViewModels", BindingFlags.Instance | BindingFlags.NonPublic)
                    .SetValue(tab, new ObservableCollection<ProductTreeViewModel>());
                foreach (string save in new[] { "SaveCustomProducts", "SaveWinGetProducts" })
                    tabType.GetMethod(save, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(tab, new[] { saved });
            }
            List<SearchPattern> Selection(Guid productId) => new List<SearchPattern> { new SearchPattern(productId, VendorId) };
            IEnumerable<Guid?> Ids(List<SearchPattern> selection) => selection.Select(p => p.ProductId);

            var tenant = new Tenant
            {
                EnabledCustomApplications = Selection(ProductA),
                EnabledWinGetApplications = Selection(ProductB),
                EnabledCustomUpdates = Selection(ProductA),
                EnabledWinGetUpdates = Selection(ProductB)
            };
            tenant.DefaultRightClickOptionsForCustomIntuneApps["Acme"] = new RightClickOptions();
            tenant.DefaultRightClickOptionsForCustomIntuneUpdates["Acme"] = new RightClickOptions();
            var settings = new CoreSettings();
            settings.CustomInstallableApplications.Add(new SearchPattern(ProductA, VendorId));
            settings.WinGetInstallableApplications.Add(new SearchPattern(ProductB, VendorId));
            settings.DefaultRightClickOptionsForCustomSccm["Acme"] = new RightClickOptions();

            SaveWithNoTreeLoaded(typeof(IntuneAppsTabViewModel), tenant);
            SaveWithNoTreeLoaded(typeof(IntuneUpdatesTabViewModel), tenant);
            SaveWithNoTreeLoaded(typeof(ConfigMgrAppsTabViewModel), settings);

            Assert.Equal(new Guid?[] { ProductA }, Ids(tenant.EnabledCustomApplications));
            Assert.Equal(new Guid?[] { ProductB }, Ids(tenant.EnabledWinGetApplications));
            Assert.True(tenant.DefaultRightClickOptionsForCustomIntuneApps.ContainsKey("Acme"));
            Assert.Equal(new Guid?[] { ProductA }, Ids(tenant.EnabledCustomUpdates));
            Assert.Equal(new Guid?[] { ProductB }, Ids(tenant.EnabledWinGetUpdates));
            Assert.True(tenant.DefaultRightClickOptionsForCustomIntuneUpdates.ContainsKey("Acme"));
            Assert.Equal(new Guid?[] { ProductA }, Ids(settings.CustomInstallableApplications));
            Assert.Equal(new Guid?[] { ProductB }, Ids(settings.WinGetInstallableApplications));
            Assert.True(settings.DefaultRightClickOptionsForCustomSccm.ContainsKey("Acme"));
        }
    }
}
