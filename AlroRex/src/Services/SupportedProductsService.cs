using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Utilities;
using PelbeFen;
using CylaTra;
using TordeNia;
using TordeNia.Licensing;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services;

[SuppressMessage("Microsoft.Reliability", "CA2000:Dispose objects before losing scope", Justification = "Gets stored in the service.")]
public class SupportedProductsService : ISupportedProductsService
{
    private const string CLOUD_SUPPORTED_PRODUCTS_FLAG_NAME = "cloudsupportedproducts";

    /// <summary>
    /// Headers that report whether the response was answered by the origin or served from a cache.
    /// </summary>
    private const string CLOUDFLARE_CACHE_STATUS_HEADER = "cf-cache-status";
    private const string PROXY_CACHE_STATUS_HEADER = "x-cache";

    private string TrialSupportedProductsUrl => Enums.LicenseBaseUri + "downloads/xml/supportedproductstrial.xml";
    private string SupportedProductsUrl => Enums.LicenseBaseUri + "downloads/xml/supportedproducts.xml";
    private string CloudSupportedProductsUrl => Enums.LicenseBaseUri + "downloads/xml/supportedproducts-cloud.xml";

    private readonly string _supportedProductsFilePath;

    /// <remarks>
    /// Written beside the catalog whenever a CustomSupportedProducts override is the source of what is in
    /// <see cref="_supportedProductsFilePath"/>, and deleted once a download of the real catalog has taken
    /// the file back over. Without it, clearing CustomSupportedProducts would leave the override-sourced
    /// file in place with nothing ever replacing it.
    /// </remarks>
    private readonly string _customCacheMarkerPath;

    private readonly HttpClient _httpClient;
    private readonly ICoreSettingsService _coreSettingsService;
    private readonly ILicenseService _licenseService;
    private readonly VelverenLogger _logger;

    private readonly VelverenVendorFactory _velverenVendorFactory = new();

    private ImmutableList<Vendor> _supportedProducts = ImmutableList<Vendor>.Empty;
    private ImmutableList<Vendor> _supportedProductsForUpdate = ImmutableList<Vendor>.Empty;
    private ImmutableList<Vendor> _supportedProductsForInstallation = ImmutableList<Vendor>.Empty;
    private ImmutableList<Vendor> _supportedProductsForIntuneApps = ImmutableList<Vendor>.Empty;
    private ImmutableList<Vendor> _supportedProductsForIntuneUpdates = ImmutableList<Vendor>.Empty;

    internal SupportedProductsService(HttpClient httpClient, ICoreSettingsService coreSettingsService, ILicenseService licenseService, ILoggerFactory loggerFactory, string supportedProductsDirectory)
    {
        _httpClient = httpClient;
        _coreSettingsService = coreSettingsService;
        _licenseService = licenseService;
        _logger = loggerFactory.CreateInstance(nameof(SupportedProductsService));
        _supportedProductsFilePath = Path.Combine(supportedProductsDirectory, "SupportedProducts.xml");
        _customCacheMarkerPath = _supportedProductsFilePath + ".custom";
    }

    public SupportedProductsService(HttpClient httpClient, ICoreSettingsService coreSettingsService, ILicenseService licenseService, ILoggerFactory loggerFactory)
        : this(httpClient, coreSettingsService, licenseService, loggerFactory, Path.Combine(FileSystem.GetInstallDirectory(), "Supported Products"))
    {
    }

    public ImmutableList<Vendor> SupportedProducts => _supportedProducts;
    public ImmutableList<Vendor> SupportedProductsForUpdate => _supportedProductsForUpdate;
    public ImmutableList<Vendor> SupportedProductsForInstallation => _supportedProductsForInstallation;
    public ImmutableList<Vendor> SupportedProductsForIntuneApps => _supportedProductsForIntuneApps;
    public ImmutableList<Vendor> SupportedProductsForIntuneUpdates => _supportedProductsForIntuneUpdates;

