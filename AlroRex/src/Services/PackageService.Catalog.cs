using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.UpdateServices.Administration;
using AlroRex.Events;
using static PelbeFen.Enums;
using TordeNia;
using velveren.Logger.Extensions;

namespace AlroRex.Services;

/// <summary>
/// The catalog processing part of the package service: change detection against the customer
/// portal's published file hashes, building the per-target package and DTO caches from the parsed
/// catalog, and the expired and missing-cloud-content product flags.
/// </summary>
public partial class PackageService
{
    private readonly object _missingCloudContentLock = new();

    public void MarkProductsWithMissingCloudContent(IReadOnlyCollection<Guid> productIds)
    {
        HashSet<Guid> missing;
        lock (_missingCloudContentLock)
        {
            missing = new HashSet<Guid>(_productsWithMissingCloudContent);
            missing.UnionWith(productIds ?? Array.Empty<Guid>());
            _productsWithMissingCloudContent = missing;
        }

        _baseBackgroundServiceLogger.LogInformation($"{productIds?.Count ?? 0} product(s) marked with missing cloud content, {missing.Count} in total");
        ApplyMissingCloudContentFlags();
        _workerSyncHubClient?.NotifyCustomAppContentMissing(new CustomAppContentMissingEvent(new HashSet<Guid>(missing)));
    }

    public IReadOnlyCollection<Guid> GetProductIdsWithMissingCloudContent()
    {
        lock (_missingCloudContentLock)
        {
            return _productsWithMissingCloudContent.ToList();
        }
    }

    /// <summary>
    /// Every supported product of every list; each list holds its own product instances.
    /// </summary>
    private IEnumerable<Product> AllSupportedProducts() =>
        new[]
        {
            _supportedProductsService.SupportedProducts,
            _supportedProductsService.SupportedProductsForUpdate,
            _supportedProductsService.SupportedProductsForInstallation,
            _supportedProductsService.SupportedProductsForIntuneApps,
            _supportedProductsService.SupportedProductsForIntuneUpdates
        }.SelectMany(vendors => vendors).SelectMany(vendor => vendor.Products);

    /// <summary>
    /// A product is expired when the catalog holds packages for it but none of them is still
    /// published. The full expired set is sent to the UI, which clears the flag on products not in it.
    /// </summary>
    private void MarkExpiredProducts()
    {
        var expiredProductIds = new HashSet<Guid>();
        foreach (var product in AllSupportedProducts())
        {
            if (!product.ProductId.HasValue) continue;

            product.IsExpired = _productIdToSdpLookup.TryGetValue(product.ProductId.Value, out var sdp)
                                && sdp.PublicationState == PackagePublicationState.Expired;
            if (product.IsExpired)
            {
                expiredProductIds.Add(product.ProductId.Value);
            }
        }

        _baseBackgroundServiceLogger.LogInformation($"{expiredProductIds.Count} supported product(s) are expired in the catalog");
        _workerSyncHubClient?.NotifyExpiredProductsMarked(new ExpiredProductsMarkedEvent(expiredProductIds, PackageSource.VELVEREN));
    }

    private void ApplyMissingCloudContentFlags()
    {
        IReadOnlyCollection<Guid> missing = GetProductIdsWithMissingCloudContent();
        foreach (var product in AllSupportedProducts())
        {
            product.HasMissingCloudContent = product.ProductId.HasValue && missing.Contains(product.ProductId.Value);
        }
    }

