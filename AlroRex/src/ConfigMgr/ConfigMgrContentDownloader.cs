/*
 * Mirrors one package's files from a distribution point web server into a local folder tree,
 * downloading only files that are missing locally or whose size differs. Configure must run first
 * to set the host, scheme and port. SyncPackageAsync then reads the package INI to get a content
 * ID and walks the HTML directory listings under that ID depth first, building a map from file URI
 * to size. Each mapped file is copied to destinationRoot\packageName under the same relative path.
 * Every step logs failures and rethrows, except parsing the content ID, which logs and yields
 * null.
 */
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using System;
using System.IO;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigMgr
{
    /// <summary>
    /// Connection settings for a distribution point.
    /// </summary>
    public sealed class DistributionPointSettings
    {
        public DistributionPointSettings(string hostname)
        {
            Hostname = hostname ?? throw new ArgumentNullException(nameof(hostname));
        }

        public string Hostname { get; }

        /// <summary>
        /// Selects https instead of http for every URI built from these settings.
        /// </summary>
        public bool UseSsl { get; set; }

        /// <summary>
        /// Null leaves the UriBuilder port unset, so the scheme's default port is used.
        /// </summary>
        public int? Port { get; set; }
    }

    /// <summary>
    /// Mirrors ConfigMgr distribution point content into a local folder tree.
    /// </summary>
    public sealed class ConfigMgrContentDownloader : IConfigMgrContentDownloader
    {
        /// <summary>
        /// Captures the lazily matched text of each double-quoted href in an anchor tag whose href
        /// is the only attribute; single-quoted or extra attributes are not matched.
        /// </summary>
        private static readonly Regex LinkRegex = new Regex("<a href=\"(?<href>.+?)\">", RegexOptions.Compiled | RegexOptions.IgnoreCase);

        private readonly HttpClient _httpClient;
        /// <summary>
        /// Written by Configure and read by every URI build; while null, BuildDpUri and
        /// SyncPackageAsync throw InvalidOperationException.
        /// </summary>
        private DistributionPointSettings _currentSettings;
        private readonly VelverenLogger _logger;

        public ConfigMgrContentDownloader(HttpClient httpClient, ILoggerFactory loggerFactory)
        {
            _httpClient = httpClient ?? throw new ArgumentNullException(nameof(httpClient));
            _logger = loggerFactory.CreateInstance(nameof(ConfigMgrContentDownloader));
        }

        public void Configure(DistributionPointSettings settings)
        {
            _currentSettings = settings ?? throw new ArgumentNullException(nameof(settings));
            _logger.LogDebug($"[ConfigMgrContentDownloader] Configured for DP host '{settings.Hostname}' (SSL={settings.UseSsl}, Port={settings.Port?.ToString() ?? "default"})");
        }

        private Uri BuildDpUri(string path)
        {
            if (_currentSettings == null)
                throw new InvalidOperationException("Downloader not configured.");

            var scheme = _currentSettings.UseSsl ? "https" : "http";
            var builder = new UriBuilder
            {
                Scheme = scheme,
                Host = _currentSettings.Hostname,
                Path = path.StartsWith("/") ? path : "/" + path
            };

            if (_currentSettings.Port.HasValue)
            {
                builder.Port = _currentSettings.Port.Value;
            }

            return builder.Uri;
        }

        private static Uri EnsureDirectoryUri(Uri uri)
        {
            if (!uri.AbsoluteUri.EndsWith("/", StringComparison.Ordinal))
            {
                return new Uri(uri.AbsoluteUri + "/");
            }

            return uri;
        }

        public async Task SyncPackageAsync(string packageName, string destinationRoot, CancellationToken cancellationToken = default)
        {
            if (_currentSettings == null)
                throw new InvalidOperationException("Downloader not configured. Call Configure() first.");

            if (string.IsNullOrWhiteSpace(packageName))
                throw new ArgumentException("Package name must be provided.", nameof(packageName));

            if (string.IsNullOrWhiteSpace(destinationRoot))
                throw new ArgumentException("Destination root must be provided.", nameof(destinationRoot));

            _logger.LogInformation($"[ConfigMgrContentDownloader] Starting sync for package '{packageName}' to '{destinationRoot}' (DP={_currentSettings.Hostname}, SSL={_currentSettings.UseSsl}, Port={_currentSettings.Port?.ToString() ?? "default"})");

            try
            {
                // The INI for the package sits at a fixed path on the server; its body supplies
                // the folder name used for content.
                var iniUri = BuildDpUri($"SMS_DP_SMSPKG$/PkgLib/{packageName}.INI");
                var contentId = await GetContentIdAsync(iniUri, cancellationToken).ConfigureAwait(false);

                if (string.IsNullOrWhiteSpace(contentId))
                {
                    throw new InvalidOperationException($"Package INI for '{packageName}' did not expose a content ID.");
                }

                _logger.LogDebug($"[ConfigMgrContentDownloader] Resolved content ID '{contentId}' for package '{packageName}'");

                // The trailing slash matters later, because MakeRelativeUri on a folder URI yields
                // paths inside that folder.
                var contentRoot = EnsureDirectoryUri(BuildDpUri($"SMS_DP_SMSPKG$/{contentId}/"));
                var manifest = await BuildDownloadManifestAsync(contentRoot, cancellationToken).ConfigureAwait(false);

                _logger.LogDebug($"[ConfigMgrContentDownloader] Manifest built with {manifest.Count} entries for package '{packageName}'");

                var packageRoot = Path.GetFullPath(Path.Combine(destinationRoot, packageName));
                // Ending the prefix with a separator keeps a sibling such as dest\pkg2 from
                // passing the StartsWith check meant for dest\pkg.
                var packageRootPrefix = packageRoot.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal)
                    ? packageRoot
                    : packageRoot + Path.DirectorySeparatorChar;

                var downloaded = 0;
                foreach (var kvp in manifest)
                {
                    var sourceUri = kvp.Key;
                    // Both URIs are forced to http only for this comparison, so a scheme mismatch
                    // between the root and a file does not make MakeRelativeUri return an absolute
                    // URI; the real sourceUri is still used for the download.
                    var relative = new Uri((contentRoot.AbsoluteUri).Replace("https://", "http://")).MakeRelativeUri(new Uri((sourceUri.AbsoluteUri).Replace("https://", "http://")));
                    if (relative.IsAbsoluteUri)
                    {
                        _logger.LogWarning($"[ConfigMgrContentDownloader] Skipping '{sourceUri}' because it is not located under content root '{contentRoot}'");
                        continue;
                    }

                    // Unescaping turns %20 and similar codes back into characters before the path
                    // is mapped onto the local file system.
                    var relativePath = Uri.UnescapeDataString(relative.ToString()).Replace('/', Path.DirectorySeparatorChar);

                    var targetPath = Path.Combine(destinationRoot, packageName, relativePath);
                    // GetFullPath collapses any ".." segments that unescaping may reveal, so the
                    // prefix check below sees the real location.
                    var fullTargetPath = Path.GetFullPath(targetPath);
                    if (!fullTargetPath.StartsWith(packageRootPrefix, StringComparison.OrdinalIgnoreCase))
                    {
                        _logger.LogWarning($"[ConfigMgrContentDownloader] Skipping '{sourceUri}' because its target path resolves outside '{packageRoot}'");
                        continue;
                    }

                    Directory.CreateDirectory(Path.GetDirectoryName(targetPath));

                    // Only existence and length are compared with the manifest size; contents are
                    // not compared.
                    var needsDownload = !File.Exists(targetPath) || new FileInfo(targetPath).Length != kvp.Value;

                    if (needsDownload)
                    {
                        await DownloadFileAsync(sourceUri, targetPath, cancellationToken).ConfigureAwait(false);
                        downloaded++;
                        _logger.LogDebug($"[ConfigMgrContentDownloader] Downloaded '{sourceUri}' -> '{targetPath}' ({kvp.Value} bytes)");
                    }
                }

                _logger.LogInformation($"[ConfigMgrContentDownloader] Sync complete for '{packageName}'. Files downloaded: {downloaded}");
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown unchanged, so callers see the original
                // type.
                _logger.LogException($"while syncing package '{packageName}'", ex);
                throw;
            }
        }

        /// <summary>
        /// Non-success HTTP statuses throw from EnsureSuccessStatusCode; a body with no usable
        /// entry returns null, which SyncPackageAsync turns into an InvalidOperationException.
        /// </summary>
        private async Task<string> GetContentIdAsync(Uri iniUri, CancellationToken token)
        {
            try
            {
                _logger.LogDebug($"[ConfigMgrContentDownloader] Requesting INI '{iniUri}'");

                using (var response = await _httpClient.GetAsync(iniUri, token).ConfigureAwait(false))
                {
                    response.EnsureSuccessStatusCode();

                    var iniContent = await response.Content.ReadAsStringAsync().ConfigureAwait(false);

                    var id = ParseContentId(iniContent);

                    _logger.LogDebug($"[ConfigMgrContentDownloader] Parsed content ID '{id ?? "<null>"}' from INI '{iniUri}'");

                    return id;
                }
            }
            catch (Exception ex)
            {
                _logger.LogException($"retrieving or parsing INI '{iniUri}'", ex);
                throw;
            }
        }

        /// <summary>
        /// Returns the key, not the value, of the first "key=value" line inside a [Packages]
        /// section. Given "[Packages]" then "Key1=Value", the result is "Key1".
        /// </summary>
        private string ParseContentId(string iniContent)
        {
            try
            {
                using (var reader = new StringReader(iniContent))
                {
                    var inPackagesSection = false;
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        line = line.Trim();
                        if (line.StartsWith("[", StringComparison.Ordinal) && line.EndsWith("]", StringComparison.Ordinal))
                        {
                            // Any other bracketed header switches the section off, so entries
                            // after a later section are ignored until [Packages] appears again.
                            inPackagesSection = string.Equals(line, "[Packages]", StringComparison.OrdinalIgnoreCase);
                            continue;
                        }

                        if (!inPackagesSection || string.IsNullOrWhiteSpace(line) || line.StartsWith(";", StringComparison.Ordinal))
                        {
                            continue;
                        }

                        var separatorIndex = line.IndexOf('=');
                        // A line that starts with '=' has an empty key and is skipped, as are
                        // lines with no '='.
                        if (separatorIndex > 0)
                        {
                            return line.Substring(0, separatorIndex).Trim();
                        }
                    }

                    return null;
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("parsing content ID from INI body", ex);
                // Errors are swallowed here, unlike elsewhere in this class, and reported to the
                // caller as a missing ID.
                return null;
            }
        }

        /// <summary>
        /// Keys are URIs and values are byte sizes; a URI reached twice keeps the size from the
        /// last visit.
        /// </summary>
        private async Task<Dictionary<Uri, long>> BuildDownloadManifestAsync(Uri rootUri, CancellationToken token)
        {
            _logger.LogDebug($"[ConfigMgrContentDownloader] Building manifest starting at '{rootUri}'");

            var manifest = new Dictionary<Uri, long>();

            try
            {
                await TraverseAsync(rootUri, manifest, token).ConfigureAwait(false);
                return manifest;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while building manifest from '{rootUri}'", ex);
                throw;
            }
        }

        /// <summary>
        /// Visits the tree depth first and follows only links below the current folder, so a
        /// listing that links back up is not revisited.
        /// </summary>
        private async Task TraverseAsync(Uri current, IDictionary<Uri, long> manifest, CancellationToken token)
        {
            try
            {
                using (var headRequest = new HttpRequestMessage(HttpMethod.Head, current))
                {
                    // A HEAD request decides whether the URI is a file or a folder without
                    // fetching a file body.
                    var headResponse = await _httpClient.SendAsync(headRequest, token).ConfigureAwait(false);

                    // Only 5xx statuses throw here; a 4xx falls through to the GET below, whose
                    // EnsureSuccessStatusCode then throws.
                    if ((int)headResponse.StatusCode >= 500)
                    {
                        throw new InvalidOperationException($"HEAD {current} failed with {(int)headResponse.StatusCode} {headResponse.ReasonPhrase}");
                    }

                    // Only a folder answers with an HTML listing; any other type, also an empty file, marks a file.
                    if (headResponse.Content.Headers.ContentLength.HasValue && !string.Equals(headResponse.Content.Headers.ContentType?.MediaType, "text/html", StringComparison.OrdinalIgnoreCase))
                    {
                        // A file is a leaf, so the method returns without reading a listing.
                        manifest[current] = headResponse.Content.Headers.ContentLength.Value;
                        _logger.LogDebug($"[ConfigMgrContentDownloader] File detected '{current}' size={headResponse.Content.Headers.ContentLength.Value}");
                        return;
                    }
                }

                // A folder, or any response without a Content-Length, is fetched in full and
                // parsed as an HTML listing.
                using (var response = await _httpClient.GetAsync(current, token).ConfigureAwait(false))
                {
                    response.EnsureSuccessStatusCode();

                    var content = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    // Only links strictly below the current folder are followed.
                    var currentPrefix = EnsureDirectoryUri(current).AbsoluteUri;

                    foreach (Match match in LinkRegex.Matches(content))
                    {
                        var href = match.Groups["href"].Value;
                        // Only the literal "." and ".." are skipped here; other parent links such as
                        // "../" are dropped by the check below.
                        if (href == "." || href == "..")
                        {
                            continue;
                        }

                        // Resolved against current as given, so if current lacked a trailing slash
                        // a relative href would replace its last segment.
                        var next = new Uri(current, href);

                        if (!string.Equals(next.Scheme, current.Scheme, StringComparison.OrdinalIgnoreCase))
                        {
                            var builder = new UriBuilder(next) { Scheme = current.Scheme };
                            if (current.Scheme.Equals("https", StringComparison.OrdinalIgnoreCase) && next.Port == 80)
                            {
                                builder.Port = current.Port;
                            }
                            else if (current.Scheme.Equals("http", StringComparison.OrdinalIgnoreCase) && next.Port == 443)
                            {
                                builder.Port = current.Port;
                            }
                            next = builder.Uri;
                            _logger.LogDebug($"[ConfigMgrContentDownloader] Normalized scheme for '{href}' to match parent: '{next}'");
                        }

                        // The link must be strictly longer than the folder prefix and start with
                        // it, which drops the folder itself, parents, siblings and other hosts;
                        // the comparison ignores case.
                        if (next.AbsoluteUri.Length <= currentPrefix.Length || !next.AbsoluteUri.StartsWith(currentPrefix, StringComparison.OrdinalIgnoreCase))
                        {
                            continue;
                        }

                        // Folders are visited one at a time, so recursion depth equals folder
                        // depth, and a failure deep in the tree is logged once at each enclosing
                        // level as it rethrows.
                        await TraverseAsync(next, manifest, token).ConfigureAwait(false);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogException($"traversing '{current}'", ex);
                throw;
            }
        }

        private async Task DownloadFileAsync(Uri source, string destination, CancellationToken token)
        {
            try
            {
                // ResponseHeadersRead returns once headers arrive, so the body is streamed to disk
                // and not buffered in memory.
                using (var response = await _httpClient.GetAsync(source, HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(false))
                {
                    response.EnsureSuccessStatusCode();

                    using (var networkStream = await response.Content.ReadAsStreamAsync().ConfigureAwait(false))
                    using (var fileStream = new FileStream(destination, FileMode.Create, FileAccess.Write, FileShare.None))
                    {
                        await networkStream.CopyToAsync(fileStream, 81920, token).ConfigureAwait(false);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogException($"downloading '{source}' to '{destination}'", ex);
                throw;
            }
        }
    }
}