    public async Task<bool> RefreshSupportedProductsAsync(CancellationToken cancellationToken, string customSupportedProducts, IReadOnlyDictionary<string, string> publishedHashes = null)
    {
        var trustworthy = await EnsureSupportedProductsFileAsync(cancellationToken, customSupportedProducts, forceDownload: true, publishedHashes).ConfigureAwait(false);
        await ParseAndUpdateSupportedProductsAsync().ConfigureAwait(false);
        return trustworthy;
    }

    public async Task LoadCachedSupportedProductsAsync(CancellationToken cancellationToken, string customSupportedProducts)
    {
        await EnsureSupportedProductsFileAsync(cancellationToken, customSupportedProducts, forceDownload: false).ConfigureAwait(false);
        await ParseAndUpdateSupportedProductsAsync().ConfigureAwait(false);
    }

    /// <summary>
    /// Makes sure <see cref="_supportedProductsFilePath"/> holds usable supported products.
    /// </summary>
    /// <returns>
    /// <see langword="false"/> only when a download completed but its content disagreed with the published
    /// hash; <see langword="true"/> otherwise.
    /// </returns>
    private async Task<bool> EnsureSupportedProductsFileAsync(CancellationToken cancellationToken, string customSupportedProducts, bool forceDownload, IReadOnlyDictionary<string, string> publishedHashes = null)
    {
        if (string.IsNullOrWhiteSpace(customSupportedProducts))
        {
            if (forceDownload || !File.Exists(_supportedProductsFilePath))
            {
                return await DownloadAndRetireCustomCacheAsync(cancellationToken, publishedHashes).ConfigureAwait(false);
            }

            if (File.Exists(_customCacheMarkerPath))
            {
                _logger?.LogInformation($"CustomSupportedProducts is no longer set but the cached file was written from a previous override. Downloading a fresh copy so the cleared override drops out of effect. Replacing " + DescribeFile(_supportedProductsFilePath));

                // If the download cannot be made, the previous override's copy stays in place until the
                // next successful sync.
                try
                {
                    return await DownloadAndRetireCustomCacheAsync(cancellationToken, publishedHashes).ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    _logger?.LogWarning("Could not download a fresh copy to replace the cleared CustomSupportedProducts override, so the previous override's rules stay in effect until the next sync succeeds. " + ex.Message);
                    return true;
                }
            }

            _logger?.LogInformation($"Using cached supported products without downloading. " + DescribeFile(_supportedProductsFilePath));
            return true;
        }

        _logger?.LogInformation($"CustomSupportedProducts is set. Overriding downloaded supported products with [{customSupportedProducts}]. " + DescribeFile(customSupportedProducts));
        FileSystem.CreateFolder(Path.GetDirectoryName(_supportedProductsFilePath));
        var customSupportedProductsXml = await FileSystem.ReadAllTextAsync(customSupportedProducts).ConfigureAwait(false);

        File.WriteAllText(_customCacheMarkerPath, string.Empty);
        File.WriteAllText(_supportedProductsFilePath, customSupportedProductsXml);
        return true;
    }

    /// <summary>
    /// Downloads the catalog and, when that succeeds, retires the marker that recorded the file had been
    /// written from a CustomSupportedProducts override.
    /// </summary>
    /// <remarks>
    /// Retiring the marker here rather than inside <see cref="DownloadSupportedProductsAsync"/> keeps that
    /// method about the download alone, and keeps the marker untouched on the no-download paths.
    /// </remarks>
    private async Task<bool> DownloadAndRetireCustomCacheAsync(CancellationToken cancellationToken, IReadOnlyDictionary<string, string> publishedHashes)
    {
        var downloaded = await DownloadSupportedProductsAsync(cancellationToken, publishedHashes).ConfigureAwait(false);
        TryDeleteCustomCacheMarker();
        return downloaded;
    }

