/*
 * Uploads a local file to an Azure Storage blob as parallel blocks and then commits them as one
 * blob, while a background loop keeps the upload's storage URL from expiring. UploadFileAsync
 * splits the file into numbered chunks on a shared queue, starts one renewal task and up to ten
 * consumer tasks that are each given that queue, and once all consumers finish sends the block
 * list through FinalizeFileUploadAsync. RenewAzureStorageUrlAsync checks the expiry every 30
 * seconds and, when it is near, asks Intune to renew and polls the content file through
 * WaitAzureProcessAsync, writing the new URL and expiry back into the shared AzureStorageFile.
 * Three Polly retry policies built in the constructor govern renewal, status polling and the final
 * commit.
 */
using Newtonsoft.Json;

using TordeNia.Intune;
using CyraTia;

using velveren.Logger;
using velveren.Logger.Extensions;

using AlroRex.Factories;
using AlroRex.Intune.Interfaces;
using AlroRex.Net;

using Polly;
using Polly.Retry;

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Intune;

/// <summary>
/// Represents the AzureStorageUploader class.
/// </summary>
public class AzureStorageUploader
{
    /// <summary>
    /// Upper bound of the chunk-size clamp: 12,582,912 bytes, 12 MiB.
    /// </summary>
    private const long DEFAULT_MAX_CHUNK_SIZE = 12582912; //12MB
    private const int DEFAULT_MAX_THREAD_COUNT = 10;
    /// <summary>
    /// Lower bound of the chunk-size clamp: 2,097,152 bytes, 2 MiB.
    /// </summary>
    private const long DEFAULT_MIN_CHUNK_SIZE = 2097152; // 2MB
    private const int DEFAULT_MIN_THREAD_COUNT = 1;
    /// <summary>
    /// Retry count shared by the renewal and status-polling policies, so each allows up to six
    /// tries in total.
    /// </summary>
    private const int MaxRetryAttempts = 5;
    private const int FinalizeMaxRetries = 3;
    /// <summary>
    /// Base delay of the finalize policy, doubled on each retry.
    /// </summary>
    private const int FinalizeRetryDelayMs = 1000;
    
    private readonly AsyncRetryPolicy        _azureProcessWaitRetryPolicy;
    private readonly AsyncRetryPolicy        _azureUrlRenewalRetryPolicy;
    private readonly AsyncRetryPolicy        _finalizeUploadRetryPolicy;
    private readonly VelverenLogger             _intuneRepositoryLogger;
    /// <summary>
    /// Used when deserializing the content-file status returned while polling.
    /// </summary>
    private readonly JsonSerializerSettings _jsonSettings = new()
    {
        DefaultValueHandling = DefaultValueHandling.Ignore,
        NullValueHandling    = NullValueHandling.Ignore,
        Formatting           = Formatting.Indented,
        DateFormatHandling   = DateFormatHandling.IsoDateFormat
    };

