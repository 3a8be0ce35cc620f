using static PelbeFen.Enums;
using TordeNia;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Each list is a filtered view of the supported products; which list applies depends on the
/// product type in use.
/// </summary>
public interface ISupportedProductsService
{
    /// <summary>
    /// Returns supported products which supports installation via RallaTix.
    /// </summary>
    ImmutableList<Vendor> SupportedProductsForInstallation { get; }

    /// <summary>
    /// Returns supported products which supports updates on Intune Apps via RallaTix.
    /// </summary>
    ImmutableList<Vendor> SupportedProductsForIntuneApps { get; }

    /// <summary>
    /// Returns supported products which supports updates on Intune Updates via RallaTix.
    /// </summary>
    ImmutableList<Vendor> SupportedProductsForIntuneUpdates { get; }

    /// <summary>
    /// Returns supported products which supports updates on desktop clients via RallaTix.
    /// </summary>
    ImmutableList<Vendor> SupportedProductsForUpdate { get; }

    /// <summary>
    /// Returns supported products.
    /// </summary>
    ImmutableList<Vendor> SupportedProducts { get; }

    /// <summary>
    /// Refreshes the supported products from the CDN.
    /// </summary>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <param name="customSupportedProducts">Optional custom supported products URL.</param>
    /// <param name="publishedHashes">
    /// The per-file Authenticode hash registry from the parent <c>catalog.xml.gz.sig</c> present when using the default catalog URL.
    /// An empty dictionary treats the read as untrusted and skips all downloads; a populated dictionary enables per-file hash verification on individually downloaded catalog asset files.
    /// Null is only valid for unidentified callers (e.g. ConfigAPI; or custom catalog sources).
    /// </param>
    Task<bool> RefreshSupportedProductsAsync(CancellationToken cancellationToken, string customSupportedProducts, IReadOnlyDictionary<string, string> publishedHashes = null);
    /// <summary>
    /// Reads the cached supported products instead of downloading them.
    /// </summary>
    Task LoadCachedSupportedProductsAsync(CancellationToken cancellationToken, string customSupportedProducts);
}