    /// <summary>
    /// Asks the customer portal for the published time stamps and hashes. A tracked file (see
    /// SetHashFilterList) whose hash differs from the one last seen is marked changed. The hashes
    /// are kept for the supported products download to verify against. An unreachable portal
    /// reports no change.
    /// </summary>
    private async Task<bool> HaveHashesChanged(CancellationToken cancellationToken)
    {
        List<FileTimestamp> publishedTimestamps;
        try
        {
            publishedTimestamps = await _portalApiClient.GetTimestamps(cancellationToken).ConfigureAwait(false) ?? [];
        }
        catch (Exception ex)
        {
            _baseBackgroundServiceLogger.LogWarning("Could not read the published catalog time stamps. " + ex.Message);
            return false;
        }

        _portalFileHashes = publishedTimestamps
            .Where(t => !string.IsNullOrWhiteSpace(t?.FileName))
            .GroupBy(t => t.FileName, StringComparer.OrdinalIgnoreCase)
            .ToDictionary(g => g.Key, g => g.First().Hash, StringComparer.OrdinalIgnoreCase);

        var hasChanged = false;
        foreach (var published in publishedTimestamps.Where(t => !string.IsNullOrWhiteSpace(t?.FileName)))
        {
            var key = published.FileName.ToUpperInvariant();
            if (!_hashFilter.Contains(key)) continue;

            _timestamps.TryGetValue(key, out var known);
            if (known != null && string.Equals(known.Hash, published.Hash, StringComparison.OrdinalIgnoreCase)) continue;

            _baseBackgroundServiceLogger.LogDebug($"Published file '{key}' changed (hash '{known?.Hash}' -> '{published.Hash}')");
            _timestamps[key] = new FileTimestamp
            {
                FileName = key,
                Hash = published.Hash,
                TimeStamp = published.TimeStamp,
                HasChanged = true,
                UsedLast = known?.UsedLast ?? false,
            };
            hasChanged = true;
        }

        return hasChanged;
    }

    /// <summary>
    /// Downloads, verifies and parses the catalog, refreshes the supported products, and rebuilds
    /// every package and DTO cache, the filter index and the last-processed settings snapshots.
    /// </summary>
    private async Task ProcessPackages(long maximumWsusInstallerSize, CancellationToken cancellationToken)
    {
        using var perfTimer = _baseBackgroundServiceLogger.StartPerfTimer("Processing packages", 0);

        await ProcessCatalog(cancellationToken).ConfigureAwait(false);

        await _supportedProductsSemaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
        try
        {
            if (!await _supportedProductsService.RefreshSupportedProductsAsync(cancellationToken, _customSupportedProductsXml, _portalFileHashes).ConfigureAwait(false))
            {
                _baseBackgroundServiceLogger.LogWarning("The downloaded supported products did not match the published hash.");
            }
            _supportedProductsInitialized = true;
        }
        finally
        {
            _supportedProductsSemaphore.Release();
        }

        var sdps = _velverenCatalogService.SdpForAll;
        BuildProductIdToSdpLookup(sdps);
        Interlocked.Exchange(ref _maximumWsusInstallerSize, maximumWsusInstallerSize);

        var settings = _coreSettingsService.GetCoreSettings();
        UpdatePackages(MatchPackages(sdps, settings.UpdatableApplications, true)
                .Where(p => !IsOversizedForWsus(p.Sdp, maximumWsusInstallerSize)), ref _wsusPackages);
        UpdatePackages(MatchPackages(sdps, settings.InstallableApplications, false), ref _configMgrPackages);
        _lastProcessedWsusSettings = settings.UpdatableApplications.Where(sp => !sp.ExcludedFromAutoEnroll).ToList();
        _lastProcessedConfigMgrSettings = settings.InstallableApplications.Where(sp => !sp.ExcludedFromAutoEnroll).ToList();

        foreach (var tenant in settings.IntuneTenants.Where(t => t.AuthenticationSettings.IsProperlyConfigured()))
        {
            if (tenant.EnableApplicationsPublishing)
            {
                UpdateTenantPackages(tenant.Id, MatchPackages(sdps, tenant.EnabledApplications, false), ref _intuneAppPackages);
                _lastProcessedIntuneAppSettings[tenant.Id] = tenant.EnabledApplications.Where(sp => !sp.ExcludedFromAutoEnroll).ToList();
            }

            if (tenant.EnableUpdatesPublishing)
            {
                UpdateTenantPackages(tenant.Id, MatchPackages(sdps, tenant.EnabledUpdates, true), ref _intuneUpdatePackages);
                _lastProcessedIntuneUpdateSettings[tenant.Id] = tenant.EnabledUpdates.Where(sp => !sp.ExcludedFromAutoEnroll).ToList();
            }
        }

        MarkExpiredProducts();
        ApplyMissingCloudContentFlags();

        var wsusProducts = GetWsusSupportedProducts(maximumWsusInstallerSize, true);
        UpdatePackageDtos(GeneratePackageDtos(wsusProducts, ProductType.WsusUpdate, cancellationToken), ref _wsusPackageDtos);
        UpdatePackageDtos(GeneratePackageDtos(_supportedProductsService.SupportedProductsForInstallation.ToList(), ProductType.ConfigMgrApp, cancellationToken), ref _configMgrPackageDtos);
        UpdatePackageDtos(GeneratePackageDtos(_supportedProductsService.SupportedProductsForIntuneApps.ToList(), ProductType.IntuneApp, cancellationToken), ref _intuneAppPackageDtos);
        UpdatePackageDtos(GeneratePackageDtos(_supportedProductsService.SupportedProductsForIntuneUpdates.ToList(), ProductType.IntuneUpdate, cancellationToken), ref _intuneUpdatePackageDtos);

        BuildUnifiedFilterIndex(wsusProducts, settings);

        UpdateSettingsFromSupportedProducts();

        // The files just processed are the ones in use; any other tracked file is not.
        foreach (var timestamp in _timestamps.Values)
        {
            timestamp.UsedLast = _hashFilter.Contains(timestamp.FileName.ToUpperInvariant());
        }
        foreach (var fileName in _hashFilter)
        {
            _timestamps.GetOrAdd(fileName, key => new FileTimestamp { FileName = key, Hash = "", TimeStamp = DateTime.UtcNow, UsedLast = true });
        }

        _baseBackgroundServiceLogger.LogInformation($"Packages processed: WSUS {_wsusPackages.Count}, ConfigMgr {_configMgrPackages.Count}, " +
                                                    $"Intune apps {_intuneAppPackages.Values.Sum(l => l.Count)}, Intune updates {_intuneUpdatePackages.Values.Sum(l => l.Count)}");
    }

