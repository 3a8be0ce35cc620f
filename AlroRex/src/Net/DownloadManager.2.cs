/*
 * Downloads files and strings over HTTP through a fresh WebClientExtension per call, each set up
 * with the stored proxy, user agent and TLS preparation, and queues payloads for background
 * retrieval through a QueueManager. File downloads first create the destination folder and delete
 * any existing file. The async variants turn WebClient's completion events into Tasks through a
 * TaskCompletionSource and cancel through CancelAsync. The timeout passed to the constructor goes
 * only to the QueueManager; direct downloads read their timeout from NetUtil on each call.
 * Disposing the manager disposes the queue manager.
 */
using System;
using System.IO;
using System.Net;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using CylaTra;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Net;

public class DownloadManager : IDownloader
{
    public const string LOCAL_CONTENT_URI = @"\\localhost\rallatixrepository";

    private readonly object _locker = new();
    private readonly VelverenLogger? _logger;
    private readonly IWebProxy? _proxy;
    private readonly QueueManager _queueManager;
    private readonly string _userAgent;
    private bool disposedValue;

    /// <summary>
    /// Resolves one proxy instance from the factory and reads the user agent and download timeout
    /// from NetUtil, then delegates to the full constructor.
    /// </summary>
    public DownloadManager(ILocalContentManager localContentMgr, IFileCacheManager fileCacheMgr,
        IFactory<IWebProxy> proxyFactory, AlroRex.Factories.ILoggerFactory? loggerFactory = null) :
        this(localContentMgr, fileCacheMgr, proxyFactory.CreateInstance(), NetUtil.GetUserAgent(),
            NetUtil.GetDownloadTimeoutValue(), loggerFactory)
    {
    }

    /// <summary>
    /// Proxy and user agent are kept for the per-call clients, and the queue manager is built with
    /// the same proxy, user agent, timeout and logger factory.
    /// </summary>
    public DownloadManager(ILocalContentManager localContentMgr, IFileCacheManager fileCacheMgr, IWebProxy? proxy,
        string userAgent, int timeout, Factories.ILoggerFactory? loggerFactory = null)
    {
        _logger = loggerFactory?.CreateInstance("DownloadManager");
        _proxy = proxy;
        _queueManager = new QueueManager(localContentMgr, fileCacheMgr, _proxy, userAgent, timeout, loggerFactory);
        _userAgent = userAgent;
    }

    public void DownloadFile(PayloadFile payload)
    {
        var destination = payload.DestinationFile;
        var source = payload.Source;

        // The folder must exist before WebClient writes the file; Refresh reloads FileInfo's
        // cached state before the old file is deleted, so each download starts from an empty
        // target.
        destination.CreateFolderForFile();
        destination.Refresh();
        FileSystem.DeleteFile(destination);
        _logger?.LogInformation($"{(_proxy == null ? "Starting HTTP download with no proxy for: " : "Starting HTTP download with proxy enabled for: ")}{source}");

        using var webClient = new WebClientExtension(NetUtil.GetDownloadTimeoutValue(), _logger);
        // TLS preparation is done for this source and proxy before the request is sent.
        NetUtil.PrepareTlsForDownload(source, _proxy, _logger);
        webClient.Proxy = _proxy;
        webClient.Headers.Add(HttpRequestHeader.UserAgent, _userAgent);
        // Blocks until the transfer ends; WebClient exceptions reach the caller unchanged.
        webClient.DownloadFile(source, destination.FullName);
    }

    public void DownloadFile(Uri catalogUrl, string fullName)
    {
        // Wraps the URL and path in a PayloadFile so both overloads share the same preparation and
        // logging.
        DownloadFile(new PayloadFile { Source = catalogUrl, DestinationFile = new FileInfo(fullName) });
    }