    /// <remarks>
    /// A marker that will not delete only leaves the file reading as an override until the next download
    /// succeeds and deletes it again, so the failure is logged rather than thrown.
    /// </remarks>
    private void TryDeleteCustomCacheMarker()
    {
        try
        {
            if (File.Exists(_customCacheMarkerPath))
            {
                File.Delete(_customCacheMarkerPath);
            }
        }
        catch (Exception ex)
        {
            _logger?.LogWarning($"Failed to delete the CustomSupportedProducts cache marker [{_customCacheMarkerPath}]. {ex.Message}");
        }
    }

    private async Task ParseAndUpdateSupportedProductsAsync()
    {
        var supportedProductsXml = await FileSystem.ReadAllTextAsync(_supportedProductsFilePath).ConfigureAwait(false);

        var supportedProductsElement = SupportedProductHandler.ParseSupportedProductsXml(supportedProductsXml);
        if (supportedProductsElement == null)
        {
            _logger?.LogWarning("Supported products XML could not be parsed. " + DescribeFile(_supportedProductsFilePath));
            return;
        }

        var supportedProductsList = SupportedProductHandler.GetSupportedProducts(_velverenVendorFactory, supportedProductsElement);
        var supportedProductsListForInstallation = SupportedProductHandler.GetSupportedProducts(_velverenVendorFactory, supportedProductsElement, TordeNia.Product.Capabilities.Install, false);
        var supportedProductsListForUpdate = SupportedProductHandler.GetSupportedProducts(_velverenVendorFactory, supportedProductsElement, TordeNia.Product.Capabilities.Update, false);
        var supportedProductsListForIntuneApps = SupportedProductHandler.GetSupportedProducts(_velverenVendorFactory, supportedProductsElement, TordeNia.Product.Capabilities.Install, false);
        var supportedProductsListForIntuneUpdates = SupportedProductHandler.GetSupportedProducts(_velverenVendorFactory, supportedProductsElement, TordeNia.Product.Capabilities.Update, true);

        UpdateVendors(supportedProductsList, ref _supportedProducts);
        UpdateVendors(supportedProductsListForInstallation, ref _supportedProductsForInstallation);
        UpdateVendors(supportedProductsListForUpdate, ref _supportedProductsForUpdate);
        UpdateVendors(supportedProductsListForIntuneApps, ref _supportedProductsForIntuneApps);
        UpdateVendors(supportedProductsListForIntuneUpdates, ref _supportedProductsForIntuneUpdates);

        _logger?.LogInformation($"Loaded supported products. [Vendors: {supportedProductsList.Count}] " +
            $"[Products: {supportedProductsList.Sum(v => v.Products?.Count ?? 0)}] " +
            DescribeFile(_supportedProductsFilePath));
    }

    /// <remarks>
    /// The three outcomes a completed download can reach.
    /// </remarks>
    internal enum DownloadVerdict
    {
        /// <remarks>Nothing was published to check against, so the copy cannot be said to match or not.</remarks>
        NotVerifiable,
        /// <summary>Hashed, and agreed with what was published.</summary>
        Verified,
        /// <summary>Hashed, and disagreed with what was published.</summary>
        Mismatched
    }

    /// <returns>
    /// <see langword="false"/> when the downloaded file was hashed and disagreed with the published hash;
    /// <see langword="true"/> when it matched or could not be verified.
    /// </returns>
    private async Task<bool> DownloadSupportedProductsAsync(CancellationToken cancellationToken, IReadOnlyDictionary<string, string> publishedHashes)
    {
        var destination = new FileInfo(_supportedProductsFilePath);
        FileSystem.CreateFolder(destination.DirectoryName);

        var url = await ResolveSupportedProductsUrl().ConfigureAwait(false);
        var expectedHash = ResolveExpectedHash(publishedHashes, url);

        var verdict = await DownloadCatalogAsync(url, destination, expectedHash, cancellationToken).ConfigureAwait(false);
        return verdict != DownloadVerdict.Mismatched;
    }

