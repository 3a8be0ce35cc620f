/*
 * Uploads a local file to an Azure Storage blob in blocks. The file is split into fixed-size chunk
 * descriptors in a shared queue, several ChunkQueueConsumer tasks pull chunks from it and PUT them
 * in parallel, and the block list is then committed in index order. During the upload, a
 * background task watches the storage URL's expiration and asks Intune to renew it, polling Graph
 * until renewal succeeds. One FileChunkProvider is shared by every consumer. A cancellation token,
 * fired in the finally block, stops the renewal loop whether UploadFile returns or throws.
 */
namespace CyraTia
{
  using Newtonsoft.Json;
  using VellaRix;
  using TordeNia.Intune;
  using System;
  using System.Linq;
  using System.Text;
  using System.Collections.Generic;
  using System.Net.Http;
  using System.IO;
  using System.Threading;
  using System.Threading.Tasks;
  using System.Net;

  public class AzureStorageUploader
  {
    /// <summary>
    /// UploadFile clamps this to the 1–10 range, so 0 becomes 1 and 50 becomes 10.
    /// </summary>
    public int AzureUploaderMaxThreadCount { get; set; } = DEFAULT_MAX_THREAD_COUNT;
    /// <summary>
    /// UploadFile clamps this to 2–12 MiB, so 64 MiB becomes 12 MiB and 1 MiB becomes 2 MiB.
    /// </summary>
    public long ChunkSize { get; set; } = DEFAULT_MAX_CHUNK_SIZE;

    private UrlFactory UrlFact { get; set; }
    private IIntuneProxy IntuneProxy { get; set; }

    /// <summary>
    /// These bounds are applied in UploadFile. DEFAULT_MAX_THREAD_COUNT is also the renewal poll
    /// count in RenewAzureStorageUrl.
    /// </summary>
    private const long DEFAULT_MIN_CHUNK_SIZE = 2 * 1024 * 1024;
    private const long DEFAULT_MAX_CHUNK_SIZE = 12 * 1024 * 1024;
    private const int DEFAULT_MIN_THREAD_COUNT = 1;
    private const int DEFAULT_MAX_THREAD_COUNT = 10;
    private readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings
    {
      DefaultValueHandling = DefaultValueHandling.Ignore,
      NullValueHandling = NullValueHandling.Ignore,
      Formatting = Formatting.Indented,
      DateFormatHandling = DateFormatHandling.IsoDateFormat
    };
    private IWebProxy WebProxy { get; set; }

    public AzureStorageUploader(UrlFactory urlFact, IIntuneProxy intuneProxy, IWebProxy webProxy)
    {
      UrlFact = urlFact;
      this.IntuneProxy = intuneProxy;
      this.WebProxy = webProxy;
    }

