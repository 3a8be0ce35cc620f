using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Collections.Immutable;
using System.Linq;
using System.Threading;
using Microsoft.UpdateServices.Administration;
using AlroRex.ConfigApi.Client;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Intune;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Dtos;
using velveren.Logger.Extensions;

namespace AlroRex.Services;

/// <summary>
///     Package service for the velveren core service
/// </summary>
public partial class PackageService : BaseBackgroundService, IPackageService
{
    /// <summary>
    ///     File name for trial cab files
    /// </summary>
    public const string TrialCabFilename = "RALLATIX-TRIALCATALOG.CAB";

    /// <summary>
    ///     File name for locally sideloaded catalog
    /// </summary>
    private const string LocalCabFilename = "LOCALCATALOG";
    
    /// <summary>
    ///     File name for cab files
    /// </summary>
    public const string CabFilename = "RALLATIX-MASTERCATALOG.CAB";

    /// <summary>
    ///     File name for supported product files
    /// </summary>
    public const string SupportedProductsFilename = "SUPPORTEDPRODUCTS.XML";

    /// <summary>
    ///     File name for supported product trial files
    /// </summary>
    public const string SupportedProductsTrialFilename = "SUPPORTEDPRODUCTSTRIAL.XML";
    
    
    /// <summary>
    /// Registry key for the catalog signing time
    /// </summary>
    public const string CatalogSigningTimeRegKey = "CatalogSignatureDate";
    
    /// <summary>
    /// Registry key to skip the catalog time check
    /// </summary>
    public const string SkipCatalogTimeCheckRegKey = "SkipCatalogTimeCheck";
    
    /// <summary>
    ///     Magic value used to set custom supported products xml
    /// </summary>
    private const string CustomSupportedProductsXmlKey = "CUSTOMSUPPORTEDPRODUCTS";
    
    /// <summary>
    /// Registry key for maximum size in megabytes for all WSUS installer package content
    /// </summary>
    public const string MaxWsusInstallerSizeMbRegKey = "MaxWsusInstallerSizeMB";

    /// <summary>
    /// Default cap works out to 2048 * 1024 * 1024 = 2,147,483,648 bytes (2 GiB) of WSUS installer
    /// content.
    /// </summary>
    private const long BytesPerMegabyte = 1024L * 1024L;
    private const long DefaultMaximumWsusInstallerSizeMb = 2048L;
    private const long DefaultMaximumWsusInstallerSize = DefaultMaximumWsusInstallerSizeMb * BytesPerMegabyte;


    /// <summary>
    ///     In-memory time stamps of controller-downloaded files keyed by path.
    /// </summary>
    private readonly ConcurrentDictionary<string, FileTimestamp> _timestamps = new();
    private readonly List<string> _hashFilter = [];

    /// <summary>
    /// Keys are compared case-insensitively, so hashes resolve whatever casing the key arrives in.
    /// </summary>
    private volatile IReadOnlyDictionary<string, string> _portalFileHashes =
        new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

    private volatile AlroRex.Services.ProductTree.ProductFilterIndex? _unifiedFilterIndex;
    private readonly Dictionary<Guid, SoftwareDistributionPackage> _productIdToSdpLookup = new();
    private HashSet<Guid> _productsWithMissingCloudContent = new();
    /// <summary>
    /// Initial and maximum count of 1 lets at most one caller hold this at a time.
    /// </summary>
    private readonly SemaphoreSlim _processPackagesSemaphore = new(1, 1);
    /// <summary>
    /// A long read or write is not guaranteed atomic on a 32-bit runtime, so reads go through
    /// Interlocked.Read (see GetSupportedProducts) to avoid a torn value.
    /// </summary>
    private long _maximumWsusInstallerSize = DefaultMaximumWsusInstallerSize;
    private volatile string _lastWsusInstallerSizeRegistryValue = string.Empty;
    private readonly SemaphoreSlim _supportedProductsSemaphore = new(1, 1);