    /// <summary>
    /// Requested parallelism, clamped to 1..10 at upload time: 0 becomes 1, 50 becomes 10.
    /// </summary>
    public int AzureUploaderMaxThreadCount { get; set; } = DEFAULT_MAX_THREAD_COUNT;
    /// <summary>
    /// Requested block size, clamped at upload time between the 2 MiB and 12 MiB bounds.
    /// </summary>
    public long ChunkSize { get; set; } = DEFAULT_MAX_CHUNK_SIZE;
    public AzureStorageUploader(UrlFactory urlFact, IIntuneProxy intuneProxy, IWebProxy webProxy, VelverenLogger logger)
    {
        UrlFact              = urlFact;
        IntuneProxy          = intuneProxy;
        WebProxy             = webProxy;
        _intuneRepositoryLogger = logger;
        // Retries any exception except AzureUploadException, so a non-retryable status from
        // WaitAzureProcessAsync ends the renewal at once, while a pending status that outlasted
        // polling makes the whole renewal request and poll start again, 5 seconds apart, up to 5
        // times.
        _azureUrlRenewalRetryPolicy = Policy
                                     .Handle<Exception>(
                                                        ex => ex is not AzureUploadException)
                                     .WaitAndRetryAsync(MaxRetryAttempts,
                                                        retryAttempt =>
                                                        {
                                                            // Constant 5-second wait between retries
                                                            return TimeSpan.FromSeconds(5);
                                                        },
                                                        (exception, timeSpan, retryCount, context) =>
                                                        {
                                                            _intuneRepositoryLogger.LogException("while renewing Azure Storage URL", exception);
                                                            _intuneRepositoryLogger.LogWarning(
                                                                                               $"Will retry URL renewal in {timeSpan.TotalSeconds} seconds… (Attempt {retryCount}/{MaxRetryAttempts})");
                                                        });

        // Retries only HttpRequestException, which EnsureSuccessStatusCode throws for a
        // non-success status; delays are 1000 ms, 2000 ms and 4000 ms for retries 1 to 3.
        _finalizeUploadRetryPolicy = Policy
                                    .Handle<HttpRequestException>()
                                    .WaitAndRetryAsync(FinalizeMaxRetries,
                                                       retryAttempt =>
                                                           TimeSpan.FromMilliseconds(FinalizeRetryDelayMs * Math.Pow(2, retryAttempt - 1)),
                                                       (exception, timeSpan, retryCount, context) =>
                                                       {
                                                           _intuneRepositoryLogger.LogException(
                                                                                                $" - performing retry: {retryCount}/{FinalizeMaxRetries} after {timeSpan.TotalMilliseconds}ms while finalizing AzureStorage upload",
                                                                                                exception);
                                                       });
        // Retries pending states and AzureUploadException with a retryable state; the first wait
        // is 1 second and later waits 5 seconds, so six polls span about 21 seconds.
        _azureProcessWaitRetryPolicy = Policy
                                      .Handle<AzureUploadPendingException>()
                                      .Or<AzureUploadException>(ex =>
                                                                    IsRetryableRenewalState(ex))
                                      .WaitAndRetryAsync(MaxRetryAttempts,
                                                         retryAttempt =>
                                                         {
                                                             return retryAttempt == 1
                                                                        ?    TimeSpan.FromSeconds(1) // Start at 1 second
                                                                        :    TimeSpan.FromSeconds(5); // Then 5 seconds
                                                         },
                                                         (exception, timeSpan, retryCount, context) =>
                                                         {
                                                             _intuneRepositoryLogger.LogDebug(
                                                                                              $"Waiting for Azure renewal process (attempt {retryCount}/{MaxRetryAttempts})");
                                                         });
    }