    public void UploadFile(AzureStorageFile azureStorageFile)
    {
      CancellationTokenSource cancellationTokenSrc = new CancellationTokenSource();
      var fileChunkProvider = new FileChunkProvider(azureStorageFile.FilePath);
      var chunkQueue = new FileChunkQueue();
      var chunkSize = Math.Max(
        DEFAULT_MIN_CHUNK_SIZE,
        Math.Min(DEFAULT_MAX_CHUNK_SIZE, ChunkSize));
      var fileInfo = new FileInfo(azureStorageFile.FilePath);
      long fileSize = fileInfo.Length;
      var blockIds = new List<string>();
      // For example, a 30 MiB file with 12 MiB chunks gives ceil(2.5) = 3 chunks, while an empty
      // file gives zero chunks and an empty block list.
      var chunkCount = Math.Ceiling((double)(fileSize) / chunkSize);

      for (var i = 0L; i < chunkCount; i++)
      {
        // Each block id is the Base64 of the four-digit, zero-padded index, so index 7 becomes
        // "0007". This keeps every id the same length while the index stays below 10000.
        var blockId = Convert.ToBase64String(Encoding.ASCII.GetBytes(i.ToString("0000")));
        blockIds.Add(blockId);
        var start = i * (long)chunkSize;
        // The last chunk holds only the remaining bytes: in the 30 MiB example, chunk 2 starts at
        // 24 MiB and is 6 MiB long. The value fits in an int because chunks never exceed 12 MiB.
        var length = (int)Math.Min(chunkSize, fileSize - start);
        chunkQueue.Add(new FileChunkInfo(blockId, start, length));
      }

      try
      {
        // The renewal loop is started without awaiting it. It runs until the finally block cancels
        // the token, and any exception it throws is not observed here.
        Task.Run(() => RenewAzureStorageUrl(azureStorageFile, cancellationTokenSrc.Token));
        var startWriteDate = DateTime.Now;
        var uploaderThreadCount = Math.Max(DEFAULT_MIN_THREAD_COUNT, Math.Min(DEFAULT_MAX_THREAD_COUNT, AzureUploaderMaxThreadCount));
        Logger.Write($"Uploading {chunkQueue.Count} chunks to Azure using {uploaderThreadCount} threads and chunk size: {chunkSize:N0}.", Logger.Severity.Debug);
        Task[] tasks = new Task[uploaderThreadCount];

        for (var i = 0; i < uploaderThreadCount; i++)
        {
          // Each task builds its own consumer, with its own HttpClient, around the same queue and
          // provider. A task ends when the queue is drained or a chunk fails three times.
          tasks[i] = Task.Run(() =>
          {
            using (var chunkConsumer = new ChunkQueueConsumer(
              azureStorageFile.AzureStorageUrl,
              chunkQueue,
              fileChunkProvider,
              WebProxy))
            {
              chunkConsumer.Start();
            }
          });
        }

        // If any consumer gives up, WaitAll throws an AggregateException. In that case the block
        // list is never committed, but the finally block still runs.
        Task.WaitAll(tasks);
        var timeSpan = DateTime.Now.Subtract(startWriteDate);
        Logger.Write(string.Format(
          "File uploaded in {0:0.00} seconds ({1:0.00}MB/s)",
          timeSpan.TotalSeconds,
          fileSize / timeSpan.TotalSeconds / 1024 / 1024));
        // blockIds keeps index order, so blocks are committed in file order even though the bag
        // handed them out in arbitrary order.
        FinalizeFileUpload(azureStorageFile.AzureStorageUrl, blockIds);
      }
      finally
      {
        // The renewal loop only notices cancellation at its next check, which can be up to 30
        // seconds later because of its sleep.
        cancellationTokenSrc.Cancel();
        cancellationTokenSrc.Dispose();
        fileChunkProvider.Dispose();
      }
    }

