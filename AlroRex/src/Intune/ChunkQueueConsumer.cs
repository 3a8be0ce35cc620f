/*
 * Uploads a file to Azure Blob storage in chunks. StartAsync drains a FileChunkQueue, reads each
 * chunk's bytes from a FileChunkProvider into a pooled buffer, and sends them as one block through
 * a single shared HttpClient. Each upload runs inside a Polly policy that retries network errors,
 * non-success statuses and per-attempt timeouts with growing waits, while caller cancellation is
 * passed straight through. Chunks go out one at a time, in the order Take returns them.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Polly;
using Polly.Retry;
using AlroRex.Net;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Intune
{
    internal class ChunkQueueConsumer : IDisposable
    {
        private readonly AzureStorageFile _azureStorageFile;
        private readonly FileChunkQueue _chunkQueue;
        private readonly FileChunkProvider _fileChunkReader;
        private readonly HttpClient _anonymousHttpClient;
        private readonly AsyncRetryPolicy _retryPolicy;
        private readonly VelverenLogger _intuneRepositoryLogger;
        /// <summary>
        /// Counts retries after the first attempt, so a chunk is tried at most four times.
        /// </summary>
        private const int MaxRetries = 3;
        private const int RetryDelayMs = 1000;

        internal ChunkQueueConsumer(AzureStorageFile azureStorageFile, FileChunkQueue chunkQueue, FileChunkProvider fileChunkReader, System.Net.IWebProxy webProxy, VelverenLogger logger)
        {
            _azureStorageFile = azureStorageFile;
            _chunkQueue = chunkQueue;
            _fileChunkReader = fileChunkReader;
            _intuneRepositoryLogger = logger;
            var handler = new HttpClientHandler { Proxy = webProxy };
            _anonymousHttpClient = new HttpClient(handler);
            // Set once on the client, so every PUT it sends carries this header.
            _anonymousHttpClient.DefaultRequestHeaders.Add("x-ms-blob-type", "BlockBlob");
            // Disabled because each attempt gets its own timeout from a linked token source in
            // UploadChunkAsync.
            _anonymousHttpClient.Timeout = System.Threading.Timeout.InfiniteTimeSpan;

            // Configure retry policy with exponential backoff
            _retryPolicy = Policy
                .Handle<HttpRequestException>()
                .Or<TaskCanceledException>(ex => !ex.CancellationToken.IsCancellationRequested) // Handle timeouts
                .WaitAndRetryAsync(
                    MaxRetries,
                    retryAttempt => TimeSpan.FromMilliseconds(RetryDelayMs * Math.Pow(2, retryAttempt - 1)), // 1s, 2s, 4s
                    onRetry: (exception, timeSpan, retryCount, context) =>
                    {
                        // Logged before each wait, so a chunk that always fails writes three of
                        // these entries and then the final one in StartAsync.
                        _intuneRepositoryLogger.LogException($" - performing retry: {retryCount}/{MaxRetries} after {timeSpan.TotalMilliseconds}ms while uploading chunk to AzureStorage", exception);
                    }
                );
        }

        /// <summary>
        /// Loops until Take reports no more chunks. A chunk that still fails after the policy gives
        /// up is logged and rethrown, which stops the loop and leaves later chunks unsent.
        /// </summary>
        internal async Task StartAsync(CancellationToken cancellationToken = default)
        {
            while (_chunkQueue.Take(out var fileChunk))
            {
                // Checked before GetBytes, so a cancelled run never takes a buffer it would then
                // have to give back.
                cancellationToken.ThrowIfCancellationRequested();
                var bytes = _fileChunkReader.GetBytes(fileChunk.StartIndex, fileChunk.Length); // uses pooled buffer
                try
                {
                    // Every attempt reuses the same buffer, so it must stay out of the pool until
                    // the policy finishes. The policy's token ct is what UploadChunkAsync links
                    // with its timeout.
                    await _retryPolicy.ExecuteAsync(async (ct) =>
                    {
                        await UploadChunkAsync(fileChunk, bytes, ct).ConfigureAwait(false);
                    }, cancellationToken).ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    _intuneRepositoryLogger.LogException($"while uploading chunk of file to AzureStorage after {MaxRetries} retries", ex);
                    throw;
                }
                finally
                {
                    // Runs only after all attempts have ended, on success, failure or
                    // cancellation, so each chunk's buffer goes back exactly once.
                    _fileChunkReader.ReturnBytes(bytes); // returns buffer to pool
                }
            }
        }

        private async Task UploadChunkAsync(FileChunkInfo fileChunk, byte[] bytes, CancellationToken cancellationToken)
        {
            // Only the first fileChunk.Length bytes are sent, so a buffer longer than the chunk
            // does no harm.
            using var byteArrayContent = new ByteArrayContent(bytes, 0, fileChunk.Length);
            // Created fresh for each attempt, so a retry gets its full timeout again; the value is
            // read as milliseconds.
            using var timeoutCts = new CancellationTokenSource(TimeSpan.FromMilliseconds(NetUtil.GetUploadTimeoutValue()));
            // Cancels on either the caller's token or the per-attempt timeout. Only the caller's
            // token counts as requested cancellation in the retry filter: a timeout is rethrown
            // below without a token, so the filter retries it.
            using var linkedCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeoutCts.Token);

            // The id is decoded to ASCII only for this log line; the Base64 form is what goes into
            // the URL.
            _intuneRepositoryLogger.LogDebug($"Uploading file chunk {System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(fileChunk.Id))}");
            // Upload the chunk with timeout handling
            HttpResponseMessage response;
            try
            {
                // The URL is joined with '&', so AzureStorageUrl must already carry a query
                // string.
                response = await _anonymousHttpClient.PutAsync(_azureStorageFile.AzureStorageUrl + "&comp=block&blockid=" + fileChunk.Id, byteArrayContent, linkedCts.Token).ConfigureAwait(false);
            }
            catch (OperationCanceledException ex) when (timeoutCts.IsCancellationRequested && !cancellationToken.IsCancellationRequested)
            {
                // Surfaced without a cancelled token so that the retry filter treats it as a timeout.
                throw new TaskCanceledException("Chunk upload timed out.", ex);
            }
            // A non-success status throws HttpRequestException, which the policy retries.
            response.EnsureSuccessStatusCode();
        }

        /// <summary>
        /// Disposes only the HttpClient, which owns the handler built in the constructor; any error
        /// is swallowed.
        /// </summary>
        public void Dispose()
        {
            try
            {
                _anonymousHttpClient?.Dispose();
            }
            catch (Exception)
            {
                // ignore
            }
        }
    }
}