    /// <summary>
    /// Maps each supported product to its catalog package: the newest published package whose
    /// title the product matches, else the newest matching one (which is then expired).
    /// </summary>
    private void BuildProductIdToSdpLookup(IReadOnlyCollection<SoftwareDistributionPackage> sdps)
    {
        var lookup = new Dictionary<Guid, SoftwareDistributionPackage>();
        foreach (var product in _supportedProductsService.SupportedProducts.SelectMany(v => v.Products))
        {
            if (!product.ProductId.HasValue || lookup.ContainsKey(product.ProductId.Value)) continue;

            var sdp = sdps.Where(s => s?.Title != null && product.Matches(s.Title))
                .OrderByDescending(s => s.PublicationState == PackagePublicationState.Published)
                .ThenByDescending(s => s.CreationDate)
                .FirstOrDefault();
            if (sdp != null)
            {
                lookup[product.ProductId.Value] = sdp;
            }
        }

        _productIdToSdpLookup.Clear();
        foreach (var entry in lookup)
        {
            _productIdToSdpLookup[entry.Key] = entry.Value;
        }
    }

    /// <summary>
    /// Ties each catalog package to the first search pattern, not excluded from auto-enroll, whose
    /// rules match its title; a package matches one pattern at most. Expired packages are kept only
    /// for update targets, which need them to expire what they published.
    /// </summary>
    private static IEnumerable<Package> MatchPackages(IEnumerable<SoftwareDistributionPackage> sdps, IReadOnlyCollection<SearchPattern> searchPatterns, bool includeExpired)
    {
        var candidates = searchPatterns.Where(sp => !sp.ExcludedFromAutoEnroll).ToList();
        foreach (var sdp in sdps)
        {
            if (sdp?.Title == null) continue;
            if (!includeExpired && sdp.PublicationState != PackagePublicationState.Published) continue;

            var pattern = candidates.FirstOrDefault(sp => sp.IsMatch(sdp.Title));
            if (pattern != null)
            {
                yield return new Package(sdp, pattern, PackageSource.VELVEREN);
            }
        }
    }
}
