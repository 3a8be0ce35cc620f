/*
 * Keeps the package service's catalog data in step with settings, license, file hashes and a
 * registry size limit. Background ticks, settings-saved events and license events all lead into
 * RefreshPackageDataAsync, which holds _processPackagesSemaphore while it decides whether to run
 * ProcessPackages, and increments _processGeneration after each run. WaitForPackagesToBeReady
 * reads that counter before its own checks, so it can skip reprocessing that another caller has
 * already done. A separate _supportedProductsSemaphore guards a lighter path that loads only the
 * supported products from disk, once, and after that lets callers just wait for it. Helpers choose
 * the catalog and supported-products file names, read and bound the WSUS installer size limit,
 * hide oversized WSUS products, and build or filter package DTOs.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.UpdateServices.Administration;

using AlroRex.Events;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TorriLor;
using CylaTra;
using TordeNia;
using TordeNia.Dtos;
using TordeNia.Licensing;
using velveren.Logger.Extensions;
using evlaDex.Shared.Models;

namespace AlroRex.Services;

public partial class PackageService : BaseBackgroundService, IPackageService
{
    /// <summary>
    /// Decides whether package metadata is stale and either forces a full refresh or waits for any
    /// refresh already in progress. Exceptions are logged and rethrown, so callers see the failure.
    /// </summary>
    public async Task WaitForPackagesToBeReady(CancellationToken cancellationToken)
    {
        using var perfTimer = _baseBackgroundServiceLogger.StartPerfTimer("Waiting for latest package metadata", 10);

        try
        {
            var currentCoreSettings = _coreSettingsService.GetCoreSettings();
            // A null setting is treated as empty so the comparison with the stored value stays
            // stable. The field must be updated before SetHashFilterList, because that method
            // reads it to choose the supported-products key.
            var desiredCustomSupportedProductsXml = currentCoreSettings.CustomSupportedProducts ?? string.Empty;
            if (_customSupportedProductsXml != desiredCustomSupportedProductsXml)
            {
                _customSupportedProductsXml = desiredCustomSupportedProductsXml;
            }
            SetHashFilterList();

            // The generation is captured before the change checks. If another caller finishes
            // processing while this one waits for the semaphore, RefreshPackageDataAsync sees a
            // newer generation and can skip the repeat work.
            var observedGeneration = Interlocked.Read(ref _processGeneration);

            // The non-short-circuiting | evaluates all four checks on every pass, including the
            // awaited hash check, rather than stopping at the first one that is true.
            if ( await HaveHashesChanged(cancellationToken).ConfigureAwait(false) |
                 HasPendingChanges() |
                 NeedsSettingsBasedRefresh() |
                 GetConfiguredMaximumWsusInstallerSize() != Interlocked.Read(ref _maximumWsusInstallerSize) )
            {
                _baseBackgroundServiceLogger.LogInformation("Package metadata needs updating - triggering processing");
                await RefreshPackageDataAsync(null, cancellationToken, forceProcessing: true, skipIfProcessedSinceGeneration: observedGeneration).ConfigureAwait(false);
                _baseBackgroundServiceLogger.LogInformation("Package processing completed");
            }
            else
            {
                _baseBackgroundServiceLogger.LogDebug("Package metadata is current - waiting for any active processing");
                // Acquiring and then releasing the processing semaphore blocks until any running
                // RefreshPackageDataAsync has finished. The settings update then runs while no
                // processing is under way.
                await _processPackagesSemaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
                this.UpdateSettingsFromSupportedProducts();
                _processPackagesSemaphore.Release();
            }
        }
        catch (Exception ex)
        {
            _baseBackgroundServiceLogger.LogException("while waiting for packages to be ready", ex);
            throw;
        }
    }

    // Lightweight variant of WaitForPackagesToBeReady: only loads the supported products from
    // disk cache, without processing the full WSUS package catalog.
    public async Task WaitForSupportedProductsToBeReady(CancellationToken cancellationToken)
    {
        using var perfTimer = _baseBackgroundServiceLogger.StartPerfTimer("Waiting for supported products to be ready", 1);
        try
        {
            _baseBackgroundServiceLogger.LogDebug($"WaitForSupportedProductsToBeReady called on thread {Thread.CurrentThread.ManagedThreadId}. _supportedProductsInitialized={_supportedProductsInitialized}");

            // First-time initialization: always do the initial disk load.
            if (!_supportedProductsInitialized)
            {
                _baseBackgroundServiceLogger.LogDebug("Supported products not yet initialized, triggering lightweight supported products refresh");
                await RefreshSupportedProductsOnlyAsync(cancellationToken).ConfigureAwait(false);
                _baseBackgroundServiceLogger.LogDebug("Lightweight supported products refresh complete — returning");
                return;
            }

            // Wait for any supported products refresh that is currently running
            var wasAvailable = await _supportedProductsSemaphore.WaitAsync(0, cancellationToken).ConfigureAwait(false);
            if (!wasAvailable)
            {
                _baseBackgroundServiceLogger.LogDebug("Waiting for active supported products processing to complete");
                await _supportedProductsSemaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
            }
            // Once initialization is done, this path never reloads anything; it only waits out a
            // refresh that is already running.
            _supportedProductsSemaphore.Release();
            _baseBackgroundServiceLogger.LogDebug("Supported products are now ready (post-init path)");
        }
        catch (Exception ex)
        {
            _baseBackgroundServiceLogger.LogException("while waiting for supported products to be ready", ex);
            throw;
        }
    }

    // Updates only the cached SUPPORTEDPRODUCTS collection (disk -> _supportedProductsService.SupportedProducts).
    // Does NOT call ProcessPackages, so the heavy WSUS catalog scan is skipped.
    private async Task RefreshSupportedProductsOnlyAsync(CancellationToken cancellationToken)
    {
        _baseBackgroundServiceLogger.LogDebug("RefreshSupportedProductsOnlyAsync: waiting to acquire supported products semaphore");
        // Held until the finally block releases it, which also covers the early return and the
        // error path.
        await _supportedProductsSemaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
        try
        {
            // Re-check the flag now that we hold the semaphore. If another caller beat us to it,
            // skip the redundant disk read and downstream side effects.
            if (_supportedProductsInitialized)
            {
                _baseBackgroundServiceLogger.LogDebug("Supported products were initialized by another caller while waiting for semaphore — skipping redundant refresh");
                return;
            }

            _baseBackgroundServiceLogger.LogDebug("Refreshing supported products only (from cache)");

            var currentCoreSettings = _coreSettingsService.GetCoreSettings();
            var desiredCustomSupportedProductsXml = currentCoreSettings.CustomSupportedProducts ?? string.Empty;
            if (_customSupportedProductsXml != desiredCustomSupportedProductsXml)
            {
                if (!string.IsNullOrWhiteSpace(desiredCustomSupportedProductsXml))
                {
                    _baseBackgroundServiceLogger.LogInformation($"Using custom supported products from settings: {desiredCustomSupportedProductsXml}");
                }
                else if (!string.IsNullOrWhiteSpace(_customSupportedProductsXml))
                {
                    _baseBackgroundServiceLogger.LogInformation("Custom supported products cleared, reverting to standard catalog");
                }
                _customSupportedProductsXml = desiredCustomSupportedProductsXml;
            }

            // Precedence is a non-blank custom XML first, then the trial file when UseTrialCatalog
            // is set, then the standard file. This matches the choice in SetHashFilterList, so the
            // timestamp entry uses the same key as the hash filter.
            var supportedProductsKey = !string.IsNullOrWhiteSpace(_customSupportedProductsXml)
                ? CustomSupportedProductsXmlKey
                : currentCoreSettings.UseTrialCatalog ? SupportedProductsTrialFilename : SupportedProductsFilename;

            // Load the supported products from disk cache.
            _baseBackgroundServiceLogger.LogDebug("Loading cached supported products from disk");
            // The custom XML is passed on so the loader can use it in place of the standard file.
            await _supportedProductsService.LoadCachedSupportedProductsAsync(cancellationToken, _customSupportedProductsXml).ConfigureAwait(false);
            _baseBackgroundServiceLogger.LogDebug("Cached supported products loaded");

            // Record the supported products file as current so HasChanged stays consistent.
            _timestamps.AddOrUpdate(supportedProductsKey.ToUpperInvariant(),
                key => new FileTimestamp
                {
                    FileName = key,
                    Hash = "",
                    TimeStamp = DateTime.UtcNow,
                    HasChanged = false,
                    UsedLast = true,
                },
                (key, existingTimestamp) =>
                {
                    existingTimestamp.HasChanged = false;
                    existingTimestamp.UsedLast = true;
                    return existingTimestamp;
                });

            // The flag is set before the expiry and cloud-content steps run. If those steps throw,
            // the load still counts as done, and later callers take the wait-only path.
            _supportedProductsInitialized = true;

            MarkExpiredProducts();
            ApplyMissingCloudContentFlags();
            _baseBackgroundServiceLogger.LogDebug("Supported products refresh complete");
        }
        catch (Exception ex)
        {
            _baseBackgroundServiceLogger.LogException("while refreshing supported products only", ex);
            throw;
        }
        finally
        {
            _supportedProductsSemaphore.Release();
        }
    }

    /// <summary>
    /// Stores the fetched license in _license and reports true only when it exists and is active.
    /// LicenseEntitlementsHaveChanged later compares incoming licenses against that stored value.
    /// </summary>
    protected override async Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken)
    {
        var interval = GetInterval();

        var license = await _licenseService.GetLicense().ConfigureAwait(false);
        _license = license;

        return _license != null && _license.IsActive;
    }

    /// <summary>
    /// A periodic tick passes no event and no force flag, so processing happens only if hashes,
    /// settings or the size limit have changed.
    /// </summary>
    protected override async Task PerformBackgroundTask(CancellationToken cancellationToken)
    {
        await RefreshPackageDataAsync(cancellationToken: cancellationToken).ConfigureAwait(false);
    }

    /// <summary>
    /// The flag makes repeat calls no-ops. Each subscription token goes into _disposables so it can
    /// be disposed with the service.
    /// </summary>
    protected override void SubscribeToEarlyEvents(CancellationToken cancellationToken)
    {
        // Prevent multiple subscriptions if StartAsync is called multiple times
        if (_earlyEventsSubscribed)
        {
            return;
        }

        _earlyEventsSubscribed = true;

        _baseBackgroundServiceLogger.LogDebug("Subscribing to early events for the PackageService.");

        _disposables.Add(_eventAggregator.Subscribe<LicenseRetrievalCompleted>(async e =>
        {
            // Passing the event lets RefreshPackageDataAsync check license entitlements, which
            // other triggers skip.
            await RefreshPackageDataAsync(e, cancellationToken).ConfigureAwait(false);
        }));
        // The Intune report repository awaits this request's completion, so it is answered with
        // the product type's supported products, or failed.
        _disposables.Add(_eventAggregator.Subscribe<GetSupportedProductsRequest>(async request =>
        {
            try
            {
                await WaitForSupportedProductsToBeReady(cancellationToken).ConfigureAwait(false);
                // Each vendor's products are flattened into one list, with one ManagedApp per
                // product carrying the vendor's name. TrySetResult leaves an already-completed
                // request untouched instead of throwing.
                request.Completion.TrySetResult(GetSupportedProducts(request.ProductType)
                    .SelectMany(vendor => vendor.Products.Select(product => new ManagedApp(product, vendor.Name)))
                    .ToList());
            }
            catch (Exception ex)
            {
                // Surfaces the failure to the awaiting requester instead of leaving its task
                // pending.
                request.Completion.TrySetException(ex);
            }
        }));
        _baseBackgroundServiceLogger.LogDebug("Successfully subscribed to early events for the PackageService.");
    }

    /// <summary>
    /// The guard works like the early-events one. A saved settings change triggers a normal,
    /// non-forced refresh, which notices custom XML, trial-catalog and size-limit changes by
    /// itself.
    /// </summary>
    protected override void SubscribeToEvents(CancellationToken cancellationToken)
    {
          // Prevent multiple subscriptions if StartAsync is called multiple times
        if (_eventsSubscribed)
        {
            return;
        }

        _eventsSubscribed = true;

        _disposables.Add(_eventAggregator.Subscribe<CoreSettingsSavedEvent>(async e =>
        {
            await RefreshPackageDataAsync(cancellationToken: cancellationToken).ConfigureAwait(false);
        }));
    }


    // Returns the cached package DTOs for the given product type.
    private ImmutableList<PackageDto> GetCachedPackageDtos(ProductType productType) => productType switch
    {
        ProductType.WsusUpdate => _wsusPackageDtos,
        ProductType.ConfigMgrApp => _configMgrPackageDtos,
        ProductType.IntuneApp => _intuneAppPackageDtos,
        ProductType.IntuneUpdate => _intuneUpdatePackageDtos,
        ProductType.ConfigMgrCustomApp => throw new NotImplementedException(
            $"GetCachedPackageDtos is not supported for custom product type '{productType}'. Custom apps have no public catalog DTOs."),
        ProductType.WsusCustomUpdate => throw new NotImplementedException(
            $"GetCachedPackageDtos is not supported for custom product type '{productType}'. Custom apps have no public catalog DTOs."),
        ProductType.IntuneCustomApp => throw new NotImplementedException(
            $"GetCachedPackageDtos is not supported for custom product type '{productType}'. Custom apps have no public catalog DTOs."),
        ProductType.Unknown => throw new ArgumentException("ProductType cannot be Unknown", nameof(productType)),
        _ => throw new ArgumentOutOfRangeException(nameof(productType), productType, null)
    };

    // Filters an immutable package DTO list by the optional vendorId and productId string values from the query.
    private static List<PackageDto> FilterPackageDtos(ImmutableList<PackageDto> packageDtos, string vendorId, string productId)
    {
        // Each filter narrows the sequence lazily, and nothing is evaluated until ToList runs.
        IEnumerable<PackageDto> query = packageDtos;

        // An empty or non-GUID vendorId is ignored and does not match nothing. For example,
        // vendorId "abc" fails TryParse, so every vendor stays in the result.
        if (!string.IsNullOrEmpty(vendorId) && Guid.TryParse(vendorId, out var vendorGuid))
            query = query.Where(p => p.VendorId == vendorGuid);

        if (!string.IsNullOrEmpty(productId) && Guid.TryParse(productId, out var productGuid))
            query = query.Where(p => p.ProductId == productGuid);

        // Materialised into a new list, so the cached immutable list is never exposed to the
        // caller.
        return query.ToList();
    }

    // Generates PackageDtos from a list of vendors and products, using the catalog SoftwareDistributionPackages.
    private List<PackageDto> GeneratePackageDtos(List<Vendor> supportedProducts, ProductType productType, CancellationToken cancellationToken)
    {
        var cachedPackages = new System.Collections.Concurrent.ConcurrentBag<PackageDto>();

        foreach (var vendor in supportedProducts)
        {
            foreach (var product in vendor.Products)
            {
                // Products without an id, or without a matching catalog package, are skipped. The
                // result can therefore hold fewer entries than there are supported products.
                if (!product.ProductId.HasValue) continue;

                if (!_productIdToSdpLookup.TryGetValue(product.ProductId.Value, out var sdp)) continue;

                // FileSizeBytes and FileSize both come from the main file size, one raw and one
                // formatted. DownloadUrl is taken from the first installable item's original
                // source URI.
                cachedPackages.Add(new PackageDto
                {
                    ID                = sdp.PackageId,
                    Title             = sdp.Title,
                    VendorId          = product.VendorId,
                    Vendor            = product.VendorName,
                    ProductId         = product.ProductId,
                    Product           = product.Name,
                    CreationDate      = sdp.CreationDate,
                    Description       = sdp.Description,
                    MoreInfoUrl       = sdp.GetFirstAdditionalInformationUrl(),
                    SupportUrl        = sdp.SupportUrl?.ToString(),
                    FileName          = sdp.GetOriginFileName(),
                    FileSizeBytes     = sdp.GetMainFileSize(),
                    FileSize          = FileSystem.GetFormattedFileSize(sdp.GetMainFileSize()),
                    SHA1              = sdp.GetSha1(),
                    Digest            = sdp.GetScupDigest(),
                    CommandLine       = sdp.GetMainArg(false),
                    ApplicabilityRules = ConvertApplicabilityRules(sdp),
                    DownloadUrl       = sdp.InstallableItems[0].OriginalSourceFile.OriginUri.OriginalString,
                    SecurityRating    = sdp.GetSecurityRating(),
                    Classification    = sdp.GetClassification(),
                    PublicationState  = sdp.GetPublicationState(),
                    CveIds            = sdp.GetCves(),
                    ReturnCodes       = CatalogReturnCodes.GetForProductType(sdp, productType),
                });
            }
        }

        // ConcurrentBag enumeration order is non-deterministic (it preserves items added on the
        // same thread in LIFO order to exploit cache locality). Because we add sequentially on
        // one thread, reversing the bag gives the original insertion order.
        return cachedPackages.Reverse().ToList();
    }

    // Filters the supported products down to the products whose main installer
    // does not exceed the given maximum size.
    private List<Vendor> GetWsusSupportedProducts(long maximumSize, bool logHiddenProducts = false)
    {
        // Reads the update-side supported products, not the general list.
        var supportedProducts = _supportedProductsService.SupportedProductsForUpdate;
        // Sized to the vendor count, since at most one entry is added per vendor.
        var filteredVendors = new List<Vendor>(supportedProducts.Count);
        var hiddenProductCount = 0;

        foreach (var vendor in supportedProducts)
        {
            Vendor? vendorWithoutOversizedProducts = null;

            foreach (var product in vendor.Products)
            {
                if (!product.ProductId.HasValue) continue;

                // Products with no catalog package are kept, as are those within the limit. Only
                // products whose package is known and too large are removed.
                if (!_productIdToSdpLookup.TryGetValue(product.ProductId.Value, out var sdp) ||
                    !IsOversizedForWsus(sdp, maximumSize))
                {
                    continue;
                }

                // Only clone the vendor when it actually needs to be filtered.
                vendorWithoutOversizedProducts ??= ((Model<Vendor>)vendor).Clone();
                // RemoveAll drops every product on the clone that shares this ProductId, not just
                // one entry.
                vendorWithoutOversizedProducts.Products.RemoveAll(candidate =>
                    candidate.ProductId == product.ProductId);
                hiddenProductCount++;

                if (logHiddenProducts)
                {
                    // Falls back to the catalog title when the product has no name.
                    var productDescription = string.IsNullOrWhiteSpace(product.Name)
                        ? sdp.Title
                        : $"{vendor.Name} / {product.Name}";
                    _baseBackgroundServiceLogger.LogInformation($"Hiding WSUS product '{productDescription}' (catalog title: '{sdp.Title}') because its main installer size is {FileSystem.GetFormattedFileSize(sdp.GetMainFileSize())}, which exceeds {FileSystem.GetFormattedFileSize(maximumSize)}.");
                }
            }

            var filteredVendor = vendorWithoutOversizedProducts ?? vendor;
            // A vendor is dropped only when filtering removed all of its products. For example, a
            // vendor with three products, two of them oversized, keeps one product; with all three
            // oversized it is omitted. A vendor that had no products to begin with and was never
            // cloned is still kept.
            if (vendorWithoutOversizedProducts is null || filteredVendor.Products.Count > 0)
            {
                filteredVendors.Add(filteredVendor);
            }
        }

        if (logHiddenProducts)
        {
            // Logged even when nothing was hidden, so the count can be zero.
            _baseBackgroundServiceLogger.LogInformation($"Hidden {hiddenProductCount} WSUS catalog product(s) whose main installer exceeds {FileSystem.GetFormattedFileSize(maximumSize)}.");
        }

        return filteredVendors;
    }

    /// <summary>
    /// Uses a strict greater-than, so a main file exactly at the limit stays visible.
    /// </summary>
    private static bool IsOversizedForWsus(SoftwareDistributionPackage sdp, long maximumSize)
    {
        return sdp.GetMainFileSize() > maximumSize;
    }

    /// <summary>
    /// Returns the limit in bytes. It logs only when the raw registry text differs from the last
    /// value read, so repeated polling does not repeat the same message.
    /// </summary>
    private long GetConfiguredMaximumWsusInstallerSize()
    {
        string? configuredValue;
        try
        {
            // Trims the value, and maps a missing registry accessor or a missing value to an empty
            // string, which then falls back to the default.
            configuredValue = _registry?.GetRegistryValue(MaxWsusInstallerSizeMbRegKey)?.Trim() ?? string.Empty;
        }
        catch (Exception ex)
        {
            // The warning is written only when the previous read did not also fail. Clearing the
            // stored value records the failure, so consecutive failures log once.
            if (_lastWsusInstallerSizeRegistryValue is not null)
            {
                _baseBackgroundServiceLogger.LogWarning($"Could not read the {MaxWsusInstallerSizeMbRegKey} registry value, using the default WSUS installer size limit of {DefaultMaximumWsusInstallerSizeMb} MB. {ex.Message}");
            }
            _lastWsusInstallerSizeRegistryValue = null;
            return DefaultMaximumWsusInstallerSize;
        }

        // Ordinal comparison against the previous text. After a failure the previous text is null,
        // so even an empty value counts as changed and gets logged.
        var valueChanged = !string.Equals(configuredValue, _lastWsusInstallerSizeRegistryValue, StringComparison.Ordinal);
        _lastWsusInstallerSizeRegistryValue = configuredValue;

        var value = configuredValue ?? string.Empty;
        if (value.Length == 0)
        {
            if (valueChanged)
            {
                _baseBackgroundServiceLogger.LogInformation($"The {MaxWsusInstallerSizeMbRegKey} registry value is not set, using the default WSUS installer size limit of {DefaultMaximumWsusInstallerSizeMb} MB.");
            }
            return DefaultMaximumWsusInstallerSize;
        }

        // Parsing is culture-invariant. Non-numeric text, zero and negative values all fall back
        // to the default. For example, "0" or "-5" each give the default, while "+200" parses as
        // 200.
        if (!long.TryParse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out var configuredSizeMb) || configuredSizeMb <= 0)
        {
            if (valueChanged)
            {
                _baseBackgroundServiceLogger.LogWarning($"The {MaxWsusInstallerSizeMbRegKey} registry value '{value}' is not a positive whole number of megabytes, using the default WSUS installer size limit of {DefaultMaximumWsusInstallerSizeMb} MB.");
            }
            return DefaultMaximumWsusInstallerSize;
        }

        // Values above the default are refused, so the registry can only lower the limit and never
        // raise it.
        if (configuredSizeMb > DefaultMaximumWsusInstallerSizeMb)
        {
            if (valueChanged)
            {
                _baseBackgroundServiceLogger.LogWarning($"The {MaxWsusInstallerSizeMbRegKey} registry value of {configuredSizeMb} MB exceeds the WSUS maximum, using the default WSUS installer size limit of {DefaultMaximumWsusInstallerSizeMb} MB.");
            }
            return DefaultMaximumWsusInstallerSize;
        }

        if (valueChanged)
        {
            _baseBackgroundServiceLogger.LogInformation($"The {MaxWsusInstallerSizeMbRegKey} registry value lowers the WSUS installer size limit to {configuredSizeMb} MB.");
        }

        // For example, a registry value of "500" returns 500 times BytesPerMegabyte.
        return configuredSizeMb * BytesPerMegabyte;
    }

    /// <summary>
    /// Limits hash checking to the two files that matter for the current settings: the catalog cab
    /// and the supported-products source.
    /// </summary>
    private void SetHashFilterList()
    {
        var currentCoreSettings = _coreSettingsService.GetCoreSettings();

        // A non-blank LocalSdp setting takes priority over the trial flag when choosing the
        // catalog cab name.
        var catalogName =  !string.IsNullOrWhiteSpace(currentCoreSettings.LocalSdp) ? LocalCabFilename :
                           currentCoreSettings.UseTrialCatalog ? TrialCabFilename : CabFilename;

        var supportedProductsFilename = !string.IsNullOrWhiteSpace(_customSupportedProductsXml) ? CustomSupportedProductsXmlKey :
                                        currentCoreSettings.UseTrialCatalog ? SupportedProductsTrialFilename : SupportedProductsFilename;

        // When both current names are already present, the filter is left exactly as it is.
        if (_hashFilter.Contains(catalogName.ToUpperInvariant()) &&
            _hashFilter.Contains(supportedProductsFilename.ToUpperInvariant()))
        {
            return;
        }

        // Otherwise the filter is rebuilt to hold only these two upper-cased names, dropping names
        // from earlier settings.
        _hashFilter.Clear();
        _hashFilter.Add(supportedProductsFilename.ToUpperInvariant());
        _hashFilter.Add(catalogName.ToUpperInvariant());
    }

    // Centralized method to refresh package data
    private async Task RefreshPackageDataAsync(LicenseRetrievalCompleted? licenseRetrievalCompletedEvent = null, CancellationToken cancellationToken = default, bool forceProcessing = false, long? skipIfProcessedSinceGeneration = null)
    {
        // Serialises every processing pass, and the wait path in WaitForPackagesToBeReady blocks
        // on this same semaphore.
        await _processPackagesSemaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
        try
        {
            // The limit is read once here and used both to detect a change and to pass to
            // ProcessPackages, so both uses see the same value.
            var configuredWsusInstallerSize = GetConfiguredMaximumWsusInstallerSize();
            var wsusSizeLimitChanged = configuredWsusInstallerSize != Interlocked.Read(ref _maximumWsusInstallerSize);

            // If the caller observed its inputs change, another caller may already have processed them
            // while this caller waited for the semaphore. Skip the now redundant full WSUS reprocess in that case only.
            if (forceProcessing && skipIfProcessedSinceGeneration is { } observedGeneration &&
                Interlocked.Read(ref _processGeneration) != observedGeneration &&
                !wsusSizeLimitChanged &&
                !HasPendingChanges() &&
                !NeedsSettingsBasedRefresh() &&
                !await HaveHashesChanged(cancellationToken).ConfigureAwait(false))
            {
                _baseBackgroundServiceLogger.LogInformation("Skipping forced package processing - another caller processed packages after this caller's change check");
                // The early return still refreshes settings, as the wait-only path does.
                this.UpdateSettingsFromSupportedProducts();
                return;
            }

            var currentCoreSettings = _coreSettingsService.GetCoreSettings();
            var desiredCustomSupportedProductsXml = currentCoreSettings.CustomSupportedProducts ?? string.Empty;
            if (_customSupportedProductsXml != desiredCustomSupportedProductsXml)
            {
                if (!string.IsNullOrWhiteSpace(desiredCustomSupportedProductsXml))
                {
                    _baseBackgroundServiceLogger.LogInformation($"Using custom supported products from settings: {desiredCustomSupportedProductsXml}");
                }
                else if (!string.IsNullOrWhiteSpace(_customSupportedProductsXml))
                {
                    _baseBackgroundServiceLogger.LogInformation("Custom supported products cleared, reverting to standard catalog");
                }

                _customSupportedProductsXml = desiredCustomSupportedProductsXml;
            }

            SetHashFilterList();

            bool hasChanged;
            // Forcing marks every tracked file as changed, so anything that reads HasChanged
            // during this pass treats them all as changed.
            if (forceProcessing)
            {
                hasChanged = true;
                foreach (var timestamp in _timestamps.Values)
                {
                    timestamp.HasChanged = true;
                }
            }
            else
            {
                hasChanged = await HaveHashesChanged(cancellationToken).ConfigureAwait(false);
            }

            // Short-circuiting means LicenseEntitlementsHaveChanged, which replaces _license, runs
            // only for a license event that reports a refresh.
            var entitlementsChanged = licenseRetrievalCompletedEvent != null &&
                                      licenseRetrievalCompletedEvent.LicenseRefreshed &&
                                      LicenseEntitlementsHaveChanged(licenseRetrievalCompletedEvent.License);

            var productSelectionChanged = NeedsSettingsBasedRefresh();

            if (hasChanged || entitlementsChanged || productSelectionChanged || wsusSizeLimitChanged)
            {
                if (hasChanged)
                {
                    _baseBackgroundServiceLogger.LogInformation("Processing packages due to file changes");
                }

                if (entitlementsChanged)
                {
                    _baseBackgroundServiceLogger.LogInformation("Processing packages due to license changes");
                }

                if (productSelectionChanged)
                {
                    _baseBackgroundServiceLogger.LogInformation("Processing packages due to product selection changes");
                }

                if (wsusSizeLimitChanged)
                {
                    _baseBackgroundServiceLogger.LogInformation($"Processing packages due to a WSUS installer size limit change (now {FileSystem.GetFormattedFileSize(configuredWsusInstallerSize)})");
                }

                // Process packages
                await ProcessPackages(configuredWsusInstallerSize, cancellationToken).ConfigureAwait(false);
                // The generation advances only after ProcessPackages completes without throwing,
                // so a failed run never makes a waiting caller skip its own processing.
                Interlocked.Increment(ref _processGeneration);
            }
            else
            {
                _baseBackgroundServiceLogger.LogDebug("No changes detected, skipping package processing");
            }
        }
        catch (Exception ex)
        {
            // Unlike the wait methods, failures are logged and not rethrown, so callers awaiting
            // this method see it complete normally.
            _baseBackgroundServiceLogger.LogException($"while processing packages. Thread {Thread.CurrentThread.ManagedThreadId}", ex);
        }
        finally
        {
            // Reset timestamp flags
            try
            {
                // Runs on every path, including the skip and error paths, so changes flagged in
                // one pass are not reported again in the next.
                foreach (var timestamp in _timestamps.Values)
                {
                    timestamp.HasChanged = false;
                }
            }
            catch (Exception ex)
            {
                _baseBackgroundServiceLogger.LogException("while resetting timestamp flags", ex);
            }

            // Released last, after the flags are reset, so the next pass starts with clean flags.
            _processPackagesSemaphore.Release();
        }
    }

    /// <summary>
    /// Compares the subscription level, ID and limited-trial flag against the stored license, then
    /// stores the new one. Calling it twice with the same license therefore returns true at most
    /// once.
    /// </summary>
    private bool LicenseEntitlementsHaveChanged(License license)
    {
        var hasChanged = license.SubscriptionLevel != _license.SubscriptionLevel ||
                         license.ID != _license.ID ||
                         license.IsLimitedTrial != _license.IsLimitedTrial;
        _license = license;
        return hasChanged;
    }
}