    private IIntuneProxy IntuneProxy { get; set; }
    private UrlFactory UrlFact { get; set; }
    private IWebProxy WebProxy { get; set; }
    /// <summary>
    /// Returns true only for the renewal-failed and transient-error states; every other state is
    /// logged and left to propagate.
    /// </summary>
    private bool IsRetryableRenewalState(AzureUploadException ex)
    {
        if (ex == null) return false;

        var retryableStates = new[]
        {
            MobileAppContentFile.mobileAppContentFileUploadState.azureStorageUriRenewalFailed,
            MobileAppContentFile.mobileAppContentFileUploadState.transientError
        };

        var isRetryable = retryableStates.Contains(ex.AppContentFileUploadState);

        if (!isRetryable)
        {
            _intuneRepositoryLogger.LogDebug(
                                             $"Upload state {ex.AppContentFileUploadState} is not retryable");
        }

        return isRetryable;
    }
    private async Task<MobileAppContentFile> WaitAzureProcessAsync(string url, CancellationToken cancellationToken)
    {
        MobileAppContentFile mobileAppContentFile = null;
        var result = await _azureProcessWaitRetryPolicy.ExecuteAsync(async () =>
                                                                     {
                                                                         // Checked before each poll; the polling policy does
                                                                         // not handle OperationCanceledException, so
                                                                         // cancellation leaves this method without further
                                                                         // polls.
                                                                         if (cancellationToken.IsCancellationRequested)
                                                                         {
                                                                             throw new
                                                                                 OperationCanceledException("Azure process wait was cancelled",
                                                                                                            cancellationToken);
                                                                         }

                                                                         // Fetches the content file through the
                                                                         // app-management URL built from the relative path.
                                                                         var content =
                                                                             await
                                                                                 IntuneProxy.GetFromIntuneAsync(UrlFact.GetUrl(UrlFactory
                                                                                                                                   .Perimeter
                                                                                                                                   .AppManagement,
                                                                                                                               url))
                                                                                            .ConfigureAwait(false);
                                                                         mobileAppContentFile = JsonConvert
                                                                                                    .DeserializeObject<MobileAppContentFile>(content, _jsonSettings);

                                                                         // Any state other than renewal success or pending
                                                                         // raises AzureUploadException carrying that state,
                                                                         // which the policy retries only for renewal-failed
                                                                         // or transient-error states.
                                                                         if (mobileAppContentFile.uploadState !=
                                                                             MobileAppContentFile.mobileAppContentFileUploadState
                                                                                                 .azureStorageUriRenewalSuccess &&
                                                                             mobileAppContentFile.uploadState !=
                                                                             MobileAppContentFile.mobileAppContentFileUploadState.azureStorageUriRenewalPending)
                                                                         {
                                                                             throw new
                                                                                 AzureUploadException($"Azure URL renewal failed: {mobileAppContentFile.uploadState}",
                                                                                                      mobileAppContentFile.uploadState);
                                                                         }

                                                                         // Pending raises a separate exception type so the
                                                                         // policy polls again.
                                                                         if (mobileAppContentFile.uploadState ==
                                                                             MobileAppContentFile.mobileAppContentFileUploadState
                                                                                                 .azureStorageUriRenewalPending)
                                                                         {
                                                                             throw new
                                                                                 AzureUploadPendingException($"Azure URL renewal still pending: {mobileAppContentFile.uploadState}",
                                                                                                             mobileAppContentFile.uploadState);
                                                                         }

                                                                         if (mobileAppContentFile.uploadState ==
                                                                             MobileAppContentFile.mobileAppContentFileUploadState
                                                                                                 .azureStorageUriRenewalSuccess)
                                                                         {
                                                                             // If we get here but azureStorageUri is empty, throw retryable exception
                                                                             if (string.IsNullOrWhiteSpace(mobileAppContentFile.azureStorageUri))
                                                                             {
                                                                                 _intuneRepositoryLogger.LogDebug(
                                                                                                                  "Upload state is success but azureStorageUri is not yet available. Retrying...");
                                                                                 // A success state without a URI is treated as still
                                                                                 // pending, so the caller never receives an empty URL
                                                                                 // from this path.
                                                                                 throw new
                                                                                     AzureUploadPendingException("Azure Storage URI not yet available despite success state",
                                                                                                                 mobileAppContentFile.uploadState);
                                                                             }

                                                                             _intuneRepositoryLogger.LogInformation(
                                                                                                                    $"AzureStorage Url renewal process finished. New expiration date: {mobileAppContentFile.azureStorageUriExpirationDateTime:o}");
                                                                         }

                                                                         return mobileAppContentFile;
                                                                     })
                                                .ConfigureAwait(false);

        return result;
    }
    /// <summary>
    /// The file path must exist, since its length is read to plan the blocks before anything is
    /// sent.
    /// </summary>
    public async Task UploadFileAsync(AzureStorageFile azureStorageFile)
    {
        var cancellationTokenSrc = new CancellationTokenSource();
        var chunkProvider        = new FileChunkProvider(azureStorageFile.FilePath);
        var chunkQueue           = new FileChunkQueue();
        // Example: ChunkSize 1 MiB is raised to 2 MiB, 20 MiB is lowered to 12 MiB.
        var chunkSize            = Math.Max(DEFAULT_MIN_CHUNK_SIZE, Math.Min(DEFAULT_MAX_CHUNK_SIZE, ChunkSize));
        var fileInfo             = new FileInfo(azureStorageFile.FilePath);
        var fileSize             = fileInfo.Length;
        var blockIds             = new List<string>();
        // Example: a 30 MiB file with 12 MiB chunks gives 2.5, rounded up to 3 blocks; an empty
        // file gives 0 blocks and an empty block list.
        var blockCount           = Math.Ceiling((double)fileSize / chunkSize);

        for (var i = 0L; i < blockCount; i++)
        {
            // Index 0 formats as "0000" and encodes to "MDAwMA=="; the fixed four-digit format
            // keeps every id the same length for up to 10,000 blocks.
            var blockId = Convert.ToBase64String(Encoding.ASCII.GetBytes(i.ToString("0000")));
            blockIds.Add(blockId);
            var chunkStart = i * chunkSize;
            // Only the last chunk can be shorter: in the 30 MiB example it starts at 24 MiB and is
            // 6 MiB long; the cast fits because a chunk never exceeds 12 MiB.
            var actualChunkSize = (int)Math.Min(chunkSize, fileSize - chunkStart);
            chunkQueue.Add(new FileChunkInfo(blockId, chunkStart, actualChunkSize));
        }

        // Started before the consumers so the URL is watched for the whole upload; it stops only
        // when the token is cancelled in finally or it fails.
        var renewalTask = Task.Run(() => RenewAzureStorageUrlAsync(azureStorageFile, cancellationTokenSrc.Token));

        try
        {
            var maxThreadCount = Math.Max(DEFAULT_MIN_THREAD_COUNT, Math.Min(DEFAULT_MAX_THREAD_COUNT, AzureUploaderMaxThreadCount));
            _intuneRepositoryLogger.LogDebug($"Uploading {chunkQueue.Count} chunks to Azure using {maxThreadCount} threads and chunk size: {chunkSize:N0}.");
            using (_intuneRepositoryLogger.StartPerfTimer($"Uploading {chunkQueue.Count} chunks to Azure using {maxThreadCount} threads and chunk size: {chunkSize:N0}."))
            {
                var threads = new List<Task>();
                for (var i = 0; i < maxThreadCount; i++)
                {
                    // Each task builds its own consumer but shares the queue, chunk provider, file
                    // object and token with the others.
                    threads.Add(Task.Run(async () =>
                                         {
                                             using (ChunkQueueConsumer consumer = new(azureStorageFile, chunkQueue, chunkProvider, WebProxy, _intuneRepositoryLogger))
                                             {
                                                 await consumer.StartAsync(cancellationTokenSrc.Token).ConfigureAwait(false);
                                             }
                                         }, cancellationTokenSrc.Token));
                }

                // WhenAll waits for every consumer; if any faults, the exception surfaces after
                // all have ended, finalize is skipped and finally still runs.
                await Task.WhenAll(threads).ConfigureAwait(false);
            }

            // Reads AzureStorageUrl only now, so the commit goes to the latest URL written by the
            // renewal loop.
            await FinalizeFileUploadAsync(azureStorageFile.AzureStorageUrl, blockIds).ConfigureAwait(false);
        }
        finally
        {
            // Cancelling ends the renewal loop; awaiting it makes sure it has stopped before the
            // token source is disposed.
            cancellationTokenSrc.Cancel();
            try
            {
                // OperationCanceledException is the normal way the loop ends; other renewal faults
                // are logged here and not thrown, so they do not replace an upload exception
                // already in flight.
                await renewalTask.ConfigureAwait(false);
            }
            catch (OperationCanceledException) { }
            catch (Exception ex)
            {
                _intuneRepositoryLogger.LogException("while stopping Azure Storage URL renewal", ex);
            }

            cancellationTokenSrc.Dispose();
            // Disposed only after all consumers have finished with it.
            chunkProvider.Dispose();
        }
    }
    private async Task FinalizeFileUploadAsync(string url, List<string> blockIds)
    {
        _intuneRepositoryLogger.LogInformation($"Finalizing upload of {blockIds.Count} blocks. [{NetUtil.GetSanitizedUrl(url)}]");
        // The order of Latest entries sets the order of blocks in the committed blob, which
        // matches the chunk index order of blockIds; Latest asks the service for the most recently
        // uploaded copy of each id.
        var xmlList = @"<?xml version=""1.0"" encoding=""utf-8""?>" + @"<BlockList>";

        foreach (var blockId in blockIds)
        {
            xmlList += $@"<Latest>{blockId}</Latest>";
        }

        xmlList += "</BlockList>";
        var errMsg = string.Empty;
        try
        {
            await _finalizeUploadRetryPolicy.ExecuteAsync(async () =>
                                                          {
                                                              // Appends "&comp=blocklist" to the URL, so the URL
                                                              // is expected to carry a query string already; this
                                                              // is the Put Block List call that commits the
                                                              // blocks.
                                                              var response = await IntuneProxy.PutToAzureAsync(url + "&comp=blocklist", xmlList).ConfigureAwait(false);
                                                              var strResponse = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                                                              // Kept before the status check so the log in the
                                                              // catch shows the last response body the service
                                                              // returned.
                                                              errMsg = strResponse;
                                                              response.EnsureSuccessStatusCode();
                                                          }).ConfigureAwait(false);
        }
        catch ( Exception ex )
        {
            _intuneRepositoryLogger.LogException($"while finalizing AzureStorage upload. [{errMsg}]", ex);
            // Rethrown after logging so UploadFileAsync and its caller see the failure.
            throw;
        }
    }
    private async Task RenewAzureStorageUrlAsync(AzureStorageFile azureStorageFile, CancellationToken cancellationToken)
    {
        _intuneRepositoryLogger
           .LogDebug($"Monitoring {NetUtil.GetSanitizedUrl(azureStorageFile.AzureStorageUrl)} for expiration. " +
                     $"Expiration date: {azureStorageFile.UrlExpirationDateTime:o} " +
                     $"Current date: {DateTime.UtcNow:o}");

        // Runs until the token is cancelled or an exception escapes the renewal policy.
        while (true)
        {
            if (cancellationToken.IsCancellationRequested)
            {
                break;
            }

            // Renews when less than two minutes remain: with expiry at 10:05:00, a check at
            // 10:03:00 gives exactly 10:05:00, which compares as 0 and triggers renewal.
            if (DateTime.Compare(DateTime.UtcNow.AddMinutes(2), azureStorageFile.UrlExpirationDateTime) >= 0)
            {
                await _azureUrlRenewalRetryPolicy.ExecuteAsync(async () =>
                                                               {
                                                                   _intuneRepositoryLogger
                                                                      .LogInformation("Renewing an AzureStorage Url. [" +
                                                                                      NetUtil.GetSanitizedUrl(azureStorageFile.AzureStorageUrl) +
                                                                                      "].");
                                                                   // Relative path of the content file, shared by the
                                                                   // renewUpload request and the status polling.
                                                                   var url = $"{azureStorageFile.AppId}/microsoft.graph.win32LobApp/contentVersions/{azureStorageFile.ContentVersionId}/Files/{azureStorageFile.FileId}";
                                                                   // Posts an empty body to request renewal, then polls
                                                                   // until the new URL is reported.
                                                                   await IntuneProxy
                                                                        .PostToIntuneAsync(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement,
                                                                                                          $"{url}/renewUpload"),
                                                                                           "")
                                                                        .ConfigureAwait(false);
                                                                   var mobileAppContentFile =
                                                                       await WaitAzureProcessAsync(url, cancellationToken).ConfigureAwait(false);
                                                                   // Updates the same object the consumers and finalize
                                                                   // step hold, so later reads pick up the new URL and
                                                                   // expiry.
                                                                   azureStorageFile.AzureStorageUrl = mobileAppContentFile.azureStorageUri;
                                                                   azureStorageFile.UrlExpirationDateTime =
                                                                       mobileAppContentFile.azureStorageUriExpirationDateTime;
                                                               }).ConfigureAwait(false);
            }

            // The 30-second delay takes the token, so cancellation interrupts it by throwing
            // OperationCanceledException instead of waiting it out.
            await Task.Delay(TimeSpan.FromSeconds(30), cancellationToken).ConfigureAwait(false);
        }
    }
}

