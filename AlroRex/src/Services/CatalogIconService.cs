/*
 * Downloads catalog icons only for URLs that appear as an IconURL in the supported-products
 * catalog, so a URL supplied by a caller alone is never fetched. GetCatalogIconAsync checks the
 * URL against an ordinal set built from each vendor's products' display info. That set is cached
 * per catalog list instance and rebuilt when the products service returns a different list.
 * Accepted URLs are fetched under a 30-second timeout linked to the caller's token, and the body
 * is streamed into memory under a 5 MiB cap. Refusals, non-success statuses and empty bodies log a
 * warning and return null.
 */
using System;
using System.Collections.Immutable;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Provides catalog icons without allowing the service to act as an arbitrary HTTP proxy.
    /// The fetch is constrained to URLs already referenced by the supported-products
    /// catalog – see <see cref="ISupportedProductsService"/>.
    /// </summary>
    public class CatalogIconService : ICatalogIconService
    {
        /// <summary>
        /// 5,242,880 bytes, checked against the advertised Content-Length and again against the
        /// bytes actually read.
        /// </summary>
        private const int MaxIconBytes = 5 * 1024 * 1024;
        /// <summary>
        /// Linked with the caller's token, so whichever fires first cancels the request and the
        /// body read; cancellation surfaces as an exception, not as null.
        /// </summary>
        private static readonly TimeSpan DownloadTimeout = TimeSpan.FromSeconds(30);
        private readonly HttpClient _httpClient;
        private readonly ISupportedProductsService _supportedProductsService;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// Pairs the catalog list reference with its URL set; it is read without the lock and
        /// replaced whole under _allowedIconUrlsLock.
        /// </summary>
        private AllowedIconUrlsCache _allowedIconUrlsCache;
        private readonly object _allowedIconUrlsLock = new object();

        public CatalogIconService(HttpClient httpClient, ISupportedProductsService supportedProductsService, ILoggerFactory loggerFactory = null)
        {
            _httpClient = httpClient;
            _supportedProductsService = supportedProductsService;
            // Without a factory _logger stays null and every log call below is skipped through the
            // null-conditional operator.
            _logger = loggerFactory?.CreateInstance("CatalogIconService");
        }

        /// <inheritdoc />
        public bool IsKnownCatalogIconUrl(string iconUrl)
        {
            // With no products service there is no allow list, so every URL is refused.
            if (string.IsNullOrWhiteSpace(iconUrl) || _supportedProductsService == null)
            {
                return false;
            }

            // The match is exact and ordinal, so a URL differing in case, a trailing slash or
            // surrounding spaces is refused.
            return GetAllowedIconUrls().Contains(iconUrl);
        }

        /// <inheritdoc />
        public async Task<byte[]> GetCatalogIconAsync(string iconUrl, CancellationToken cancellationToken)
        {
            if (!IsKnownCatalogIconUrl(iconUrl))
            {
                _logger?.LogWarning($"Refusing to download icon '{iconUrl}' because it is not referenced by the supported products catalog.");
                return null;
            }

            // Reading only the headers first lets the status and length checks reject a response
            // before its body is buffered.
            using (var timeoutSource = new CancellationTokenSource(DownloadTimeout))
            using (var linkedSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeoutSource.Token))
            using (var response = await _httpClient.GetAsync(iconUrl, HttpCompletionOption.ResponseHeadersRead, linkedSource.Token).ConfigureAwait(false))
            {
                if (!response.IsSuccessStatusCode)
                {
                    _logger?.LogWarning($"Catalog icon '{iconUrl}' could not be downloaded: HTTP {(int)response.StatusCode} ({response.ReasonPhrase}).");
                    return null;
                }

                if (response.Content == null)
                {
                    _logger?.LogWarning($"Catalog icon '{iconUrl}' returned an empty body.");
                    return null;
                }

                // ContentLength is nullable and a null compares as not greater, so a missing
                // header falls through to the streaming cap.
                if (response.Content.Headers.ContentLength > MaxIconBytes)
                {
                    _logger?.LogWarning($"Catalog icon '{iconUrl}' was refused because it reports {response.Content.Headers.ContentLength} bytes, beyond the {MaxIconBytes} byte icon limit.");
                    return null;
                }

                // The explicit stream cap remains because icons may be chunked or omit
                // Content-Length, so the advertised content length is only a cheap early
                // rejection and not the enforcement.
                var iconBytes = await ReadIconBytesAsync(response.Content, linkedSource.Token).ConfigureAwait(false);
                // Null here means the cap was exceeded, which is distinct from a zero-length
                // array.
                if (iconBytes == null)
                {
                    _logger?.LogWarning($"Catalog icon '{iconUrl}' was refused because it exceeded the {MaxIconBytes} byte icon limit.");
                    return null;
                }

                if (iconBytes.Length == 0)
                {
                    _logger?.LogWarning($"Catalog icon '{iconUrl}' returned an empty body.");
                    return null;
                }

                _logger?.LogDebug($"Downloaded catalog icon '{iconUrl}' ({iconBytes.Length} bytes) on behalf of the console.");
                return iconBytes;
            }
        }

        /// <summary>
        /// Reads at most <see cref="MaxIconBytes"/> from the already-successful
        /// HttpClient response, then stops without first buffering an oversized body.
        /// </summary>
        private static async Task<byte[]> ReadIconBytesAsync(HttpContent content, CancellationToken cancellationToken)
        {
            // The caller has already rejected lengths above MaxIconBytes, so the cast fits;
            // without the header the stream starts empty and grows.
            int initialCapacity = content.Headers.ContentLength.HasValue
                ? (int)content.Headers.ContentLength.Value
                : 0;

            using (var source = await content.ReadAsStreamAsync().ConfigureAwait(false))
            using (var destination = new MemoryStream(initialCapacity))
            {
                var buffer = new byte[81920];
                while (true)
                {
                    int remaining = MaxIconBytes - (int)destination.Length;
                    // Asking for up to one byte more than remains makes an overrun detectable.
                    // With 10 bytes left, 11 are requested. At exactly 5,242,880 bytes, 1 is
                    // requested, and any byte returned makes read (1) exceed remaining (0).
                    int read = await source.ReadAsync(buffer, 0, Math.Min(buffer.Length, remaining + 1), cancellationToken).ConfigureAwait(false);
                    if (read == 0)
                    {
                        // End of stream within the cap; an empty body yields a zero-length array,
                        // which the caller rejects.
                        return destination.ToArray();
                    }

                    if (read > remaining)
                    {
                        return null;
                    }

                    destination.Write(buffer, 0, read);
                }
            }
        }

        /// <summary>
        /// The set of icon URLs the console will serve, built from the catalog this
        /// service can see.  It is cached per concrete catalog snapshot and rebuilt
        /// when <see cref="ISupportedProductsService.SupportedProducts"/> yields a new
        /// snapshot.
        /// </summary>
        private ImmutableHashSet<string> GetAllowedIconUrls()
        {
            var vendors = _supportedProductsService.SupportedProducts;
            // The fast path compares the list by reference, not by contents, so a new list holding
            // the same URLs still triggers one rebuild.
            var cache = System.Threading.Volatile.Read(ref _allowedIconUrlsCache);
            if (cache != null && ReferenceEquals(cache.Source, vendors))
            {
                return cache.Urls;
            }

            lock (_allowedIconUrlsLock)
            {
                // Re-read under the lock because another thread may already have built the set for
                // this same snapshot.
                cache = _allowedIconUrlsCache;
                if (cache == null || !ReferenceEquals(cache.Source, vendors))
                {
                    cache = new AllowedIconUrlsCache(vendors, BuildAllowedIconUrls(vendors));
                    // Publishes the fully constructed cache so lock-free readers on the fast path
                    // see it.
                    System.Threading.Volatile.Write(ref _allowedIconUrlsCache, cache);
                    _logger?.LogDebug($"Built the catalog icon allow list with {cache.Urls.Count} distinct icon URL(s).");
                }

                return cache.Urls;
            }
        }

        /// <summary>
        /// Null vendors, products or display info are skipped, blank URLs are left out, and
        /// duplicates collapse into one set entry.
        /// </summary>
        private static ImmutableHashSet<string> BuildAllowedIconUrls(ImmutableList<Vendor> vendors)
        {
            var builder = ImmutableHashSet.CreateBuilder<string>(StringComparer.Ordinal);

            if (vendors == null)
            {
                return builder.ToImmutable();
            }

            foreach (var vendor in vendors)
            {
                if (vendor?.Products == null)
                {
                    continue;
                }

                foreach (var product in vendor.Products)
                {
                    if (product?.DisplayInfoCollection == null)
                    {
                        continue;
                    }

                    foreach (var displayInfo in product.DisplayInfoCollection)
                    {
                        var iconUrl = displayInfo?.IconURL;
                        if (!string.IsNullOrWhiteSpace(iconUrl))
                        {
                            builder.Add(iconUrl);
                        }
                    }
                }
            }

            return builder.ToImmutable();
        }

        /// <summary>
        /// Holding the source and URLs in one object swapped as a unit means a reader never pairs
        /// one snapshot's reference with another's URLs.
        /// </summary>
        private sealed class AllowedIconUrlsCache
        {
            public AllowedIconUrlsCache(ImmutableList<Vendor> source, ImmutableHashSet<string> urls)
            {
                Source = source;
                Urls = urls;
            }

            public ImmutableList<Vendor> Source { get; }
            public ImmutableHashSet<string> Urls { get; }
        }
    }
}
