/*
 * Proxies the staging folder on the service machine: each method builds an escaped route and sends
 * it through the inherited ExecuteRequest with a verb lambda and the cancellation token.
 * UploadFileAsync first calls CheckSpaceAsync with the local file's size and returns a failed
 * response without uploading when the service reports too little space. Any other failure of that
 * pre-check is logged and the upload goes ahead, while cancellation is rethrown. MatchFileAsync
 * and DeleteFileAsync throw on a blank name or path before contacting the service.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using TallaLin.Interfaces;
using velveren.Logger.Extensions;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Client for the ConfigApi local content (staged apps) endpoints. The staging folder lives on the
    /// remote service machine, so all file operations are proxied through the service.
    /// </summary>
    public class LocalContentClient : BaseApiClient, ILocalContentClient
    {
        public LocalContentClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/localcontent", registry, loggerFactory)
        {
        }

        /// <inheritdoc />
        public async Task<LocalContentListResponse> GetFilesAsync(CancellationToken cancellationToken = default)
        {
            return await ExecuteRequest<LocalContentListResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                $"{_baseRoute}/files", cancellationToken).ConfigureAwait(false);
        }

        /// <inheritdoc />
        public async Task<LocalContentSpaceResponse> CheckSpaceAsync(long requiredBytes, CancellationToken cancellationToken = default)
        {
            return await ExecuteRequest<LocalContentSpaceResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                $"{_baseRoute}/space?requiredBytes={requiredBytes}", cancellationToken).ConfigureAwait(false);
        }

        /// <inheritdoc />
        public async Task<LocalContentMatchResponse> MatchFileAsync(string fileName, string digest, CancellationToken cancellationToken = default)
        {
            // A blank file name throws before any request is built.
            if (string.IsNullOrWhiteSpace(fileName))
            {
                throw new ArgumentException("A file name must be supplied.", nameof(fileName));
            }

            var route = $"{_baseRoute}/match?fileName={Uri.EscapeDataString(fileName)}";
            // The digest is optional; when blank, the key is left off, e.g.
            // "match?fileName=app.zip" with no digest part.
            if (!string.IsNullOrWhiteSpace(digest))
            {
                route += $"&digest={Uri.EscapeDataString(digest)}";
            }

            return await ExecuteRequest<LocalContentMatchResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                route, cancellationToken).ConfigureAwait(false);
        }

        /// <inheritdoc />
        public async Task<LocalContentUploadResponse> UploadFileAsync(string filePath, bool storeInSubfolder = false,
            CancellationToken cancellationToken = default)
        {
            // Path and existence checks throw before any network call, including the space
            // pre-check.
            if (string.IsNullOrWhiteSpace(filePath))
            {
                throw new ArgumentException("A file path must be supplied.", nameof(filePath));
            }
            if (!System.IO.File.Exists(filePath))
            {
                throw new System.IO.FileNotFoundException("The file to upload was not found.", filePath);
            }

            var fileName = System.IO.Path.GetFileName(filePath);
            var fileSize = new System.IO.FileInfo(filePath).Length;

            // Pre-check free space on the service before shipping the file. The space check is best-effort:
            // if it cannot be retrieved (for example, an older ConfigApi without the space endpoint),
            // we log and fall through to the upload, letting the service either process it or report the error.
            try
            {
                // Same best-effort pre-check as in AdditionalContentClient: a null response or a
                // failed check does not stop the upload.
                var spaceResponse = await CheckSpaceAsync(fileSize, cancellationToken).ConfigureAwait(false);
                // If 10,000 bytes are needed and 4,000 are available, this returns Success = false
                // with both figures in the message, and nothing is sent.
                if (spaceResponse != null && !spaceResponse.HasSufficientSpace)
                {
                    var message = $"Not enough disk space on the service to store '{fileName}' " +
                                  $"({fileSize:N0} bytes required, {spaceResponse.AvailableBytes:N0} bytes available).";
                    _logger.LogWarning(message);
                    return new LocalContentUploadResponse
                    {
                        Success = false,
                        FileName = fileName,
                        Message = message
                    };
                }
            }
            catch (OperationCanceledException)
            {
                // Rethrown so that a cancelled pre-check ends the call instead of falling into the
                // general catch and uploading.
                throw;
            }
            catch (Exception ex)
            {
                _logger.LogWarning($"Staged content space pre-check failed for '{fileName}'; proceeding with upload. {ex.Message}");
            }

            _logger.LogInformation($"Uploading staged content file '{fileName}' to the service (storeInSubfolder={storeInSubfolder}).");

            // The awaited POST runs inside both using blocks, so the stream is not disposed until
            // the request completes.
            using (var fileStream = new System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
            using (var streamContent = new StreamContent(fileStream))
            {
                streamContent.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream");

                // The flag is written as lowercase "true" or "false" literals; bool.ToString would
                // give "True" or "False".
                var route = $"{_baseRoute}/upload?fileName={Uri.EscapeDataString(fileName)}&storeInSubfolder={(storeInSubfolder ? "true" : "false")}";

                return await ExecuteRequest<LocalContentUploadResponse>(
                    (uri, ct) => _httpClient.PostAsync(uri, streamContent, ct),
                    route, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <inheritdoc />
        public async Task<LocalContentDeleteResponse> DeleteFileAsync(string relativePath, CancellationToken cancellationToken = default)
        {
            // A blank path throws; the path is then escaped as a single query value so subfolder
            // separators are kept.
            if (string.IsNullOrWhiteSpace(relativePath))
            {
                throw new ArgumentException("A file path must be supplied.", nameof(relativePath));
            }

            _logger.LogInformation($"Requesting deletion of staged content file '{relativePath}' on the service.");

            // The relative path may contain backslashes (subfolder paths), which must be escaped as a query value.
            return await ExecuteRequest<LocalContentDeleteResponse>(
                (uri, ct) => _httpClient.DeleteAsync(uri, ct),
                $"{_baseRoute}/files?relativePath={Uri.EscapeDataString(relativePath)}", cancellationToken).ConfigureAwait(false);
        }
    }
}
