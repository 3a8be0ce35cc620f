/*
 * Uploads, fetches and deletes tenant icon files on the service, with each method building an
 * escaped route and passing it to the inherited request helpers. Uploads stream the local file in
 * a POST and skip the free-space pre-check that the other content clients make.
 * GetIconContentAsync handles the raw response itself, so not-found and failed requests come back
 * as null. Blank paths never reach the service: fetching returns null, and deleting returns a
 * successful no-op response.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using TallaLin.Interfaces;
using velveren.Logger.Extensions;
using System;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Client for the ConfigApi tenant icon endpoints. Mirrors the structure of
    /// <see cref="AdditionalContentClient"/> but is scoped to tenant icon files only.
    /// </summary>
    public class TenantIconClient : BaseApiClient, ITenantIconClient
    {
        public TenantIconClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/tenanticon", registry, loggerFactory)
        {
        }

        /// <inheritdoc />
        public async Task<TenantIconUploadResponse> UploadIconAsync(string filePath, string tenantId,
            CancellationToken cancellationToken = default)
        {
            // These checks throw before any request; the upload goes straight to the service
            // without a space check.
            if (string.IsNullOrWhiteSpace(filePath))
            {
                throw new ArgumentException("A file path must be supplied.", nameof(filePath));
            }
            if (string.IsNullOrWhiteSpace(tenantId))
            {
                throw new ArgumentException("A tenant id must be supplied.", nameof(tenantId));
            }
            if (!System.IO.File.Exists(filePath))
            {
                throw new System.IO.FileNotFoundException("The file to upload was not found.", filePath);
            }

            var fileName = System.IO.Path.GetFileName(filePath);

            _logger?.LogInformation($"Uploading tenant icon '{fileName}' to the service for tenant '{tenantId}'.");

            using (var fileStream = new System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
            using (var streamContent = new StreamContent(fileStream))
            {
                streamContent.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream");

                // Only the bare file name and the tenant id are sent; the local source path is not
                // included.
                var route = $"{_baseRoute}/upload?fileName={Uri.EscapeDataString(fileName)}&tenantId={Uri.EscapeDataString(tenantId)}";

                return await ExecuteRequest<TenantIconUploadResponse>(
                    (uri, ct) => _httpClient.PostAsync(uri, streamContent, ct),
                    route, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <inheritdoc />
        public async Task<byte[]> GetIconContentAsync(string relativePath, CancellationToken cancellationToken = default)
        {
            // A blank path returns null without a request, the same result as a missing or failed
            // icon.
            if (string.IsNullOrWhiteSpace(relativePath))
            {
                return null;
            }

            var route = $"{_baseRoute}/imagecontent?relativePath={Uri.EscapeDataString(relativePath)}";

            // The lambda maps the raw response to bytes: 404 gives null logged at debug, other
            // non-success codes give null after a warning that includes the body, and success
            // gives the body bytes, which may be an empty array.
            var result = await ExecuteRequestWithResponse<byte[]>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                async (response, ct) =>
                {
                    // 404 means the file isn't there: treat as null (graceful, no exception)
                    if (response.StatusCode == HttpStatusCode.NotFound)
                    {
                        _logger?.LogDebug($"ConfigApi returned 404 (tenant icon not found) for '{relativePath}'.");
                        return null;
                    }

                    // Only interpret successful payloads as bytes. A non-success response here never carries
                    // an image content type, so treating its body as bytes would just hide the real failure & log errors.
                    if (!response.IsSuccessStatusCode)
                    {
                        var errorBody = await ReadContentSafelyAsync(response).ConfigureAwait(false);
                        _logger?.LogWarning($"ConfigApi tenant icon request FAILED for '{relativePath}': HTTP {(int)response.StatusCode} ({response.ReasonPhrase}). Body: {errorBody}");
                        return null;
                    }

                    var bytes = await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
                    _logger?.LogDebug($"ConfigApi returned {bytes?.Length ?? 0} bytes for tenant icon '{relativePath}'.");
                    return bytes;
                },
                route, cancellationToken).ConfigureAwait(false);

            return result;
        }

        /// <inheritdoc />
        public async Task<TenantIconDeleteResponse> DeleteIconAsync(string relativePath,
            CancellationToken cancellationToken = default)
        {
            // A blank path is treated as already deleted: Success is true and RelativePath echoes
            // the null or whitespace value passed in, with no call to the service.
            if (string.IsNullOrWhiteSpace(relativePath))
            {
                return new TenantIconDeleteResponse
                {
                    Success = true,
                    RelativePath = relativePath,
                    Message = "No path was supplied; nothing to delete."
                };
            }

            // The relative path contains a forward slash, which must be escaped as a query value.
            return await ExecuteRequest<TenantIconDeleteResponse>(
                (uri, ct) => _httpClient.DeleteAsync(uri, ct),
                $"{_baseRoute}/files?relativePath={Uri.EscapeDataString(relativePath)}", cancellationToken).ConfigureAwait(false);
        }
    }
}
