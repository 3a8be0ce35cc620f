/*
 * Builds the three kinds of product tree data loaders from one set of injected services, so
 * callers only supply a product type and an optional tenant-ID callback. The constructor captures
 * every dependency once. Each Create method then returns a new loader instance that receives the
 * subset of those dependencies it needs. Because every call produces a fresh object, per-loader
 * state such as a connection flag, status text or cached repository is not shared between the
 * loaders returned here.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using System;

namespace CalteVan.ViewModel.Settings.Tabs.DataLoaders
{
    /// <summary>
    /// Factory for creating product tree data loaders.
    /// </summary>
    public class DataLoaderFactory
    {
        /// <summary>
        /// Held for the factory's lifetime and passed by reference into every loader it creates, so
        /// all loaders built by one factory share the same service instances.
        /// </summary>
        private readonly IPackageRepository _packageRepository;
        private readonly ISupportedProductsClient _customSupportedProductsClient;
        private readonly ICloudConnectionApiClient _cloudConnectionApiClient;
        private readonly IProductSelectionsClient _productSelectionsClient;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly IProductMatchingService _productMatchingService;
        private readonly ILoggerFactory _loggerFactory;

        /// <summary>
        /// Rejects any null dependency up front with ArgumentNullException, so the Create methods
        /// never hand a null service to a loader's constructor.
        /// </summary>
        public DataLoaderFactory(
            IPackageRepository packageRepository,
            ISupportedProductsClient customSupportedProductsClient,
            ICloudConnectionApiClient cloudConnectionApiClient,
            IProductSelectionsClient productSelectionsClient,
            ICoreSettingsService coreSettingsService,
            IFeatureManagerService featureManagerService,
            IProductMatchingService productMatchingService,
            ILoggerFactory loggerFactory)
        {
            _packageRepository = packageRepository ?? throw new ArgumentNullException(nameof(packageRepository));
            _customSupportedProductsClient = customSupportedProductsClient ?? throw new ArgumentNullException(nameof(customSupportedProductsClient));
            _cloudConnectionApiClient = cloudConnectionApiClient ?? throw new ArgumentNullException(nameof(cloudConnectionApiClient));
            _productSelectionsClient = productSelectionsClient ?? throw new ArgumentNullException(nameof(productSelectionsClient));
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
            _productMatchingService = productMatchingService ?? throw new ArgumentNullException(nameof(productMatchingService));
            _loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        }

        /// <summary>
        /// Creates a data loader for public catalog (CSV-based) products.
        /// </summary>
        public IProductTreeDataLoader CreatePublicCatalogLoader(ProductType productType, Func<Guid?> getTenantId = null)
        {
            // Only this loader and the custom products loader receive the package repository. The
            // argument order differs from one loader constructor to the next, so keep each call
            // matched to its constructor when adding a dependency.
            return new PublicCatalogDataLoader(_packageRepository, _cloudConnectionApiClient, _productSelectionsClient, _coreSettingsService, _productMatchingService, _featureManagerService, _loggerFactory, productType, getTenantId);
        }

        /// <summary>
        /// Creates a data loader for custom Intune products.
        /// </summary>
        public IProductTreeDataLoader CreateCustomProductsLoader(ProductType productType, Func<Guid?> getTenantId = null)
        {
            // Shares the supported-products client with the WinGet loader, and getTenantId is
            // forwarded unchanged, including when it is null.
            return new CustomProductsDataLoader(_customSupportedProductsClient, _cloudConnectionApiClient, _productSelectionsClient, _coreSettingsService, _featureManagerService, _productMatchingService, _packageRepository, _loggerFactory, productType, getTenantId);
        }

        /// <summary>
        /// Creates a data loader for external apps (WinGet) products.
        /// </summary>
        public IProductTreeDataLoader CreateWinGetProductsLoader(ProductType productType, Func<Guid?> getTenantId = null)
        {
            // Gets no package repository. A null getTenantId is passed straight through, and the
            // WinGet loader replaces it with a callback returning null, which turns off per-tenant
            // selections.
            return new WingetProductsDataLoader(_customSupportedProductsClient, _cloudConnectionApiClient, _productSelectionsClient, _coreSettingsService, _featureManagerService, _productMatchingService, _loggerFactory, productType, getTenantId);
        }
    }
}