    /// <summary>
    /// Immutable collections mean a reader holding a reference never sees a half-applied change.
    /// </summary>
    private ImmutableList<Package> _wsusPackages = ImmutableList<Package>.Empty;
    private ImmutableList<Package> _configMgrPackages = ImmutableList<Package>.Empty;
    private ImmutableDictionary<Guid, ImmutableList<Package>> _intuneAppPackages =
        ImmutableDictionary<Guid, ImmutableList<Package>>.Empty;
    private ImmutableDictionary<Guid, ImmutableList<Package>> _intuneUpdatePackages =
        ImmutableDictionary<Guid, ImmutableList<Package>>.Empty;

    private IReadOnlyList<SearchPattern> _lastProcessedWsusSettings = Array.Empty<SearchPattern>();
    private IReadOnlyList<SearchPattern> _lastProcessedConfigMgrSettings = Array.Empty<SearchPattern>();
    private readonly Dictionary<Guid, IReadOnlyList<SearchPattern>> _lastProcessedIntuneAppSettings = new();
    private readonly Dictionary<Guid, IReadOnlyList<SearchPattern>> _lastProcessedIntuneUpdateSettings = new();

    private ImmutableList<PackageDto> _wsusPackageDtos = ImmutableList<PackageDto>.Empty;
    private ImmutableList<PackageDto> _configMgrPackageDtos = ImmutableList<PackageDto>.Empty;
    private ImmutableList<PackageDto> _intuneAppPackageDtos = ImmutableList<PackageDto>.Empty;
    private ImmutableList<PackageDto> _intuneUpdatePackageDtos = ImmutableList<PackageDto>.Empty;

    private readonly ProductFilterIndexBuilder _filterIndexBuilder = new();
    
    private readonly ICustomerPortalApiClient _portalApiClient;
    private readonly ISupportedProductsService _supportedProductsService;
    private readonly IVelverenCatalogService _velverenCatalogService;
    private readonly ILicenseService _licenseService;
    private readonly IFeatureManagerService _featureManagerService;
    private readonly WorkerSyncHubClient? _workerSyncHubClient;
    private long _processGeneration;
    private TordeNia.Licensing.License? _license;
    private bool _earlyEventsSubscribed;
    private bool _eventsSubscribed;
    private string _customSupportedProductsXml = string.Empty;