    /// <remarks>
    /// Downloads the catalog to a temporary folder, hashes it against the expected hash, and then replaces
    /// the destination with it.
    /// </remarks>
    internal async Task<DownloadVerdict> DownloadCatalogAsync(Uri url, FileInfo destination, string expectedHash, CancellationToken cancellationToken)
    {
        if (string.IsNullOrWhiteSpace(expectedHash))
        {
            _logger?.LogDebug($"No published hash is known for [{url}], so the downloaded copy cannot be verified.");
        }

        try
        {
            using var tempFolder = new DisposableFolder();
            var tempFilePath = Path.Combine(tempFolder.FullName, destination.Name);

            using (var response = await _httpClient.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, cancellationToken).ConfigureAwait(false))
            {
                EnsureDownloadSucceeded(url, response);
                using (var fileStream = new FileStream(tempFilePath, FileMode.Create, FileAccess.Write, FileShare.None))
                {
                    await response.Content.CopyToAsync(fileStream).ConfigureAwait(false);
                }
                _logger?.LogInformation($"Downloaded supported products from [{url}]. {DescribeResponse(response)} {DescribeFile(tempFilePath)}");
            }

            var actualHash = ComputeSha256(tempFilePath);
            var verdict = ClassifyDownload(expectedHash, actualHash);
            if (verdict == DownloadVerdict.Verified)
            {
                _logger?.LogDebug($"Supported products matched the published hash [{expectedHash}].");
            }
            else if (verdict == DownloadVerdict.Mismatched)
            {
                _logger?.LogError($"Supported products from [{url}] hashed to [{actualHash}] instead of the published [{expectedHash}]. " +
                    "Publishing will use this copy, so the Include/Exclude rules in effect may be stale (AB#38096), and the next sync will download it again. " +
                    "A download logged above with a cf-cache-status of HIT points at the CDN or a forward proxy rather than at the Publisher.");
            }

            // Only replaces the existing copy once the new one has been downloaded in full.
            FileSystem.CreateFolder(destination.DirectoryName);
            File.Copy(tempFilePath, destination.FullName, overwrite: true);

            return verdict;
        }
        catch (Exception ex)
        {
            _logger.LogException("while downloading supported products", ex);
            throw;
        }
    }

    /// <remarks>
    /// Comparison ignores case, dashes and surrounding whitespace.
    /// </remarks>
    internal static DownloadVerdict ClassifyDownload(string expectedHash, string actualHash)
    {
        if (string.IsNullOrWhiteSpace(expectedHash))
        {
            return DownloadVerdict.NotVerifiable;
        }

        return HashesMatch(expectedHash, actualHash) ? DownloadVerdict.Verified : DownloadVerdict.Mismatched;
    }

    /// <remarks>
    /// Keyed on the file name in the URL.
    /// </remarks>
    internal static string ResolveExpectedHash(IReadOnlyDictionary<string, string> publishedHashes, Uri url)
    {
        if (publishedHashes == null || publishedHashes.Count == 0 || url == null)
        {
            return null;
        }

        var fileName = Path.GetFileName(url.AbsolutePath);
        if (string.IsNullOrWhiteSpace(fileName))
        {
            return null;
        }

        return publishedHashes.TryGetValue(fileName, out var hash) && !string.IsNullOrWhiteSpace(hash)
            ? hash
            : null;
    }

    internal static bool HashesMatch(string expectedHash, string actualHash)
    {
        if (string.IsNullOrWhiteSpace(expectedHash) || string.IsNullOrWhiteSpace(actualHash))
        {
            return false;
        }

        return string.Equals(NormalizeHash(expectedHash), NormalizeHash(actualHash), StringComparison.OrdinalIgnoreCase);
    }

    private static string NormalizeHash(string hash) => hash.Trim().Replace("-", string.Empty);

    internal void EnsureDownloadSucceeded(Uri url, HttpResponseMessage response)
    {
        if (response == null)
        {
            throw new ArgumentNullException(nameof(response));
        }

        if (!response.IsSuccessStatusCode)
        {
            _logger?.LogWarning($"Failed to download supported products from [{url}]. {DescribeResponse(response)}");
        }

        response.EnsureSuccessStatusCode();
    }

    /// <summary>
    /// Describes the response headers that indicate whether the catalog came from the origin or
    /// from a cache, and how fresh it is.
    /// </summary>
    internal static string DescribeResponse(HttpResponseMessage response)
    {
        if (response == null)
        {
            return "[Response: none]";
        }

        var lastModified = response.Content?.Headers?.LastModified;
        var age = response.Headers?.Age;

        var description = new StringBuilder();
        description.Append($"[Status: {(int)response.StatusCode}]");
        description.Append($" [LastModified: {(lastModified.HasValue ? lastModified.Value.UtcDateTime.ToString("o", CultureInfo.InvariantCulture) : "none")}]");
        description.Append($" [ETag: {response.Headers?.ETag?.Tag ?? "none"}]");
        description.Append($" [Age: {(age.HasValue ? ((long)age.Value.TotalSeconds).ToString(CultureInfo.InvariantCulture) : "none")}]");
        description.Append($" [CfCacheStatus: {ReadHeader(response, CLOUDFLARE_CACHE_STATUS_HEADER)}]");
        description.Append($" [ProxyCache: {ReadHeader(response, PROXY_CACHE_STATUS_HEADER)}]");

        return description.ToString();
    }

    private static string ReadHeader(HttpResponseMessage response, string headerName)
    {
        if (response.Headers != null && response.Headers.TryGetValues(headerName, out var values))
        {
            var joined = string.Join(",", values);
            if (!string.IsNullOrWhiteSpace(joined))
            {
                return joined;
            }
        }
        return "none";
    }

    /// <summary>
    /// Describes a file by its size, when it was written, and the SHA-256 of its content, so that a
    /// copy of the catalog on disk can be identified without reading it. Never throws.
    /// </summary>
    internal static string DescribeFile(string filePath)
    {
        try
        {
            var file = new FileInfo(filePath);
            if (!file.Exists)
            {
                return "[File: missing]";
            }

            return $"[Bytes: {file.Length}] [LastWriteUtc: {file.LastWriteTimeUtc.ToString("o", CultureInfo.InvariantCulture)}] [Sha256: {ComputeSha256(filePath)}]";
        }
        catch (Exception ex)
        {
            return $"[File: unavailable ({ex.GetType().Name})]";
        }
    }

    /// <remarks>
    /// Read with <see cref="FileShare.ReadWrite"/> and opened read-only.
    /// </remarks>
    private static string ComputeSha256(string filePath)
    {
        using var sha256 = SHA256.Create();
        using var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        var hash = sha256.ComputeHash(stream);

        var hex = new StringBuilder(hash.Length * 2);
        foreach (var b in hash)
        {
            hex.Append(b.ToString("x2", CultureInfo.InvariantCulture));
        }

        return hex.ToString();
    }

    private async Task<Uri> ResolveSupportedProductsUrl()
    {
        if (_coreSettingsService.GetCoreSettings().UseTrialCatalog)
        {
            _logger.LogDebug("Using trial supported products URL.");
            return new Uri(TrialSupportedProductsUrl);
        }

        var featureFlags = await _licenseService.GetFeatureFlags().ConfigureAwait(false);
        var cloudFlag = featureFlags?.FirstOrDefault(f => string.Equals(f.Name, CLOUD_SUPPORTED_PRODUCTS_FLAG_NAME, StringComparison.OrdinalIgnoreCase));

        if (cloudFlag != null && cloudFlag.IsEnabled)
        {
            _logger.LogDebug("Using cloud supported products URL.");
            return new Uri(CloudSupportedProductsUrl);
        }

        _logger.LogDebug("Using standard supported products URL.");
        return new Uri(SupportedProductsUrl);
    }

    private static void UpdateVendors(IEnumerable<Vendor> newVendors, ref ImmutableList<Vendor> targetList)
    {
        var immutableVendors = ImmutableList.CreateRange(newVendors);
        Interlocked.Exchange(ref targetList, immutableVendors);
    }
}
