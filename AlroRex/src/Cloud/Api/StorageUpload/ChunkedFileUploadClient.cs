/*
 * Uploads a file to a storage API as a series of POSTed byte chunks and then finalizes it with a
 * PUT of a JSON body. There are three variants (single, multi and additional file), which differ
 * only in their extra chunk headers and their finalize DTO. Each public method runs its request
 * through one shared Polly policy. A ConfigApiException with a transient status is retried, and
 * every other exception passes straight out. Each chunk carries a 1-based index and the total
 * chunk count, and finalization is a separate call, so a caller sends all chunks of a file and
 * then calls the finalize method of the same variant.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using AlroRex.Exceptions;
using AlroRex.OpenAPIs.Interfaces;
using velveren.Logger.Extensions;
using Polly;
using Polly.Retry;

namespace AlroRex.Cloud.Api.StorageUpload;

public class ChunkedFileUploadClient : IApiClient
{
    /// <summary>
    /// Counts retries after the first try, so one public call makes at most 11 requests.
    /// </summary>
    private const int MaxRetryAttempts = 10;
    /// <summary>
    /// The delay doubles with each retry: 500, 1000, 2000 ms and so on, up to 256000 ms before the
    /// tenth retry, about 511 s of waiting in total.
    /// </summary>
    private const int RetryBackOffMs = 500; // base retry backoff
    private readonly HttpClient _httpClient;
    private readonly AsyncRetryPolicy _chunkRetryPolicy;
    private readonly velveren.Logger.VelverenLogger _logger;

    public ChunkedFileUploadClient(string baseUrl, HttpClient httpClient, Factories.ILoggerFactory loggerFactory = null)
    {
        BaseUrl = baseUrl;
        _httpClient = httpClient;
        _logger = loggerFactory?.CreateInstance("ApiClient");
        // This is set on the injected client, so it affects every user of that HttpClient, and
        // .NET only allows it before the client sends its first request. A timeout surfaces as
        // TaskCanceledException, which the retry policy does not handle.
        _httpClient.Timeout = TimeSpan.FromMinutes(10);
        _chunkRetryPolicy = Policy
            .Handle<ConfigApiException>(ex => IsTransientError(ex))
            .WaitAndRetryAsync(MaxRetryAttempts,
                sleepDurationProvider: attempt => TimeSpan.FromMilliseconds(RetryBackOffMs * Math.Pow(2, attempt - 1)),
                onRetry: (exception, timeSpan, retryCount, context) =>
                {
                    _logger?.LogInformation($"Retry {retryCount}/{MaxRetryAttempts} after {timeSpan.TotalMilliseconds}ms due to: {exception.Message}");
                });
    }

    public string BaseUrl { get; set; }

    public async Task FinalizeSingleFileUploadAsync(FileUploadMetadata uploadMetadata, CancellationToken cancellationToken)
    {
        await _chunkRetryPolicy.ExecuteAsync(async () =>
        {
            // The DTO is built inside the retried delegate, so a FormatException from its
            // constructor is not retried and escapes on the first attempt.
            var finalizeDto = new FinalizeSingleFileDto(uploadMetadata);
            await FinalizeUploadAsync(uploadMetadata, finalizeDto, cancellationToken);
        });
    }


    public async Task FinalizeMultiFileUploadAsync(FileUploadMetadata uploadMetadata, CancellationToken cancellationToken)
    {
        await _chunkRetryPolicy.ExecuteAsync(async () =>
        {
            var finalizeDto = new FinalizeMultiFileDto(uploadMetadata);
            await FinalizeUploadAsync(uploadMetadata, finalizeDto, cancellationToken);
        });
    }

    public async Task FinalizeAdditionalFileUploadAsync(FileUploadMetadata uploadMetadata, CancellationToken cancellationToken)
    {
        await _chunkRetryPolicy.ExecuteAsync(async () =>
        {
            var finalizeDto = new FinalizeAdditionalFileDto(uploadMetadata);
            await FinalizeUploadAsync(uploadMetadata, finalizeDto, cancellationToken);
        });
    }

    public async Task UploadSingleFileChunkWithRetryAsync(FileUploadMetadata uploadMetadata, ArraySegment<byte> chunkData, int chunkIndex, int totalChunks, CancellationToken cancellationToken)
    {
        await _chunkRetryPolicy.ExecuteAsync(async () =>
        {
            // UploadChunkAsync creates and disposes a new content and request on every attempt, so
            // each retry resends the same bytes from the segment.
            await UploadChunkAsync(uploadMetadata, chunkData, chunkIndex, totalChunks, cancellationToken, headers =>
            {
                headers.Add("x-file-sha1", uploadMetadata.Sha1);
                headers.Add("x-file-sha256", uploadMetadata.Sha256);
                headers.Add("x-file-type", ((int)uploadMetadata.FileType).ToString());
                headers.Add("x-revision-id", uploadMetadata.RevisionId.ToString());
                headers.Add("Operation-Type", ((int)uploadMetadata.OperationType).ToString());
            });
        });
    }

    public async Task UploadMultiFileChunkWithRetryAsync(FileUploadMetadata uploadMetadata, ArraySegment<byte> chunkData, int chunkIndex, int totalChunks, CancellationToken cancellationToken)
    {
        await _chunkRetryPolicy.ExecuteAsync(async () =>
        {
            await UploadChunkAsync(uploadMetadata, chunkData, chunkIndex, totalChunks, cancellationToken, headers =>
            {
                // This variant sends the SHA-1 value under x-file-hash instead of x-file-sha1.
                headers.Add("x-file-hash", uploadMetadata.Sha1);
            });
        });
    }

    public async Task UploadAdditionalFileChunkWithRetryAsync(FileUploadMetadata uploadMetadata, ArraySegment<byte> chunkData, int chunkIndex, int totalChunks, CancellationToken cancellationToken)
    {
        await _chunkRetryPolicy.ExecuteAsync(async () =>
        {
            await UploadChunkAsync(uploadMetadata, chunkData, chunkIndex, totalChunks, cancellationToken, headers =>
            {
                headers.Add("x-file-sha1", uploadMetadata.Sha1);
                headers.Add("x-file-sha256", uploadMetadata.Sha256);
            });
        });
    }

    private async Task UploadChunkAsync(FileUploadMetadata uploadMetadata, ArraySegment<byte> chunkData, int chunkIndex, int totalChunks, CancellationToken cancellationToken, Action<HttpContentHeaders> addHeaders)
    {
        using var content = new ByteArrayContent(chunkData.Array, chunkData.Offset, chunkData.Count);
        content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
        // Chunk ids on the wire are 1-based: chunkIndex 0 of 4 goes out as x-chunk-id 1 with
        // x-chunks-amount 4.
        content.Headers.Add("x-chunk-id", (chunkIndex + 1).ToString());
        content.Headers.Add("x-chunks-amount", totalChunks.ToString());
        content.Headers.Add("x-file-id", uploadMetadata.FileId);
        // Only the file name is sent, so dir/a.bin goes out as a.bin.
        content.Headers.Add("x-file-name", Path.GetFileName(uploadMetadata.FilePath));
        // Variant-specific headers are added to the content headers after the common ones.
        addHeaders(content.Headers);

        var url = new Uri(new Uri(BaseUrl), uploadMetadata.UploadEndpoint);

        using var request = new HttpRequestMessage(HttpMethod.Post, url) { Content = content };

        var response = await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(false);
        // Any non-success status becomes a ConfigApiException so the retry policy can inspect its
        // status code; on success the body is never read.
        if (!response.IsSuccessStatusCode)
        {
            // Headers are logged through the sanitizing helper rather than as-is.
            _logger?.LogError($"Failed to upload chunk: {chunkIndex + 1}/{totalChunks} for file: {uploadMetadata.FilePath} " +
                              $"[Status Code: {response.StatusCode}] " +
                              $"[Reason: {response.ReasonPhrase}] " +
                              $"[Method: {response.RequestMessage.Method}] " +
                              $"[URI: {response.RequestMessage.RequestUri}] " +
                              $"[Content Size: {chunkData.Count} bytes] " +
                              $"[Headers: {Net.NetUtil.GetSanitizedHeaderString(content.Headers)}]");

            var errorContent = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            throw new ConfigApiException(
                "Error uploading chunk",
                (int)response.StatusCode,
                errorContent,
                response.Headers.ToDictionary(h => h.Key, h => h.Value)
            );
        }
    }

    private async Task FinalizeUploadAsync<T>(FileUploadMetadata uploadMetadata, T finalizeDto, CancellationToken cancellationToken)
    {
        var url = new Uri(new Uri(BaseUrl), uploadMetadata.FinalizeEndpoint);
        // Each finalize variant passes its own DTO type as T, so the JSON body holds that type's
        // properties, including the derived ones.
        var response = await _httpClient.PutAsJsonAsync(url, finalizeDto, cancellationToken).ConfigureAwait(false);
        if (!response.IsSuccessStatusCode)
        {
            var errorContent = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            throw new ConfigApiException(
                "Error finalizing upload",
                (int)response.StatusCode,
                errorContent,
                response.Headers.ToDictionary(h => h.Key, h => h.Value)
            );
        }
        // This is logged only after a successful PUT, since a failure has already thrown above.
        _logger?.LogInformation("Upload finalized for file: " + uploadMetadata.FilePath);
    }

    /// <summary>
    /// Treats 408, 429 and every 5xx status as transient. For example, a 503 is retried, while a
    /// 400 or 404 escapes on the first failure.
    /// </summary>
    private static bool IsTransientError(ConfigApiException ex)
    {
        return ex.StatusCode == 408 ||
               ex.StatusCode == 429 ||
               (ex.StatusCode >= 500 && ex.StatusCode < 600);
    }

}