    public async Task DownloadFileAsync(Uri catalogUrl, string fullName, IProgress<int>? progress = null,
        CancellationToken cancellationToken = default)
    {
        var destination = new FileInfo(fullName);
        destination.CreateFolderForFile();
        destination.Refresh();
        FileSystem.DeleteFile(destination);
        _logger?.LogInformation($"{(_proxy == null ? "Starting HTTP download with no proxy for: " : "Starting HTTP download with proxy enabled for: ")}{catalogUrl}");
        _logger?.LogInformation($"File will be downloaded to {destination.FullName}");
        using var webClient = new WebClientExtension(NetUtil.GetDownloadTimeoutValue(), _logger);
        NetUtil.PrepareTlsForDownload(catalogUrl, _proxy, _logger);
        webClient.Proxy = _proxy;
        webClient.Headers.Add(HttpRequestHeader.UserAgent, _userAgent);
        // Forwards WebClient's percentage (0 to 100); with no progress sink the events are
        // ignored.
        webClient.DownloadProgressChanged += (_, e) => { progress?.Report(e.ProgressPercentage); };

        var tcs = new TaskCompletionSource<bool>();
        // Maps the completion event onto the task: cancelled becomes a cancelled task, an error
        // becomes a faulted task, and anything else completes it. TrySet calls ignore any later
        // signal.
        webClient.DownloadFileCompleted += (_, e) =>
        {
            if (e.Cancelled)
                tcs.TrySetCanceled();
            else if (e.Error != null)
                tcs.TrySetException(e.Error);
            else
                tcs.TrySetResult(true);
        };

        webClient.DownloadFileAsync(catalogUrl, destination.FullName);

        // Registered after the download starts, so a token that is already cancelled runs
        // CancelAsync at once. The registration is disposed after the await, before the client is
        // disposed.
        using (cancellationToken.Register(() => webClient.CancelAsync()))
        {
            await tcs.Task.ConfigureAwait(false);
        }
    }

    public string DownloadString(Uri url)
    {
        // Uses the metadata timeout, not the download timeout, because string downloads fetch
        // small responses.
        using var webClient = new WebClientExtension(NetUtil.GetMetadataTimeoutValue(), _logger);
        NetUtil.PrepareTlsForDownload(url, _proxy, _logger);
        webClient.Proxy = _proxy;
        webClient.Headers.Add(HttpRequestHeader.UserAgent, _userAgent);
        return webClient.DownloadString(url);
    }

    public async Task<string> DownloadStringAsync(Uri url, IProgress<int>? progress = null,
        CancellationToken cancellationToken = default)
    {
        using var webClient = new WebClientExtension(NetUtil.GetMetadataTimeoutValue(), _logger);
        NetUtil.PrepareTlsForDownload(url, _proxy, _logger);
        webClient.Proxy = _proxy;
        webClient.Headers.Add(HttpRequestHeader.UserAgent, _userAgent);
        webClient.DownloadProgressChanged += (_, e) => { progress?.Report(e.ProgressPercentage); };

        var tcs = new TaskCompletionSource<string>();
        // e.Result is read only on the success path; on cancellation or error the task ends
        // without it.
        webClient.DownloadStringCompleted += (_, e) =>
        {
            if (e.Cancelled)
                tcs.TrySetCanceled();
            else if (e.Error != null)
                tcs.TrySetException(e.Error);
            else
                tcs.TrySetResult(e.Result!);
        };

        webClient.DownloadStringAsync(url);

        using (cancellationToken.Register(() => webClient.CancelAsync()))
        {
            var result = await tcs.Task.ConfigureAwait(false);
            return result;
        }
    }

    public DownloadJob RetrieveFile(PayloadFile payloadFile)
    {
        // The lock serialises job creation and enqueueing across threads; the caller gets back the
        // job object for tracking.
        lock (_locker)
        {
            var job = new DownloadJob(payloadFile);
            _queueManager.Add(job);

            return job;
        }
    }

    #region IDisposable Support

    /// <summary>
    /// disposedValue makes repeated calls no-ops; managed members are released only when disposing
    /// is true.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
        if (disposedValue) return;
        if (disposing)
        {
            // free other managed objects that implement
            // IDisposable only
            _queueManager?.Dispose();
        }

        disposedValue = true;
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    #endregion
}
