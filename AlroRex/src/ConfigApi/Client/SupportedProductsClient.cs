/*
 * Reads supported-product data and icon bytes from the ConfigApi over the injected HttpClient,
 * with every route built from the base route. The two product-list methods pass a GET delegate and
 * a route to ExecuteRequest. They turn a null result into a ConfigApiException and only log when
 * the XML payload is blank. The two icon methods escape their argument into a query string and
 * pass their own response handler to ExecuteRequestWithResponse, so they map status codes
 * themselves: a blank argument or a "not found"-style status gives null, any other failure throws,
 * and success returns the raw body bytes.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using velveren.DependencyInjection;
using velveren.Logger.Extensions;
using AlroRex.Cloud.Api.AppCat;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Exceptions;
using AlroRex.Extensions;
using AlroRex.Factories;
using TallaLin.Interfaces;

namespace AlroRex.ConfigApi.Client
{
    [Startup]
    public class SupportedProductsClient : BaseApiClient, ISupportedProductsClient
    {
        /// <summary>
        /// Passes the fixed route "api/supportedproducts" to the base class along with the shared
        /// HttpClient, registry and logger factory.
        /// </summary>
        public SupportedProductsClient(
            HttpClient httpClient,
            IRegistry registry,
            ILoggerFactory loggerFactory)
            : base(httpClient, "api/supportedproducts", registry, loggerFactory)
        {
        }

        /// <inheritdoc cref="ISupportedProductsClient.GetSupportedProductsAsync"/>
        public async Task<SupportedProducts> GetSupportedProductsAsync()
        {
            // ExecuteRequest supplies the uri and cancellation token to the delegate; this call
            // uses the base route with nothing appended.
            var result = await ExecuteRequest<SupportedProducts>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                _baseRoute).ConfigureAwait(false);

            // A null result is raised as an error rather than returned, so callers of this method
            // never receive null.
            if (result is null)
            {
                throw new ConfigApiException("Received empty response from the cloud API.");
            }

            // A blank XML payload is not an error; the result is still returned and only a Debug
            // line is written.
            if (string.IsNullOrWhiteSpace(result.SupportedProductXml))
            {
                _logger.LogDebug("The cloud returned no custom supported products. If no custom applications are published then this is expected.");
            }

            return result;
        }

        /// <inheritdoc cref="ISupportedProductsClient.GetWinGetSupportedProductsAsync"/>
        public async Task<SupportedProducts> GetWinGetSupportedProductsAsync()
        {
            // Same flow as GetSupportedProductsAsync, with "/winget" appended to the base route
            // and its own log wording for a blank payload.
            var result = await ExecuteRequest<SupportedProducts>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                _baseRoute + "/winget").ConfigureAwait(false);

            if (result is null)
            {
                throw new ConfigApiException("Received empty response from the cloud API.");
            }

            if (string.IsNullOrWhiteSpace(result.SupportedProductXml))
            {
                _logger.LogDebug("The cloud returned no WinGet supported products. This is expected when none are approved, or when the license does not include the WinGet feed.");
            }

            return result;
        }

        /// <inheritdoc cref="ISupportedProductsClient.GetCustomProductIconAsync"/>
        public async Task<byte[]?> GetCustomProductIconAsync(string fileName)
        {
            // A blank or whitespace file name returns null without any request, the same result a
            // 404 gives.
            if (string.IsNullOrWhiteSpace(fileName)) return null;

            // EscapeDataString keeps spaces, & or = in the name from breaking the query; for
            // example "my app.png" becomes "my%20app.png".
            var query = _baseRoute + "/icon?fileName=" + Uri.EscapeDataString(fileName);
            // absoluteUri is used only in log and exception text; the request itself is sent with
            // the relative query, and when BaseAddress is null the relative query is what gets
            // logged.
            var absoluteUri = _httpClient.BaseAddress is not null
                ? new Uri(_httpClient.BaseAddress, query).ToString()
                : query;
            _logger.LogDebug($"Requesting custom product icon '{fileName}' from local ConfigApi: {absoluteUri}");

            // The handler receives the raw response, so status codes are decided here rather than
            // by the base class.
            var icon = await ExecuteRequestWithResponse<byte[]?>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                async (response, ct) =>
                {
                    // 404 = the local ConfigApi has no icon for this exact filename;
                    // fall back to the placeholder silently.
                    if (response.StatusCode == HttpStatusCode.NotFound)
                    {
                        _logger.LogDebug($"Local ConfigApi returned 404 (icon not found) for '{fileName}' at {absoluteUri}.");
                        return null;
                    }

                    // Any other non-success status reads the body for diagnostics, logs a warning
                    // and throws, so a server failure is not mistaken for a missing icon.
                    if (!response.IsSuccessStatusCode)
                    {
                        var diag = await BaseApiClient.ReadContentSafelyAsync(response).ConfigureAwait(false);
                        // Warning (not Debug) so a failed icon call is visible in the log
                        // without raising the log level.
                        _logger.LogWarning($"Local ConfigApi icon request FAILED for '{fileName}': HTTP {(int)response.StatusCode} " +
                                           $"({response.ReasonPhrase}) from {absoluteUri}. Body: {diag}");
                        throw new ConfigApiException(
                            $"Failed to get custom product icon '{fileName}' [Status code: {(int)response.StatusCode} {response.ReasonPhrase}] from {absoluteUri}. {diag}");
                    }

                    // The bytes are returned as they are; an empty body gives an empty array, not
                    // null.
                    var bytes = await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
                    _logger.LogDebug($"Local ConfigApi returned {bytes?.Length ?? 0} bytes for custom product icon '{fileName}'.");
                    return bytes;
                },
                query
            ).ConfigureAwait(false);

            return icon;
        }

        /// <inheritdoc cref="ISupportedProductsClient.GetCatalogIconAsync"/>
        public async Task<byte[]?> GetCatalogIconAsync(string iconUrl)
        {
            // Same blank guard as the custom icon path: no request and a null result.
            if (string.IsNullOrWhiteSpace(iconUrl)) return null;

            var query = _baseRoute + "/catalogicon?url=" + Uri.EscapeDataString(iconUrl);

            var icon = await ExecuteRequestWithResponse<byte[]?>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                async (response, ct) =>
                {
                    // Missing icon (404) or refused URL (403)
                    // -> caller keeps the placeholder silently.
                    if (response.StatusCode == HttpStatusCode.NotFound ||
                        response.StatusCode == HttpStatusCode.Forbidden)
                    {
                        _logger.LogDebug($"Local ConfigApi returned {(int)response.StatusCode} for catalog icon '{iconUrl}'; the placeholder will be used.");
                        return null;
                    }

                    // Unlike the custom icon path, a failure here throws without writing a warning
                    // first.
                    if (!response.IsSuccessStatusCode)
                    {
                        var diag = await BaseApiClient.ReadContentSafelyAsync(response).ConfigureAwait(false);
                        throw new ConfigApiException(
                            $"Failed to get catalog icon '{iconUrl}' [Status code: {(int)response.StatusCode} {response.ReasonPhrase}]. {diag}");
                    }

                    var bytes = await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
                    _logger.LogDebug($"Local ConfigApi returned {bytes?.Length ?? 0} bytes for catalog icon '{iconUrl}'.");
                    return bytes;
                },
                query
            ).ConfigureAwait(false);

            return icon;
        }
    }
}
