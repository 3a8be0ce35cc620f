/*
 * A set of thin async wrappers over the additional content endpoints, where each method builds a
 * relative route with escaped query values and passes it, with an HTTP verb lambda and the
 * cancellation token, to the inherited ExecuteRequest or ExecuteRequestWithResponse helpers. Most
 * methods are one request each. UploadFileAsync chains two: it first calls CheckSpaceAsync with
 * the local file's size, returns a failed upload response without sending anything if the service
 * reports too little space, and otherwise streams the file in a POST. GetImageContentAsync reads
 * the raw response itself so that missing or failed images come back as null instead of a DTO.
 * MigrateAsync is the only call that sends a JSON body.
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
    /// Client for the ConfigApi additional content (application data files) endpoints.
    /// </summary>
    public class AdditionalContentClient : BaseApiClient, IAdditionalContentClient
    {
        /// <summary>
        /// Hands the base class this client's route prefix; every method below builds its route
        /// from _baseRoute.
        /// </summary>
        public AdditionalContentClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/additionalcontent", registry, loggerFactory)
        {
        }

        /// <inheritdoc />
        public async Task<AdditionalContentListResponse> GetFilesAsync(string productType, string appId,
            CancellationToken cancellationToken = default)
        {
            // Null productType or appId is sent as an empty value rather than dropped, so the
            // query still carries both keys, e.g. "files?productType=&appId=".
            return await ExecuteRequest<AdditionalContentListResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                $"{_baseRoute}/files?productType={Uri.EscapeDataString(productType ?? string.Empty)}&appId={Uri.EscapeDataString(appId ?? string.Empty)}",
                cancellationToken).ConfigureAwait(false);
        }

        /// <inheritdoc />
        public async Task<AdditionalContentSpaceResponse> CheckSpaceAsync(long requiredBytes, CancellationToken cancellationToken = default)
        {
            // requiredBytes is not validated; a value such as 1048576 gives
            // "space?requiredBytes=1048576".
            return await ExecuteRequest<AdditionalContentSpaceResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                $"{_baseRoute}/space?requiredBytes={requiredBytes}", cancellationToken).ConfigureAwait(false);
        }

        /// <inheritdoc />
        public async Task<AdditionalContentPathReadableResponse> CheckPathReadableAsync(string path,
            CancellationToken cancellationToken = default)
        {
            // The path is percent-escaped as one query value, so separators and spaces survive,
            // e.g. "a b\c" becomes "a%20b%5Cc"; null is sent as an empty value.
            return await ExecuteRequest<AdditionalContentPathReadableResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                $"{_baseRoute}/pathreadable?path={Uri.EscapeDataString(path ?? string.Empty)}", cancellationToken).ConfigureAwait(false);
        }

        /// <inheritdoc />
        public async Task<AdditionalContentFileContentResponse> GetFileContentAsync(string path,
            CancellationToken cancellationToken = default)
        {
            // Same escaping as CheckPathReadableAsync; only the endpoint name and response type
            // differ.
            return await ExecuteRequest<AdditionalContentFileContentResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                $"{_baseRoute}/filecontent?path={Uri.EscapeDataString(path ?? string.Empty)}", cancellationToken).ConfigureAwait(false);
        }

        /// <inheritdoc />
        public async Task<byte[]> GetImageContentAsync(string path, CancellationToken cancellationToken = default)
        {
            // A blank path returns null without any request, which is the same result a caller
            // gets for a missing or failed image.
            if (string.IsNullOrWhiteSpace(path))
            {
                return null;
            }

            var route = $"{_baseRoute}/imagecontent?path={Uri.EscapeDataString(path)}";

            // This overload hands the raw response to the lambda below, which turns it into the
            // byte array: 404 gives null, any other non-success gives null after a warning, and
            // success gives the body bytes.
            var result = await ExecuteRequestWithResponse<byte[]>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                async (response, ct) =>
                {
                    // 404 means the file isn't there: treat as null (graceful, no exception)
                    if (response.StatusCode == HttpStatusCode.NotFound)
                    {
                        _logger?.LogDebug($"Local ConfigApi returned 404 (image not found) for '{path}'.");
                        return null;
                    }

                    // Only interpret successful payloads as bytes. A non-success response here never carries
                    // an image content type, so treating its body as bytes would just hide the real failure & log errors.
                    if (!response.IsSuccessStatusCode)
                    {
                        // The error body is read only to put it in the warning; it is not
                        // returned.
                        var errorBody = await ReadContentSafelyAsync(response).ConfigureAwait(false);
                        _logger?.LogWarning($"Local ConfigApi image request FAILED for '{path}': HTTP {(int)response.StatusCode} ({response.ReasonPhrase}). Body: {errorBody}");
                        return null;
                    }

                    // A successful response with an empty body yields an empty array, not null,
                    // and the log line then reports 0 bytes.
                    var bytes = await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
                    _logger?.LogDebug($"Local ConfigApi returned {bytes?.Length ?? 0} bytes for image '{path}'.");
                    return bytes;
                },
                route, cancellationToken).ConfigureAwait(false);

            return result;
        }

        /// <inheritdoc />
        public async Task<AdditionalContentUploadResponse> UploadFileAsync(string filePath, string productType, string appId,
            string relativeSubPath = null, CancellationToken cancellationToken = default)
        {
            // All argument and file checks run before any network call, so a bad argument throws
            // without contacting the service.
            if (string.IsNullOrWhiteSpace(filePath))
            {
                throw new ArgumentException("A file path must be supplied.", nameof(filePath));
            }
            if (string.IsNullOrWhiteSpace(productType))
            {
                throw new ArgumentException("A product type must be supplied.", nameof(productType));
            }
            if (string.IsNullOrWhiteSpace(appId))
            {
                throw new ArgumentException("An application id must be supplied.", nameof(appId));
            }
            if (!System.IO.File.Exists(filePath))
            {
                throw new System.IO.FileNotFoundException("The file to upload was not found.", filePath);
            }

            var fileName = System.IO.Path.GetFileName(filePath);
            // The size is used only for the space pre-check and its message; the upload itself
            // streams the file.
            var fileSize = new System.IO.FileInfo(filePath).Length;

            // Pre-check free space on the service before shipping the file. The space check is best-effort:
            // if it cannot be retrieved (for example, an older ConfigApi without the space
            // endpoint), we log and fall through to the upload, letting the service either process it or
            // report the underlying error.
            try
            {
                // If 5,000 bytes are needed and the service reports 1,200 available, the method
                // returns Success = false with a message quoting both figures, N0-formatted with
                // the current culture's group separators, and no upload is sent.
                var spaceResponse = await CheckSpaceAsync(fileSize, cancellationToken).ConfigureAwait(false);
                // A null space response is treated as "unknown" and the upload goes ahead.
                if (spaceResponse != null && !spaceResponse.HasSufficientSpace)
                {
                    var message = $"Not enough disk space on the service to store '{fileName}' " +
                                  $"({fileSize:N0} bytes required, {spaceResponse.AvailableBytes:N0} bytes available).";
                    _logger.LogWarning(message);
                    return new AdditionalContentUploadResponse
                    {
                        Success = false,
                        FileName = fileName,
                        Message = message
                    };
                }
            }
            catch (OperationCanceledException)
            {
                // Cancellation is rethrown here so the general catch below cannot swallow it and
                // go on to start the upload.
                throw;
            }
            catch (Exception ex)
            {
                // Best-effort: a failure to check space should not block the actual upload.
                _logger.LogWarning($"Additional content space pre-check failed for '{fileName}'; proceeding with upload. {ex.Message}");
            }

            _logger.LogInformation($"Uploading additional content file '{fileName}' to the service for '{productType}\\{appId}'.");

            // The return await sits inside both using blocks, so the file stream stays open until
            // the POST has finished; FileShare.Read lets other readers open the file meanwhile.
            using (var fileStream = new System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
            using (var streamContent = new StreamContent(fileStream))
            {
                streamContent.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream");

                // The relativePath key is added only when a sub-path is given; otherwise the route
                // has no such key at all.
                var relativePathParam = string.IsNullOrWhiteSpace(relativeSubPath) ? string.Empty : $"&relativePath={Uri.EscapeDataString(relativeSubPath)}";
                // sourcePath sends the full local path of the file, escaped, alongside the bare
                // file name.
                var route = $"{_baseRoute}/upload?fileName={Uri.EscapeDataString(fileName)}&productType={Uri.EscapeDataString(productType)}&appId={Uri.EscapeDataString(appId)}&sourcePath={Uri.EscapeDataString(filePath)}{relativePathParam}";

                return await ExecuteRequest<AdditionalContentUploadResponse>(
                    (uri, ct) => _httpClient.PostAsync(uri, streamContent, ct),
                    route, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <inheritdoc />
        public async Task<AdditionalContentInventoryResponse> GetInventoryAsync(CancellationToken cancellationToken = default)
        {
            // Takes no parameters; the route is fixed.
            return await ExecuteRequest<AdditionalContentInventoryResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                $"{_baseRoute}/inventory", cancellationToken).ConfigureAwait(false);
        }

        /// <inheritdoc />
        public async Task<AdditionalContentDeleteResponse> DeleteFileAsync(string relativePath,
            CancellationToken cancellationToken = default)
        {
            // Unlike TenantIconClient.DeleteIconAsync, a blank path here throws instead of
            // returning a no-op success.
            if (string.IsNullOrWhiteSpace(relativePath))
            {
                throw new ArgumentException("A file path must be supplied.", nameof(relativePath));
            }

            _logger.LogInformation($"Requesting deletion of additional content file '{relativePath}' on the service.");

            // The relative path may contain backslashes (subfolder paths), which must be escaped as a query value.
            return await ExecuteRequest<AdditionalContentDeleteResponse>(
                (uri, ct) => _httpClient.DeleteAsync(uri, ct),
                $"{_baseRoute}/files?relativePath={Uri.EscapeDataString(relativePath)}", cancellationToken).ConfigureAwait(false);
        }

        /// <inheritdoc />
        public async Task<AdditionalContentMigrateResponse> MigrateAsync(string newConfiguredPath,
            CancellationToken cancellationToken = default)
        {
            // newConfiguredPath is not validated; a null or empty value is passed on to the
            // service in the request body.
            _logger.LogInformation($"Requesting additional content migration to '{newConfiguredPath}' on the service.");

            var request = new AdditionalContentMigrateRequest { NewPath = newConfiguredPath };
            // The migrate request carries its data as a JSON body instead of query values.
            var json = Newtonsoft.Json.JsonConvert.SerializeObject(request);

            // The content is disposed only after the awaited POST returns, because the return
            // await is inside the using block.
            using (var stringContent = new StringContent(json, System.Text.Encoding.UTF8, "application/json"))
            {
                return await ExecuteRequest<AdditionalContentMigrateResponse>(
                    (uri, ct) => _httpClient.PostAsync(uri, stringContent, ct),
                    $"{_baseRoute}/migrate", cancellationToken).ConfigureAwait(false);
            }
        }
    }
}
