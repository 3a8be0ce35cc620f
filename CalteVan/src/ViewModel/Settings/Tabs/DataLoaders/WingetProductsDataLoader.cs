/*
 * Loads WinGet vendor data for one product type and optionally narrows it by search patterns and
 * per-tenant product selections. LoadVendorsAsync runs a fixed chain: it maps the product type to
 * a capability filter, requires cloud configuration and a live cloud connection, builds the vendor
 * repository lazily, fetches vendors, and then resolves the tenant and applies matching. The cloud
 * checks, cancellation and any exception each end in null, while a fetch that finds nothing yields
 * an empty list. IsConnected and StatusMessage expose the outcome of the most recent call through
 * fields that the call writes.
 */
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Utilities;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using static TordeNia.Product;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace CalteVan.ViewModel.Settings.Tabs.DataLoaders
{
    /// <summary>
    /// Data loader for WinGet (external apps) product data.
    /// Supports per-tenant product selection filtering.
    /// </summary>
    public class WingetProductsDataLoader : IProductTreeDataLoader
    {
        private readonly ISupportedProductsClient _supportedProductsClient;
        private readonly ICloudConnectionApiClient _cloudConnectionApiClient;
        private readonly IProductSelectionsClient _productSelectionsClient;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly IProductMatchingService _productMatchingService;
        private readonly velveren.Logger.VelverenLogger _logger;
        private readonly ProductType _productType;
        private readonly Func<Guid?> _getTenantId;
        /// <summary>
        /// Created on the first load that gets past the connection check and reused on later calls;
        /// it is rebuilt only while it is null or an EmptySupportedVendorsRepository.
        /// </summary>
        private ISupportedVendorsRepository _winGetProductsRepository;
        /// <summary>
        /// Stays false until a load reaches the connection check, and a cancellation or error after
        /// that point leaves the last value in place.
        /// </summary>
        private bool _isConnected;
        private string _statusMessage = "Not loaded";

        public WingetProductsDataLoader(
            ISupportedProductsClient supportedProductsClient,
            ICloudConnectionApiClient cloudConnectionApiClient,
            IProductSelectionsClient productSelectionsClient,
            ICoreSettingsService coreSettingsService,
            IFeatureManagerService featureManagerService,
            IProductMatchingService productMatchingService,
            ILoggerFactory loggerFactory,
            ProductType productType,
            Func<Guid?> getTenantId = null)
        {
            _supportedProductsClient = supportedProductsClient ?? throw new ArgumentNullException(nameof(supportedProductsClient));
            _cloudConnectionApiClient = cloudConnectionApiClient ?? throw new ArgumentNullException(nameof(cloudConnectionApiClient));
            _productSelectionsClient = productSelectionsClient ?? throw new ArgumentNullException(nameof(productSelectionsClient));
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
            _productMatchingService = productMatchingService ?? throw new ArgumentNullException(nameof(productMatchingService));
            // The logger category comes from GetType().Name, the runtime class name.
            _logger = (loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory))).CreateInstance(GetType().Name);
            _productType = productType;
            // Substituting a callback that returns null means tenantId never has a value later, so
            // no per-tenant selections are fetched and only search patterns can filter.
            _getTenantId = getTenantId ?? (() => null);
        }

        /// <inheritdoc />
        public async Task<List<Vendor>> LoadVendorsAsync(ProductType productType, CancellationToken cancellationToken)
        {
            try
            {
                // Set before any check so that StatusMessage shows progress during the load; every
                // exit path below overwrites it.
                _statusMessage = "Loading external apps...";
                // Cancellation checks sit between the steps. The OperationCanceledException they
                // throw is caught below and turned into a null result with the status "Loading
                // canceled".
                cancellationToken.ThrowIfCancellationRequested();

                // Determine capability and install filter based on product type.
                var (requiredCapability, acceptIntuneInstallOnly) = GetCapabilitySettings(_productType);

                // WinGet is managed by the cloud portal. If cloud is not configured or not connected,
                // do not display WinGet (External Apps) products.
                var settings = _coreSettingsService.GetCoreSettings();
                if (!settings.IsCloudConfigured())
                {
                    _statusMessage = "Cloud not configured";
                    _isConnected = false;
                    _logger.LogInformation($"External apps for {_productType} cannot be loaded - cloud not configured");
                    // Returning null rather than an empty list keeps this case distinguishable
                    // from a successful load that found no vendors.
                    return null;
                }

                cancellationToken.ThrowIfCancellationRequested();
                var connection = await _cloudConnectionApiClient.GetConnectionAsync();
                // A null connection object counts as disconnected.
                _isConnected = connection?.Connected ?? false;
                if (!_isConnected)
                {
                    _statusMessage = "No cloud connection";
                    _logger.LogWarning($"External apps for {_productType} cannot be loaded - not connected to cloud");
                    return null;
                }

                cancellationToken.ThrowIfCancellationRequested();

                // Create repository if needed
                if (_winGetProductsRepository == null ||
                    _winGetProductsRepository is EmptySupportedVendorsRepository)
                {
                    _winGetProductsRepository = new MelviLio.SupportedVendorsRepository(
                        _supportedProductsClient,
                        new WinGetVendorFactory());
                }

                cancellationToken.ThrowIfCancellationRequested();

                // Fetch WinGet vendors using the SupportedVendorsRepository.
                var vendorCollection = await _winGetProductsRepository.GetSupportedVendors(
                    capability: requiredCapability,
                    acceptIntuneInstallonly: acceptIntuneInstallOnly);

                // The comparison goes through null propagation: a null collection gives null > 0,
                // which is false, so both a null and an empty collection fall to the else branch
                // and return an empty list.
                if (vendorCollection?.Count > 0)
                {
                    var vendors = vendorCollection.ToList();
                    cancellationToken.ThrowIfCancellationRequested();

                    // Resolve the tenant ID for per-tenant product selections.
                    var tenantId = _getTenantId();

                    // Apply SearchPatterns if configured for this product type.
                    var winGetSearchPatterns = ProductSettingsHelper.GetSearchPatternsForProductType(
                        settings,
                        _productType,
                        tenantId);

                    // Fetch per-tenant product selections from the API (if applicable).
                    IDictionary<string, bool> productSelections = null;
                    // ConfigMgrWinGetApp never uses per-tenant selections; only search
                    // patterns can filter it.
                    if (_productType == ProductType.IntuneWinGetApp ||
                        _productType == ProductType.IntuneWinGetUpdate)
                    {
                        // Per-tenant selections are only relevant for the tenant-targeted types.
                        if (tenantId.HasValue && tenantId.Value != Guid.Empty)
                        {
                            // A null tenant list, or an ID that matches no tenant, leaves tenant
                            // null, and the selection fetch is skipped.
                            var tenant = settings.IntuneTenants?.FirstOrDefault(
                                candidate => candidate.Id == tenantId.Value);

                            // Compared with == true because the null-conditional chain yields
                            // bool?, and null counts as not configured.
                            if (tenant?.AuthenticationSettings?.IsProperlyConfigured() == true)
                            {
                                cancellationToken.ThrowIfCancellationRequested();
                                productSelections = await _productSelectionsClient.TryGetProductSelectionsAsync(
                                    tenantId.Value, cancellationToken);

                                // A null result leaves productSelections null, so only search
                                // patterns can still trigger matching below.
                                if (productSelections != null)
                                {
                                    _logger.LogInformation(
                                        $"Loaded {productSelections.Count} product selections from Cloud portal for tenant: {tenant.AuthenticationSettings.FriendlyName}");
                                }
                            }
                        }
                    }

                    // Matching runs when there is at least one pattern or when a selection
                    // dictionary was returned, even an empty one. For example, no patterns plus a
                    // non-null selections dictionary still calls the service, passing a null or
                    // empty pattern list.
                    if ((winGetSearchPatterns != null && winGetSearchPatterns.Any()) ||
                        productSelections != null)
                    {
                        await _productMatchingService.ApplySearchPatternsToProductsAsync(
                            vendors,
                            winGetSearchPatterns,
                            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowArmSupport),
                            productSelections);

                        // Patterns may be null when only selections triggered matching, hence the
                        // fallback to 0.
                        _logger.LogInformation($"Applied {winGetSearchPatterns?.Count ?? 0} WinGet SearchPatterns to {_productType}");
                    }

                    _statusMessage = $"{vendors.Count} external app vendor(s) found";
                    _logger.LogInformation($"Loaded {vendors.Count} external app vendors for {_productType}");
                    return vendors;
                }
                else
                {
                    _statusMessage = "No external apps found";
                    _logger.LogInformation($"No external apps found for {_productType}");
                    return new List<Vendor>();
                }
            }
            catch (OperationCanceledException)
            {
                _statusMessage = "Loading canceled";
                _logger.LogInformation($"External apps loading for {_productType} was canceled");
                return null;
            }
            catch (Exception ex)
            {
                // Any other failure, including the ArgumentException from GetCapabilitySettings or
                // a failing client call, is logged and converted to null, so the exception does
                // not propagate to the caller.
                _statusMessage = $"Error loading external apps: {ex.Message}";
                _logger.LogException($"loading external apps for {_productType}", ex);
                return null;
            }
        }

        /// <summary>
        /// Returns the repository capability and install filter for the specified WinGet product type.
        /// </summary>
        private static (Capabilities requiredCapability, bool acceptIntuneInstallOnly) GetCapabilitySettings(ProductType productType)
        {
            // IntuneWinGetApp and ConfigMgrWinGetApp share the same settings; only
            // IntuneWinGetUpdate accepts Intune-only installs.
            switch (productType)
            {
                case ProductType.ConfigMgrWinGetApp:
                    return (Capabilities.Install, false);

                case ProductType.IntuneWinGetApp:
                    return (Capabilities.Install, false);

                case ProductType.IntuneWinGetUpdate:
                    return (Capabilities.Install, true);

                default:
                    // Reached for any non-WinGet product type; LoadVendorsAsync catches this
                    // exception and returns null.
                    throw new ArgumentException($"Unsupported WinGet product type: {productType}", nameof(productType));
            }
        }

        /// <summary>
        /// Both report the result of the latest LoadVendorsAsync call; before any call they read
        /// false and "Not loaded".
        /// </summary>
        public bool IsConnected => _isConnected;
        public string StatusMessage => _statusMessage;
    }
}