    /// <summary>
    /// Wakes every 30 seconds and starts a renewal once the URL is within two minutes of expiring.
    /// After a successful renewal, the stored expiration moves forward and the checks go quiet
    /// again.
    /// </summary>
    private void RenewAzureStorageUrl(AzureStorageFile azureStorageFile, CancellationToken cancellationToken)
    {
      Logger.Write($"Monitoring {azureStorageFile.AzureStorageUrl} for expiration. " +
        $"Expiration date: {azureStorageFile.UrlExpirationDateTime:o} " +
        $"Current date: {DateTime.UtcNow:o}", Logger.Severity.Debug);
      while (true)
      {
        if (cancellationToken.IsCancellationRequested)
        {
          break;
        }

        if (DateTime.UtcNow.AddMinutes(2).CompareTo(azureStorageFile.UrlExpirationDateTime) >= 0)
        {
          try
          {
            Logger.Write($"Renewing an AzureStorage Url. [{azureStorageFile.AzureStorageUrl}].");
            // This relative Graph path to the content file is used both for the renew action and
            // for polling the file's state.
            var url = $"{azureStorageFile.AppId}/microsoft.graph.win32LobApp/contentVersions/{azureStorageFile.ContentVersionId}/Files/{azureStorageFile.FileId}";
            IntuneProxy.Post(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{url}/renewUpload"), "");
            var mobileAppContentFile = WaitAzureProcess(url, DEFAULT_MAX_THREAD_COUNT, 5000, cancellationToken);
            azureStorageFile.UrlExpirationDateTime = mobileAppContentFile.azureStorageUriExpirationDateTime;
          }
          catch (AzureException)
          {
            // An AzureException means Graph reported a failed renewal state, and it ends the
            // monitoring loop. Other errors are only logged.
            throw;
          }
          catch (Exception ex)
          {
            Logger.WriteException("while renewing an AzureStorage Url. Will retry…", ex);
          }
        }
        Thread.Sleep(30000);
      }
    }

    /// <summary>
    /// Returns the last content-file state that was read successfully. It returns null if every
    /// attempt failed, or if cancellation came before the first attempt.
    /// </summary>
    private MobileAppContentFile WaitAzureProcess(string url, int maxRetries, int delay, CancellationToken cancellationToken)
    {
      MobileAppContentFile mobileAppContentFile = null;
      // The one-second pause gives the renew request time to register before the first poll.
      Thread.Sleep(1000);
      while (maxRetries > 0)
      {
        if (cancellationToken.IsCancellationRequested)
        {
          break;
        }
        // The count is decremented before the call, so failed or pending attempts use up the
        // budget alike.
        maxRetries--;
        try
        {
          mobileAppContentFile = null;
          var response = IntuneProxy.GetFromIntune(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, url));
          mobileAppContentFile = JsonConvert.DeserializeObject<MobileAppContentFile>(response, _jsonSettings);
        }
        catch (Exception ex)
        {
          Logger.WriteException("while waiting for an AzureStorage Url to be renewed. Will retry in few seconds…", ex);
        }

        if (mobileAppContentFile != null)
        {
          if (mobileAppContentFile.uploadState == MobileAppContentFileUploadState.azureStorageUriRenewalSuccess)
          {
            Logger.Write($"AzureStorage Url renewal process finished. New expiration date: {mobileAppContentFile.azureStorageUriExpirationDateTime:o}");
            break;
          }

          // Any state other than renewal success or renewal pending is fatal and is not retried.
          if (mobileAppContentFile.uploadState != MobileAppContentFileUploadState.azureStorageUriRenewalPending)
          {
            throw new AzureException($"Fail to renew an AzureStorage Url: {mobileAppContentFile.uploadState}");
          }
        }
        Thread.Sleep(delay);
      }

      if (maxRetries <= 0)
      {
        Logger.Write($"Fail to renew an AzureStorage Url. Maximum retry reached. {mobileAppContentFile?.uploadState}", Logger.Severity.Warning);
      }

      return mobileAppContentFile;
    }

    /// <summary>
    /// Builds an Azure Put Block List body that lists every id as Latest, then PUTs it. This makes
    /// the uploaded blocks the blob's committed content.
    /// </summary>
    private void FinalizeFileUpload(string url, List<string> blockIds)
    {
      Logger.Write($"Finalizing upload of {blockIds.Count} blocks. [{url}]");
      var body = "<?xml version=\"1.0\" encoding=\"utf-8\"?>" +
        "<BlockList>";
      foreach (var blockId in blockIds)
      {
        body += $"<Latest>{blockId}</Latest>";
      }
      body += "</BlockList>";

      // Allows three attempts in total, one second apart. On the third failure the exception is
      // logged along with the last response body and then rethrown.
      var maxRetries = 3;
      var responseBody = string.Empty;
      while (true)
      {
        try
        {
          // The storage URL already carries a query string, so the comp parameter is appended with
          // an ampersand.
          var response = IntuneProxy.PutToAzure(url + $"&comp=blocklist", body);
          // The body is read before the status check so that it can be logged if the check throws.
          responseBody = response.Content.ReadAsStringAsync().Result;
          response.EnsureSuccessStatusCode();
        }
        catch (Exception ex)
        {
          maxRetries--;
          if (maxRetries > 0)
          {
            Logger.WriteException($"while finalizing AzureStorage upload. Retrying… [{responseBody}]", ex);
            Thread.Sleep(1000);
          }
          else
          {
            Logger.WriteException($"while finalizing AzureStorage upload. [{responseBody}]", ex);
            throw;
          }
          continue;
        }
        break;
      }
    }
  }
}
