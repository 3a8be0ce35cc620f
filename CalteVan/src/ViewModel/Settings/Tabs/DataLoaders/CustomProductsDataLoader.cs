/*
 * Loads vendor trees for one custom product type from the cloud, then adds search patterns, Intune
 * product selections and missing-content flags to them before handing them back. LoadVendorsAsync
 * runs the whole sequence in a fixed order: it derives capability settings from the product type
 * given at construction, checks the cloud configuration, checks the live connection, creates the
 * repository if needed, fetches vendors, applies matching, and reconciles content flags. Each load
 * writes the status and connection fields that IsConnected and StatusMessage expose. A null result
 * means the cloud is not configured, there is no connection, the load was canceled or it failed;
 * an empty list means the load worked but found nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
using Capabilities = TordeNia.Product.Capabilities;
namespace CalteVan.ViewModel.Settings.Tabs.DataLoaders
{
    /// <summary>
    /// Data loader for custom products from cloud
    /// </summary>
    public class CustomProductsDataLoader : IProductTreeDataLoader
    {
        /// <summary>
        /// Passed to the vendors repository that LoadVendorsAsync creates lazily; this client is
        /// not called directly anywhere else in the class.
        /// </summary>
        private readonly ISupportedProductsClient _customSupportedProductsClient;
        private readonly ICloudConnectionApiClient _cloudConnectionApiClient;
        private readonly IProductSelectionsClient _productSelectionsClient;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly IProductMatchingService _productMatchingService;
        private readonly IPackageRepository _packageRepository;
        private readonly velveren.Logger.VelverenLogger _logger;
        /// <summary>
        /// Fixed at construction. It chooses the capability settings, the search-pattern lookup and
        /// the Intune selection branch, and it appears in every log line.
        /// </summary>
        private readonly ProductType _productType;
        /// <summary>
        /// Called on every load rather than once, so the current tenant is read each time. The
        /// default returns null, which skips Intune product selections entirely.
        /// </summary>
        private readonly Func<Guid?> _getTenantId;


        // Custom products repository - created on first load
        private ISupportedVendorsRepository _customProductsRepository;

        /// <summary>
        /// Written only once a load reaches the configuration or connection check. A load that
        /// throws or is canceled before then keeps the previous value.
        /// </summary>
        private bool _isConnected;
        /// <summary>
        /// Overwritten at the start of each load and again on every exit path, so it always
        /// describes the most recent attempt.
        /// </summary>
        private string _statusMessage = "Not loaded";

        public CustomProductsDataLoader(
            ISupportedProductsClient customSupportedProductsClient,
            ICloudConnectionApiClient cloudConnectionApiClient,
            IProductSelectionsClient productSelectionsClient,
            ICoreSettingsService coreSettingsService,
            IFeatureManagerService featureManagerService,
            IProductMatchingService productMatchingService,
            IPackageRepository packageRepository,
            ILoggerFactory loggerFactory,
            ProductType productType,
            Func<Guid?> getTenantId = null)
        {
            _customSupportedProductsClient = customSupportedProductsClient ?? throw new ArgumentNullException(nameof(customSupportedProductsClient));
            _cloudConnectionApiClient = cloudConnectionApiClient ?? throw new ArgumentNullException(nameof(cloudConnectionApiClient));
            _productSelectionsClient = productSelectionsClient ?? throw new ArgumentNullException(nameof(productSelectionsClient));
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
            _productMatchingService = productMatchingService ?? throw new ArgumentNullException(nameof(productMatchingService));
            _packageRepository = packageRepository ?? throw new ArgumentNullException(nameof(packageRepository));
            // The logger is named after the runtime type, so a subclass logs under its own name.
            _logger = (loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory))).CreateInstance(GetType().Name);
            _productType = productType;
            // A null getter is replaced by one that returns null, so later code can call it
            // without a null check.
            _getTenantId = getTenantId ?? (() => null);
        }

        /// <summary>
        /// Never propagates exceptions; each failure becomes a null result with a status message.
        /// When the repository returns a null or empty collection, the result is an empty list
        /// rather than null.
        /// </summary>
        public async Task<List<Vendor>> LoadVendorsAsync(ProductType productType, CancellationToken cancellationToken)
        {
            try
            {
                // The capability lookup that follows throws ArgumentException for an unsupported
                // type. That exception is caught by the general handler below, so the load returns
                // null with an "Error loading custom products" status.
                _statusMessage = "Loading custom products...";
                cancellationToken.ThrowIfCancellationRequested();

                // Determine capabilities based on product type
                var (requiredCapability, acceptIntuneInstallOnly) = GetCapabilitySettings(_productType);

                // Check if cloud is configured
                var settings = _coreSettingsService.GetCoreSettings();
                // The configuration is checked before any network call, so an unconfigured cloud
                // costs no round trip.
                if (!settings.IsCloudConfigured())
                {
                    _statusMessage = "Cloud not configured";
                    _isConnected = false;
                    _logger.LogInformation($"Custom products for {_productType} cannot be loaded - cloud not configured");
                    return null;
                }

                // Check if connected
                cancellationToken.ThrowIfCancellationRequested();
                var connection = await _cloudConnectionApiClient.GetConnectionAsync();
                // A null connection object counts as disconnected.
                _isConnected = connection?.Connected ?? false;

                if (!_isConnected)
                {
                    _statusMessage = "No cloud connection";
                    _logger.LogWarning($"Custom products for {_productType} cannot be loaded - not connected to cloud");
                    return null;
                }

                // Load custom products from API with productType filter
                cancellationToken.ThrowIfCancellationRequested();

                // Create repository once
                if (_customProductsRepository == null || _customProductsRepository is EmptySupportedVendorsRepository)
                {
                    // The repository is built once and reused across loads. It is rebuilt only
                    // when the field is null or still holds an EmptySupportedVendorsRepository.
                    _customProductsRepository = new MelviLio.SupportedVendorsRepository(
                        _customSupportedProductsClient,
                        new CustomVendorFactory());
                }

                cancellationToken.ThrowIfCancellationRequested();
                // The type mapping feeds these arguments; for example, IntuneWinGetApp passes
                // Install with acceptIntuneInstallOnly true.
                var vendorCollection = await _customProductsRepository.GetSupportedVendors(requiredCapability, acceptIntuneInstallOnly);

                if (vendorCollection != null && vendorCollection.Count > 0)
                {
                    // The collection is copied into a list, so matching and flag reconciliation
                    // act on the same list that is returned.
                    var vendors = vendorCollection.ToList();

                    // Apply SearchPatterns from cloud
                    cancellationToken.ThrowIfCancellationRequested();
                    var tenantId = _getTenantId();
                    var customSearchPatterns = ProductSettingsHelper.GetSearchPatternsForProductType(settings, _productType, tenantId);

                    // For Intune products, load product selections from Cloud portal
                    IDictionary<string, bool> productSelections = null;
                    // Selections are fetched only for the two Intune custom types, a non-empty
                    // tenant id and a tenant whose authentication is properly configured;
                    // otherwise they stay null. Unlike in the public catalog loader, an exception
                    // here is not caught locally, so it fails the whole load.
                    if (_productType == ProductType.IntuneCustomApp || _productType == ProductType.IntuneWinGetApp)
                    {
                        if (tenantId.HasValue && tenantId.Value != Guid.Empty)
                        {
                            var tenant = settings.IntuneTenants?.FirstOrDefault(candidate => candidate.Id == tenantId.Value);
                            if (tenant?.AuthenticationSettings?.IsProperlyConfigured() == true)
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

                    // Matching runs when there are patterns or when selections are non-null, even
                    // if the dictionary is empty. For example, zero patterns plus zero selections
                    // still runs with an empty pattern list.
                    if ((customSearchPatterns != null && customSearchPatterns.Any()) || productSelections != null)
                    {
                        await _productMatchingService.ApplySearchPatternsToProductsAsync(
                            vendors,
                            customSearchPatterns ?? new List<SearchPattern>(),
                            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowArmSupport),
                            productSelections);

                        // Logs 0 when the pattern list is null, even if selections were applied.
                        _logger.LogInformation($"Applied {customSearchPatterns?.Count ?? 0} custom SearchPatterns to {_productType}");
                    }

                    // Reconcile missing cloud content flag with local failed content status
                    await ApplyMissingCloudContentFlagsAsync(vendors, cancellationToken);

                    // Counts vendors, not products, after flag reconciliation.
                    _statusMessage = $"{vendors.Count} custom vendor(s) found";
                    _logger.LogInformation($"Loaded {vendors.Count} custom vendors for {_productType}");
                    return vendors;
                }

                _statusMessage = "No custom products found";
                _logger.LogInformation($"No custom products found for {_productType}");
                // An empty list, as opposed to null, tells callers the load succeeded with no
                // results.
                return new List<Vendor>();
            }
            catch (OperationCanceledException)
            {
                // Cancellation raised by any check or awaited call, including the one rethrown
                // from flag reconciliation, ends here.
                _statusMessage = "Loading canceled";
                _logger.LogInformation($"Custom products loading for {_productType} was canceled");
                return null;
            }
            catch (Exception ex)
            {
                _statusMessage = $"Error loading custom products: {ex.Message}";
                _logger.LogException($"loading custom products for {_productType}", ex);
                return null;
            }
        }

        /// <summary>
        /// Sets HasMissingCloudContent on each product whose ProductId is in the repository's set.
        /// Products without an id are untouched, and flags are only ever set to true, never
        /// cleared. Errors other than cancellation are logged and swallowed so the vendors are
        /// still returned; cancellation is rethrown to the caller's handler.
        /// </summary>
        private async Task ApplyMissingCloudContentFlagsAsync(List<Vendor> vendors, CancellationToken cancellationToken)
        {
            try
            {
                cancellationToken.ThrowIfCancellationRequested();
                var failedProductIds = await _packageRepository.GetProductIdsWithMissingCloudContent();
                if (failedProductIds == null || failedProductIds.Count == 0)
                {
                    return;
                }

                // A hash set gives constant-time lookups across all products and collapses
                // duplicate ids.
                var failedSet = new HashSet<Guid>(failedProductIds);

                foreach (var product in vendors.SelectMany(v => v.Products))
                {
                    if (product.ProductId.HasValue && failedSet.Contains(product.ProductId.Value))
                    {
                        product.HasMissingCloudContent = true;
                    }
                }
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex)
            {
                _logger.LogException($"reconciling missing cloud content flags for {_productType}", ex);
            }
        }

        /// <summary>
        /// Determines capabilities and install method settings based on product type
        /// </summary>
        private static (Capabilities requiredCapability, bool acceptIntuneInstallOnly) GetCapabilitySettings(ProductType productType)
        {
            // ConfigMgrCustomApp and IntuneCustomApp map to the same settings; only
            // IntuneWinGetApp accepts install-only Intune products, and IntuneCustomUpdate asks
            // for Update.
            switch (productType)
            {
                case ProductType.ConfigMgrCustomApp:
                    return (Capabilities.Install, false);

                case ProductType.IntuneCustomApp:
                    return (Capabilities.Install, false);

                case ProductType.IntuneWinGetApp:
                    return (Capabilities.Install, true);

                case ProductType.IntuneCustomUpdate:
                    return (Capabilities.Update, false);

                default:
                    throw new ArgumentException($"Unsupported custom product type: {productType}", nameof(productType));
            }
        }

        /// <summary>
        /// Reflects the last load that reached a connection check, not a live query.
        /// </summary>
        public bool IsConnected => _isConnected;
        public string StatusMessage => _statusMessage;
    }
}
