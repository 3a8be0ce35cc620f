/*
 * Worker that drains the shared chunk queue. For each chunk it reads the bytes from the shared
 * provider, PUTs them as a block to the storage URL, and retries each chunk up to three times
 * before giving up. Each consumer owns an HttpClient that uses the given proxy and sends the
 * block-blob header. Disposing the consumer releases only that client, not the queue or the
 * provider.
 */
using CylaTra;
using VellaRix;
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;

namespace CyraTia
{
  internal class ChunkQueueConsumer : IDisposable
  {
    private readonly string _azureStorageUrl;
    private readonly FileChunkQueue _chunkQueue;
    private readonly FileChunkProvider _fileChunkReader;
    private readonly HttpClient _anonymousHttpClient;

    internal ChunkQueueConsumer(
      string azureStorageUrl,
      FileChunkQueue chunkQueue,
      FileChunkProvider fileChunkReader,
      IWebProxy webProxy)
    {
      _azureStorageUrl = azureStorageUrl;
      _chunkQueue = chunkQueue;
      _fileChunkReader = fileChunkReader;
      var httpClientHandler = new HttpClientHandler
      {
        Proxy = webProxy
      };
      _anonymousHttpClient = new HttpClient(httpClientHandler);
      // The header is set as a default, so every PUT from this client carries it.
      _anonymousHttpClient.DefaultRequestHeaders.Add("x-ms-blob-type", "BlockBlob");
    }

    internal void Start()
    {
      FileChunkInfo fileChunkInfo;

      // Returns false once the bag is empty. This consumer then stops, while others may still be
      // finishing their last chunk.
      while (_chunkQueue.Take(out fileChunkInfo))
      {
        // The buffer is read once and reused across retries, so a retry does not re-read the file.
        var chunk = _fileChunkReader.GetBytes(fileChunkInfo.StartIndex, fileChunkInfo.Length);
        var maxRetries = 3;

        while (true)
        {
          try
          {
            // Only the first Length bytes of the buffer are sent, so any trailing space in a
            // pooled buffer is ignored.
            using (var content = new ByteArrayContent(chunk, 0, fileChunkInfo.Length))
            {
              // Decodes the id back to its padded index for the log, for example "0007".
              Logger.Write($"Uploading file chunk {Encoding.ASCII.GetString(Convert.FromBase64String(fileChunkInfo.Id))}", Logger.Severity.Debug);
              // The chunk is sent as a block identified by its Base64 id. It stays uncommitted
              // until the block list is finalized.
              _anonymousHttpClient.PutAsync(
                  _azureStorageUrl + "&comp=block&blockid=" + fileChunkInfo.Id,
                  content).GetAwaiter().GetResult().EnsureSuccessStatusCode();
              break;
            }
          }
          catch (Exception ex)
          {
            maxRetries--;
            if (maxRetries > 0)
            {
              Logger.WriteException("while uploading a chunk of file to AzureStorage. Retrying…", ex);
              Thread.Sleep(1000);
            }
            else
            {
              Logger.WriteException("while uploading a chunk of file to AzureStorage.", ex);
              // After the third failure the exception propagates out of Start. This ends this
              // consumer's task and makes Task.WaitAll in the uploader throw.
              throw;
            }
          }
        }
        // The buffer goes back to the pool only after its chunk has been uploaded successfully.
        _fileChunkReader.ReturnBytes(chunk);
      }
    }

    public void Dispose()
    {
      try
      {
        _anonymousHttpClient.Dispose();
      }
      catch (Exception)
      {
        //Not important, fail silently
      }
    }
  }
}
