/*
 * Fetches files and strings over HTTP, synchronously or asynchronously, and applies the same proxy
 * and user-agent header to each request; it also hands queued payloads to a QueueManager. Each
 * download call creates its own WebClientExtension inside a using block, runs
 * NetUtil.PrepareTlsForDownload before issuing the request, and disposes the client afterwards, so
 * no client state carries from one call to the next. The file downloads first ensure the
 * destination folder exists and delete any file already at the target path. The async variants
 * turn the client's completion events into a task through a TaskCompletionSource. Disposing the
 * manager disposes the queue manager.
 */
using System;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using CylaTra;

namespace AlroRex.Net
{
    public class DownloadManager : IDownloader, IDisposable
    {
        public const string LOCAL_CONTENT_URI = "\\\\localhost\\patchmypcrepository";
        private readonly VelverenLogger _logger;
        private readonly IWebProxy _proxy;
        private readonly QueueManager _queueManager;
        private readonly string _userAgent;
        private bool disposedValue;

        /// <summary>
        /// Convenience constructor: it asks the factory for a proxy instance, takes the user agent
        /// and download timeout from NetUtil, and then delegates to the full constructor.
        /// </summary>
        public DownloadManager(ILocalContentManager localContentMgr, IFileCacheManager fileCacheMgr,
            IFactory<IWebProxy> proxyFactory, ILoggerFactory loggerFactory = null)
            : this(localContentMgr, fileCacheMgr, proxyFactory.CreateInstance(), NetUtil.GetUserAgent(),
                NetUtil.GetDownloadTimeoutValue(), loggerFactory)
        {
        }

        /// <summary>
        /// Makes job creation and enqueueing in RetrieveFile happen as one step when several
        /// threads call it at once.
        /// </summary>
        private readonly object _locker = new object();

        public DownloadManager(ILocalContentManager localContentMgr, IFileCacheManager fileCacheMgr, IWebProxy proxy,
            string userAgent, int timeout, ILoggerFactory loggerFactory = null)
        {
            // The logger stays null when no factory is supplied, which is why every log call below
            // uses the null-conditional operator.
            _logger = loggerFactory?.CreateInstance("DownloadManager");
            _proxy = proxy;

            // The queue manager receives the same proxy, user agent and timeout, and it is
            // released in Dispose(bool).
            _queueManager = new QueueManager(localContentMgr, fileCacheMgr, _proxy, userAgent, timeout, loggerFactory);

            _userAgent = userAgent;
        }

        public void DownloadFile(PayloadFile payload)
        {
            FileInfo fi = payload.DestinationFile;
            Uri source = payload.Source;

            // Creating the folder before deleting means a missing directory never breaks the call,
            // and the transfer always writes a fresh file instead of relying on overwrite; Refresh
            // updates the cached FileInfo state between the two steps.
            FileSystem.CreateFolderForFile(fi.FullName);
            fi.Refresh();
            FileSystem.DeleteFile(fi.FullName);

            _logger?.LogInformation(
                $"{(_proxy == null ? "Starting HTTP download with no proxy for: " : "Starting HTTP download with proxy enabled for: ")}{source}");
            // File transfers use the download timeout, whereas the string methods below use the
            // metadata timeout.
            using (WebClientExtension webClient = new WebClientExtension(NetUtil.GetDownloadTimeoutValue(), _logger))
            {
                // TLS preparation receives the source and proxy and must run before the request is
                // issued.
                NetUtil.PrepareTlsForDownload(source, _proxy, _logger);
                webClient.Proxy = _proxy;
                webClient.Headers.Add(HttpRequestHeader.UserAgent, _userAgent);
                webClient.DownloadFile(source, fi.FullName);
            }
        }

        public void DownloadFile(Uri catalogUrl, string fullName)
        {
            // Wraps the arguments in a PayloadFile so that both synchronous overloads share one
            // code path.
            DownloadFile(new PayloadFile {Source = catalogUrl, DestinationFile = new FileInfo(fullName)});
        }

