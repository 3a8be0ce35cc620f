using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Settings;
using TordeNia;

namespace AlroRex.Services;

/// <summary>
/// The unified product filter index: built with every package processing run, and anew on request
/// from the current caches, the settings' enabled products and the paused product flags.
/// </summary>
public partial class PackageService
{
    public async Task RebuildProductFilterIndexAsync(CancellationToken cancellationToken)
    {
        // Waits for a running package processing, which builds the index from the caches it writes.
        await _processPackagesSemaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
        try
        {
            BuildUnifiedFilterIndex(GetWsusSupportedProducts(Interlocked.Read(ref _maximumWsusInstallerSize)), _coreSettingsService.GetCoreSettings());
        }
        finally
        {
            _processPackagesSemaphore.Release();
        }
    }

    private void BuildUnifiedFilterIndex(List<Vendor> wsusProducts, CoreSettings settings)
    {
        var enabledProductIds = new HashSet<Guid>(settings.UpdatableApplications
            .Concat(settings.InstallableApplications)
            .Concat(settings.IntuneTenants.SelectMany(t => t.EnabledApplications.Concat(t.EnabledUpdates)))
            .Where(sp => sp.ProductId.HasValue)
            .Select(sp => sp.ProductId.Value));
        var pausedProductIds = new HashSet<Guid>(_coreSettingsService.GetAllProductsFlags()
            .Where(f => f.IsPaused && f.ObjectId.HasValue)
            .Select(f => f.ObjectId.Value));
        var index = _filterIndexBuilder.BuildUnified(wsusProducts,
            _supportedProductsService.SupportedProductsForInstallation,
            _supportedProductsService.SupportedProductsForIntuneApps,
            _supportedProductsService.SupportedProductsForIntuneUpdates,
            enabledProductIds, pausedProductIds);
        // Each build gets its own id, which newfilteravailable compares with the caller's.
        index.SetId(Guid.NewGuid());
        _unifiedFilterIndex = index;
    }
}
