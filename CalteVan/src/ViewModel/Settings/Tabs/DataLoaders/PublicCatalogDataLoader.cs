/*
 * Loads public catalog vendors for one product type from the package repository once it reports
 * ready, then optionally applies search patterns and Intune product selections. The cloud is not
 * required here: it is consulted only to fetch selections, and failures on that path are logged
 * while the load continues. Cancellation or any other error yields null; otherwise the
 * repository's result is returned as is, which may be null or empty. IsConnected and StatusMessage
 * are constants that do not depend on any load.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Helpers;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
namespace CalteVan.ViewModel.Settings.Tabs.DataLoaders
{
    /// <summary>
    /// Data loader for public catalog products 
    /// </summary>
    public class PublicCatalogDataLoader : IProductTreeDataLoader
    {
        private readonly IPackageRepository _repository;
        private readonly ICloudConnectionApiClient _cloudConnectionApiClient;
        private readonly IProductSelectionsClient _productSelectionsClient;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IProductMatchingService _productMatchingService;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly velveren.Logger.VelverenLogger _logger;
        private readonly ProductType _productType;
        /// <summary>
        /// Read on each load, and returns null by default, which skips product selections.
        /// </summary>
        private readonly Func<Guid?> _getTenantId;

        public PublicCatalogDataLoader(
            IPackageRepository repository,
            ICloudConnectionApiClient cloudConnectionApiClient,
            IProductSelectionsClient productSelectionsClient,
            ICoreSettingsService coreSettingsService,
            IProductMatchingService productMatchingService,
            IFeatureManagerService featureManagerService,
            ILoggerFactory loggerFactory,
            ProductType productType,
            Func<Guid?> getTenantId = null)
        {
            _repository = repository ?? throw new ArgumentNullException(nameof(repository));
            _cloudConnectionApiClient = cloudConnectionApiClient ?? throw new ArgumentNullException(nameof(cloudConnectionApiClient));
            _productSelectionsClient = productSelectionsClient ?? throw new ArgumentNullException(nameof(productSelectionsClient));
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _productMatchingService = productMatchingService ?? throw new ArgumentNullException(nameof(productMatchingService));
            _featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
            _logger = (loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory))).CreateInstance(GetType().Name);
            _productType = productType;
            // A null getter is replaced by one that returns null so the load can call it without a
            // check.
            _getTenantId = getTenantId ?? (() => null);
        }

        /// <summary>
        /// Reads the product type given at construction. Errors and cancellation are turned into
        /// null instead of being thrown.
        /// </summary>
        public async Task<List<Vendor>> LoadVendorsAsync(ProductType productType, CancellationToken cancellationToken)
        {
            try
            {
                // Wait for supported products to be loaded
                await _repository.WaitForSupportedProductsToBeReady(cancellationToken);
                // Checks for cancellation again in case it happened while the wait was finishing.
                cancellationToken.ThrowIfCancellationRequested();

                // Get the supported products for this product type
                var vendors = await _repository.GetSupportedProducts(_productType);

                // Patterns and selections are applied only to a non-empty result; a null or empty
                // result is returned unchanged.
                if (vendors != null && vendors.Any())
                {
                    // Apply SearchPatterns if available
                    cancellationToken.ThrowIfCancellationRequested();
                    var coreSettings = _coreSettingsService.GetCoreSettings();
                    var tenantId = _getTenantId();
                    var searchPatterns = ProductSettingsHelper.GetSearchPatternsForProductType(coreSettings, _productType, tenantId);

                    // For Intune products, load product selections from Cloud portal
                    IDictionary<string, bool> productSelections = null;
                    // The Intune types differ from the custom loader's: here they are IntuneApp
                    // and IntuneWinGetApp.
                    if (_productType == ProductType.IntuneApp || _productType == ProductType.IntuneWinGetApp)
                    {
                        // Cloud configuration is checked only for selections, and a missing or
                        // empty tenant id skips them.
                        if (coreSettings.IsCloudConfigured() && tenantId.HasValue && tenantId.Value != Guid.Empty)
                        {
                            try
                            {
                                var tenant = coreSettings.IntuneTenants?.FirstOrDefault(candidate => candidate.Id == tenantId.Value);
                                if (tenant?.AuthenticationSettings?.IsProperlyConfigured() == true)
                                {
                                    // The connection is queried only on this path, so loads
                                    // without selections make no connection call.
                                    var connection = await _cloudConnectionApiClient.GetConnectionAsync();
                                    if (connection?.Connected == true)
                                    {
                                        cancellationToken.ThrowIfCancellationRequested();
                                        productSelections = await _productSelectionsClient.TryGetProductSelectionsAsync(tenantId.Value, cancellationToken);
                                        if (productSelections != null)
                                        {
                                            _logger.LogInformation($"Loaded {productSelections.Count} product selections from Cloud portal for tenant: {tenant.AuthenticationSettings.FriendlyName}");
                                        }
                                    }
                                }
                            }
                            catch (OperationCanceledException)
                            {
                                // Cancellation is rethrown so the outer handler returns null for
                                // the whole load.
                                throw;
                            }
                            catch (Exception ex)
                            {
                                // Any other failure leaves the selections null, and patterns may
                                // still be applied below.
                                _logger.LogWarning($"Failed to load product selections from Cloud portal for {_productType}: {ex.Message}");
                            }
                        }
                    }

                    // Matching runs when there are patterns or non-null selections; an empty
                    // selections dictionary still triggers it.
                    if ((searchPatterns != null && searchPatterns.Any()) || productSelections != null)
                    {
                        await _productMatchingService.ApplySearchPatternsToProductsAsync(
                            vendors,
                            searchPatterns ?? new List<SearchPattern>(),
                            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowArmSupport),
                            productSelections);

                        _logger.LogInformation($"Applied {searchPatterns?.Count ?? 0} SearchPatterns to {_productType}");
                    }
                }

                // Returns the same collection that was passed to the matching service.
                return vendors;
            }
            catch (OperationCanceledException)
            {
                _logger.LogInformation($"Public catalog loading for {_productType} was canceled");
                return null;
            }
            catch (Exception ex)
            {
                _logger.LogException($"loading public catalog for {_productType}", ex);
                return null;
            }
        }

        /// <summary>
        /// Always reports connected, whatever the cloud state.
        /// </summary>
        public bool IsConnected => true;

        /// <summary>
        /// A fixed message that does not reflect the outcome of the last load.
        /// </summary>
        public string StatusMessage => "Public catalog ready";
    }
}