        public async Task DownloadFileAsync(Uri catalogUrl, string fullName, IProgress<int> progress = null,
            CancellationToken cancellationToken = default)
        {
            FileInfo fi = new FileInfo(fullName);

            FileSystem.CreateFolderForFile(fi.FullName);
            fi.Refresh();
            FileSystem.DeleteFile(fi.FullName);

            _logger?.LogInformation(
                $"{(_proxy == null ? "Starting HTTP download with no proxy for: " : "Starting HTTP download with proxy enabled for: ")}{catalogUrl}");
            _logger?.LogInformation($"File will be downloaded to {fi.FullName}");

            using (WebClientExtension webClient = new WebClientExtension(NetUtil.GetDownloadTimeoutValue(), _logger))
            {
                NetUtil.PrepareTlsForDownload(catalogUrl, _proxy, _logger);
                webClient.Proxy = _proxy;
                webClient.Headers.Add(HttpRequestHeader.UserAgent, _userAgent);

                // Forwards the client's percentage progress, which runs from 0 to 100; progress
                // may be null.
                webClient.DownloadProgressChanged += (sender, e) => { progress?.Report(e.ProgressPercentage); };

                TaskCompletionSource<bool> tcs = new TaskCompletionSource<bool>();

                // Each outcome maps to one task state: a cancelled transfer gives a cancelled
                // task, an error faults the task with that same exception, and otherwise the task
                // completes.
                webClient.DownloadFileCompleted += (sender, e) =>
                {
                    if (e.Cancelled)
                        tcs.TrySetCanceled();
                    else if (e.Error != null)
                        tcs.TrySetException(e.Error);
                    else
                        tcs.TrySetResult(true);
                };

                // Returns at once; the result arrives later through DownloadFileCompleted.
                webClient.DownloadFileAsync(catalogUrl, fi.FullName);

                // When the token fires, CancelAsync makes the client raise its completed event
                // with Cancelled set. An already-cancelled token runs the callback immediately.
                // The registration is disposed once the task ends, before the client is disposed.
                using (cancellationToken.Register(() => webClient.CancelAsync()))
                {
                    await tcs.Task.ConfigureAwait(false);
                }
            }
        }

        public string DownloadString(Uri url)
        {
            using (WebClientExtension client = new WebClientExtension(NetUtil.GetMetadataTimeoutValue(), _logger))
            {
                NetUtil.PrepareTlsForDownload(url, _proxy, _logger);
                client.Proxy = _proxy;
                client.Headers.Add(HttpRequestHeader.UserAgent, _userAgent);
                return client.DownloadString(url);
            }
        }

        /// <inheritdoc />
        public async Task<string> DownloadStringAsync(Uri url, IProgress<int> progress = null,
            CancellationToken cancellationToken = default)
        {
            using (WebClientExtension webClient = new WebClientExtension(NetUtil.GetMetadataTimeoutValue(), _logger))
            {
                NetUtil.PrepareTlsForDownload(url, _proxy, _logger);
                webClient.Proxy = _proxy;
                webClient.Headers.Add(HttpRequestHeader.UserAgent, _userAgent);

                webClient.DownloadProgressChanged += (sender, e) => { progress?.Report(e.ProgressPercentage); };

                TaskCompletionSource<string> tcs = new TaskCompletionSource<string>();

                webClient.DownloadStringCompleted += (sender, e) =>
                {
                    if (e.Cancelled)
                        tcs.TrySetCanceled();
                    else if (e.Error != null)
                        tcs.TrySetException(e.Error);
                    else
                        tcs.TrySetResult(e.Result);
                };

                webClient.DownloadStringAsync(url);

                using (cancellationToken.Register(() => webClient.CancelAsync()))
                {
                    // The awaited value is the e.Result string set in the completion handler.
                    return await tcs.Task.ConfigureAwait(false);
                }
            }
        }

        /// <summary>
        /// Returns the job without waiting, because the queue manager performs the transfer;
        /// callers must track progress through the returned job.
        /// </summary>
        public DownloadJob RetrieveFile(PayloadFile payloadFile)
        {
            lock (_locker)
            {
                DownloadJob job = new DownloadJob(payloadFile);

                _queueManager.Add(job);
                return job;
            }
        }

        #region IDisposable Support

        /// <summary>
        /// The flag turns repeated Dispose calls into no-ops; only the managed queue manager needs
        /// releasing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    _queueManager?.Dispose();
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