    /// <summary>
    /// Returns whether the customer's license allows multiple configurations per product,
    /// resolved through the features cloud system. Resolution is best-effort: a failure to
    /// reach the features system collapses to single configuration behaviour rather than
    /// breaking package resolution.
    /// </summary>
    private bool IsMultipleConfigurationsEnabled()
    {
        try
        {
            // GetAwaiter().GetResult() blocks on the async call and rethrows the original
            // exception unwrapped rather than as an AggregateException.
            return _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations).GetAwaiter().GetResult();
        }
        catch (Exception ex)
        {
            _baseBackgroundServiceLogger?.LogDebug("Could not resolve the multiple configurations entitlement, treating it as disabled. " + ex.Message);
            // Any failure reads as disabled, so package resolution keeps single-configuration
            // behaviour.
            return false;
        }
    }

    /// <summary>
    /// Random.Next(20, 40) excludes its upper bound, so the start delay is 20 to 39 seconds.
    /// </summary>
    public PackageService(
        ICustomerPortalApiClient customerPortalApiClient,
        ISupportedProductsService supportedProductsService,
        IVelverenCatalogService catalogService,
        ICertificateValidationManager certificateValidationService,
        TallaLin.Interfaces.IRegistry registry,
        ILicenseService licenseService,
        IEventAggregator eventAggregator,
        ICoreSettingsService coreSettingsService,
        ILoggerFactory loggerFactory,
        IFeatureManagerService featureManagerService,
        WorkerSyncHubClient? workerSyncHubClient = null)
        : base(registry, eventAggregator, coreSettingsService, loggerFactory, () => new Random().Next(20, 40))
        //NOTE: jitter between 20-40 seconds, because we don't want to download anything before all services are initialized. 
    {
        _portalApiClient = customerPortalApiClient;
        _supportedProductsService = supportedProductsService;
        _velverenCatalogService = catalogService;
        _licenseService = licenseService;
        _featureManagerService = featureManagerService;
        _workerSyncHubClient = workerSyncHubClient;
    }

    /// <summary>
    /// Volatile so a flag set on one thread is seen by others without taking a lock.
    /// </summary>
    private volatile bool _supportedProductsInitialized;

    public TordeNia.Dtos.CatalogValidationResultDto GetCatalogValidationResult()
    {
        // With a local SDP override set, both trust checks report true and the catalog service is
        // never consulted.
        var localSdpPath = _coreSettingsService.GetCoreSettings()?.LocalSdp;
        if (!string.IsNullOrWhiteSpace(localSdpPath))
        {
            // Logged on every call, so the bypass stays visible for as long as the override is
            // configured.
            _baseBackgroundServiceLogger.LogWarning($"Catalog trust validation bypassed because a local SDP override is configured: {localSdpPath}");
            return new TordeNia.Dtos.CatalogValidationResultDto
            {
                IsSignedByVelveren = true,
                HasValidSigningTime = true
            };
        }

        return new TordeNia.Dtos.CatalogValidationResultDto
        {
            IsSignedByVelveren = _velverenCatalogService.IsTrusted(),
            HasValidSigningTime = _velverenCatalogService.SignTimeIsValid()
        };
    }

    /// <summary>
    ///     Returns all packages of a certain product type, optionally filtered by vendor or product
    /// </summary>
    /// <param name="productType"></param>
    /// <param name="vendorId"></param>
    /// <param name="productId"></param>
    public List<PackageDto> GetPackageDtos(ProductType productType, string? vendorId = null, string? productId = null)
    {
        var cachedPackages = GetCachedPackageDtos(productType);
        // Only when both filters are empty is the whole cache returned. ToList gives the caller
        // its own list, so changing it leaves the cache untouched.
        if (string.IsNullOrEmpty(vendorId) && string.IsNullOrEmpty(productId))
        {
            return cachedPackages.ToList();
        }

        return FilterPackageDtos(cachedPackages, vendorId, productId);
    }
    
    /// <summary>
    /// Evaluates an ADR rule and returns matching package DTOs
    /// </summary>
    /// <param name="evaluateAdr">The ADR rule and tenant to evaluate</param>
    /// <returns>List of matching package DTOs</returns>
    public List<PackageDto> EvaluateAdr(EvaluateAdrDto evaluateAdr)
    {
        try
        {
            _baseBackgroundServiceLogger.LogDebug($"Evaluating ADR rule '{evaluateAdr.Rule.Name}' for Intune Updates");

            var availablePackages = GetCachedPackageDtos(ProductType.IntuneUpdate);
            var matchedPackages = new List<PackageDto>();

            // Get all SDPs and their corresponding packages
            var sdps = GetPackages(ProductType.IntuneUpdate, evaluateAdr.TenantId.ToString())?.Select(p => p.Sdp);
            // Only published SDPs take part, so a package without a published SDP can never match.
            // A PackageId that appears twice among them makes ToDictionary throw, and the catch
            // below then returns an empty list.
            var sdpLookup = sdps.Where(sdp => sdp.PublicationState == PackagePublicationState.Published).ToDictionary(sdp => sdp.PackageId, sdp => sdp);
            
            // Evaluate each package against the ADR rule
            foreach (var packageDto in availablePackages)
            {
                // Evaluation starts from the cached DTOs and keeps only those with a published SDP
                // that satisfies the rule.
                if (sdpLookup.TryGetValue(packageDto.ID, out var sdp) && IntuneADRHelper.EvaluateRules(evaluateAdr.Rule, sdp))
                {
                    matchedPackages.Add(packageDto);
                }
            }

            _baseBackgroundServiceLogger.LogInformation($"ADR rule '{evaluateAdr.Rule.Name}' matched {matchedPackages.Count} packages");
            return matchedPackages;
        }
        catch (Exception ex)
        {
            // Rule is read null-safely because the failure being logged may itself come from a
            // missing rule.
            _baseBackgroundServiceLogger.LogException($"while evaluating ADR rule '{evaluateAdr.Rule?.Name ?? "Unknown"}'", ex);
            // Errors and a rule that matches nothing both return an empty list.
            return [];
        }
    }

    /// <summary>
    ///     Returns supported products for a specified type of product
    /// </summary>
    /// <param name="productType"></param>
    public List<Vendor> GetSupportedProducts(ProductType productType)
    {
        // Custom product types are rejected before the switch, so they never reach the
        // ArgumentOutOfRangeException default.
        if (productType is ProductType.WsusCustomUpdate or ProductType.ConfigMgrCustomApp or ProductType.IntuneCustomApp)
        {
            throw new NotImplementedException($"GetSupportedProducts is not supported for custom product type '{productType}'. Use CustomProductsDataLoader instead.");
        }

        switch (productType)
        {
            case ProductType.WsusUpdate:
                return GetWsusSupportedProducts(Interlocked.Read(ref _maximumWsusInstallerSize), false);
            case ProductType.ConfigMgrApp:
                return _supportedProductsService.SupportedProductsForInstallation.ToList();
            case ProductType.IntuneApp:
                return _supportedProductsService.SupportedProductsForIntuneApps.ToList();
            case ProductType.IntuneUpdate:
                return _supportedProductsService.SupportedProductsForIntuneUpdates.ToList();
            case ProductType.Unknown:
                throw new ArgumentException("ProductType cannot be Unknown", nameof(productType));
            default:
                throw new ArgumentOutOfRangeException(nameof(productType), productType, null);
        }
    }

    /// <summary>
    ///     Requests a package for use from the core
    /// </summary>
    /// <param name="productType"></param>
    /// <param name="packageId"></param>
    /// <returns></returns>
    public Package RequestPackage(ProductType productType, Guid packageId, string environmentId = "")
    {
        if (productType is ProductType.WsusCustomUpdate or ProductType.ConfigMgrCustomApp or ProductType.IntuneCustomApp)
        {
            throw new NotImplementedException("Requesting custom packages is not supported");
        }
        
        // First, try to find exact match in Packages collection
        var packages = GetPackages(productType, environmentId);
        var package = SelectDefaultConfigurationPackage(packages, packageId);

        if (package != null)
        {
            return package;
        }
        
        // Fallback: package exists but no product configuration exists
        var matchingSdp = _velverenCatalogService.SdpForAll.FirstOrDefault(s => s.PackageId == packageId);
        if (matchingSdp == null)
        {
            throw new ArgumentException($"Package with ID {packageId} not found in catalog", nameof(packageId));
        }

        // Find any product configuration that matches this package's title
        var supportedProducts = GetSupportedProducts(productType);

        foreach (var vendor in supportedProducts)
        {
            // Matching is by SDP title against each product within one vendor at a time.
            var matchingProducts = vendor.Products.Where(p => p.Matches(matchingSdp.Title)).ToList();
            if (matchingProducts.Any())
            {
                // Two or more matches inside a single vendor are ambiguous and throw. The first
                // vendor with exactly one match wins, and later vendors are not checked.
                if (matchingProducts.Count > 1)
                {
                    throw new Exception($"Multiple matching products found for SDP with title '{matchingSdp.Title}'");
                }
                // Create a package with the first matching product and no configuration
                var product = matchingProducts.First();
                // A null configuration marks a package that resolves to its product without any
                // product configuration.
                var searchPattern = new SearchPattern(product, null);
                return new Package(matchingSdp, searchPattern);
            }
        }

        // Reached only when the SDP exists in the catalog but no supported product of this type
        // matches its title.
        throw new Exception($"No matching product found for SDP with title '{matchingSdp.Title}'");
    }
}