/// <summary>
/// Carries the content-file upload state with the message; the one-argument constructor leaves the
/// state at its default value.
/// </summary>
public class AzureUploadException : Exception
{
    public AzureUploadException(string message)
    {
        Message = message;
    }
    public AzureUploadException(string message, MobileAppContentFile.mobileAppContentFileUploadState appContentFileUploadState) : this(message)
    {
        AppContentFileUploadState = appContentFileUploadState;
    }
    public override string Message { get; }
    public MobileAppContentFile.mobileAppContentFileUploadState AppContentFileUploadState { get; }
}
/// <summary>
/// Signals a state that should be polled again rather than treated as a failure.
/// </summary>
public class AzureUploadPendingException : Exception
{
    public AzureUploadPendingException(string message, MobileAppContentFile.mobileAppContentFileUploadState uploadState) : base(message)
    {
        UploadState = uploadState;
    }
    public MobileAppContentFile.mobileAppContentFileUploadState UploadState { get; }
}
/// <summary>
/// Message is built from the app id and the captured message text of the inner exception.
/// </summary>
public class ApplicationCreationFailedException : Exception
{
    public string AppId { get; private set; } = string.Empty;
    public string InnerMessage { get; private set; } = string.Empty;
    public ApplicationCreationFailedException(string appId, Exception innerException)
    {
        AppId        = appId;
        InnerMessage = innerException.Message;
    }

    public override string Message => $"Unable to create an Intune application: [{AppId}]. {InnerMessage}";
}
/// <summary>
/// Same shape as the creation exception, with a message for a failed application update.
/// </summary>
public class ApplicationUpdatingExceptionException : Exception
{
    public string AppId { get; private set; } = string.Empty;
    public string InnerMessage { get; private set; } = string.Empty;
    public ApplicationUpdatingExceptionException(string appId, Exception innerException)
    {
        AppId        = appId;
        InnerMessage = innerException.Message;
    }

    public override string Message => $"Unable to update an Intune application: [{AppId}]. {InnerMessage}";
}
