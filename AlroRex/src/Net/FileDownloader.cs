/*
 * Downloads one payload file over FTP or HTTP to a local path and records the outcome in the job's
 * DownloadResult. DownloadFile blocks on the provider's transfer task, then fills in either the
 * success fields or failure fields. The provider's progress and completion events come back into
 * the handlers here, which only write log lines. Those handlers read state that DownloadFile sets
 * before each transfer starts: the current URI, the destination FileInfo, the stopwatch and the
 * last logged percentage.
 */
namespace AlroRex.Net
{
    using global::AlroRex.Factories;
    using velveren.Logger.Extensions;
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.IO;
    using System.Net;
    using System.Threading.Tasks;
    using VelverenLogger = velveren.Logger.VelverenLogger;

    internal class FileDownloader
    {
        /// <summary>
        /// Written to HttpStatusCode on every failure path; LogWebException replaces it with the
        /// real status when the WebException carries an HTTP response.
        /// </summary>
        private const int DownloadFailedStatusCode = 999;

        private readonly VelverenLogger _logger;
        /// <summary>
        /// Restarted by DownloadFile just before the transfer and stopped by either completion
        /// handler, so its elapsed time covers only the transfer.
        /// </summary>
        private readonly Stopwatch Chrono = new Stopwatch();
        private IInternetProvider _internetProvider;

        /// <summary>
        /// Subscribes the four handlers once, for the instance's lifetime; a null logger factory
        /// leaves _logger null, and every log call uses ?. so logging is then skipped.
        /// </summary>
        internal FileDownloader(IInternetProvider internetProvider, ILoggerFactory loggerFactory = null)
        {
            _logger = loggerFactory?.CreateInstance("FileDownloader");

            _internetProvider = internetProvider;

            _internetProvider.OnFTPDownloadProgressEventHandler += OnFtpDownloadProgress; ;
            _internetProvider.OnFtpDownloadCompletedEventHandler += OnFtpDownloadCompleted;
            _internetProvider.OnHttpDownloadProgressEventHandler += OnHttpDownloadProgress;
            _internetProvider.OnHttpDownloadCompletedEventHandler += OnHttpDownloadCompleted;
        }

        /// <summary>
        /// These three properties hold only the state of the most recent DownloadFile call; the
        /// event handlers read them, so they must be set before the transfer begins.
        /// </summary>
        private Uri CurrentUri { get; set; }

        private FileInfo DestinationFile { get; set; }

        private int LastDownloadProgressValue { get; set; }

        /// <summary>
        /// Never throws for download errors: every failure is caught, the partial file is deleted,
        /// and the outcome is written into downloadJob.Result.
        /// </summary>
        internal void DownloadFile(DownloadJob downloadJob, string destinationFilePath)
        {
            try
            {
                // Marked as online content up front, so the origin is recorded whether the
                // download later succeeds or fails.
                downloadJob.Result.ContentSource = DownloadResult.FileOrigin.Online;
                LastDownloadProgressValue = 0;

                CurrentUri = downloadJob.PayloadFile.Source;
                DestinationFile = new FileInfo(destinationFilePath);

                // Creates any missing parent folders; without this the transfer could not create
                // the destination file.
                if (!DestinationFile.Directory.Exists) DestinationFile.Directory.Create();

                Chrono.Restart();

                LastDownloadProgressValue = 0;

                // Any scheme other than FTP, including https, takes the HTTP branch.
                if (downloadJob.PayloadFile.Source.Scheme == Uri.UriSchemeFtp)
                {
                    Task FileTransfer = _internetProvider.DownloadFTPFile(
                        downloadJob.PayloadFile.Source, DestinationFile.FullName);
                    // Wait blocks until the transfer ends and wraps any exception from the task in
                    // an AggregateException, which the first catch below handles.
                    FileTransfer.Wait();
                }
                else
                {
                    Task<DownloadResult> FileTransfer = _internetProvider.DownloadHttpFile(
                        downloadJob.PayloadFile, DestinationFile.FullName);
                    FileTransfer.Wait();

                    // Only the HTTP path can report a redirect; the job result takes over the flag
                    // and final URL from the provider's result.
                    if (FileTransfer.Result.IsRedirected)
                    {
                        downloadJob.Result.IsRedirected = true;
                        downloadJob.Result.RedirectedURL = FileTransfer.Result.RedirectedURL;
                    }
                }

                // Reached only if the wait returned without throwing, so a finished transfer is
                // treated as HTTP 200 regardless of protocol.
                downloadJob.Result.Cause = DownloadResult.Causes.Success;
                downloadJob.Result.ErrorMessage = string.Empty;
                downloadJob.Result.HttpStatusCode = (int)HttpStatusCode.OK;
                downloadJob.Result.IsSuccessful = true;
                downloadJob.Result.LocalContentPath = string.Empty;

                // FileInfo caches file attributes, so Refresh reloads them after the transfer has
                // written the file; otherwise Length could be stale.
                DestinationFile.Refresh();

                downloadJob.Result.Size = DestinationFile.Length;
            }
            catch (AggregateException aEx)
            {
                // Removes whatever partial file the failed transfer left, before the result is
                // filled in.
                DeleteCorruptedFile(destinationFilePath);

                // With several inner exceptions each one is processed in turn, so the last one's
                // message and status code end up in the result.
                if (aEx.InnerExceptions?.Count > 0)
                {
                    foreach (Exception iEx in aEx.InnerExceptions)
                    {
                        // This is an exact type check, so a subclass of WebException takes the
                        // generic branch below instead of LogWebException.
                        if (iEx.GetType() == typeof(WebException))
                        {
                            LogWebException((WebException)iEx, downloadJob.Result);
                        }
                        else
                        {
                            downloadJob.Result.IsSuccessful = false;
                            downloadJob.Result.Cause = DownloadResult.Causes.DownloadFailed;
                            downloadJob.Result.HttpStatusCode = DownloadFailedStatusCode;
                            downloadJob.Result.ErrorMessage = "A web error occurred while downloading the file:  " + iEx.Message;
                            _logger?.LogException("A web error occurred while downloading the file (" + downloadJob.PayloadFile.Source.AbsoluteUri + ")", iEx, "");
                        }
                    }
                }
                else
                {
                    downloadJob.Result.IsSuccessful = false;
                    downloadJob.Result.Cause = DownloadResult.Causes.DownloadFailed;
                    downloadJob.Result.HttpStatusCode = DownloadFailedStatusCode;
                    downloadJob.Result.ErrorMessage = "A web error occurred while downloading the file:  "
                        + aEx.Message;

                    _logger?.LogException("A web error occurred while downloading the file (" + downloadJob.PayloadFile.Source.AbsoluteUri + ")", aEx, "");
                }
            }
            catch (Exception ex)
            {
                // Exceptions thrown outside the awaited task end up here, for example when the
                // destination folder cannot be created. The AggregateException catch must stay
                // before this one, or it would never be reached.
                DeleteCorruptedFile(destinationFilePath);

                downloadJob.Result.IsSuccessful = false;
                downloadJob.Result.Cause = DownloadResult.Causes.DownloadFailed;
                downloadJob.Result.HttpStatusCode = DownloadFailedStatusCode;
                downloadJob.Result.ErrorMessage = "A web error occurred while downloading the file:  " + ex.Message;

                _logger?.LogException("A web error occurred while downloading the file (" + downloadJob.PayloadFile.Source.AbsoluteUri + ")", ex, "");
            }
        }

        /// <summary>
        /// Logs the total size and the average speed for an FTP transfer; the stopwatch is stopped
        /// first so later log work does not count toward the elapsed time.
        /// </summary>
        private void OnFtpDownloadCompleted(object sender, EventArgs e)
        {
            try
            {
                Chrono.Stop();

                DestinationFile.Refresh();

                var DownloadedFileSize = NetUtil.GetFormattedFileSize(DestinationFile.Length, _logger);

                var AverageSpeed = GetAverageSpeed(DestinationFile.Length, Chrono.Elapsed.TotalSeconds);

                _logger?.LogInformation($"Finished downloading file: [{CurrentUri.OriginalString}] Average speed: {AverageSpeed} ({DownloadedFileSize})");
            }
            catch (Exception ex)
            {
                _logger?.LogException("while reporting FTP download completed", ex, "");
            }
        }

        /// <summary>
        /// Logs progress at most once per five-percent step. For reported values 3, 5, 5, 7, 10,
        /// 100, only 5 and 10 are logged: 3 and 7 are not multiples of 5, the repeated 5 is not
        /// above the last value, and 100 is excluded.
        /// </summary>
        private void OnFtpDownloadProgress(object sender, int progressPercentage)
        {
            try
            {
                if (progressPercentage > 0 && progressPercentage < 100
                    && progressPercentage > LastDownloadProgressValue
                    && progressPercentage % 5 == 0)
                {
                    // Raising the threshold here is what suppresses repeats, and DownloadFile
                    // resets it to 0 for each new download.
                    LastDownloadProgressValue = progressPercentage;

                    _logger?.LogDebug($"WebClient reporting progress for download on file [{CurrentUri.OriginalString}] {progressPercentage}%");
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while reporting FTP download progress", ex, "");
            }
        }

        /// <summary>
        /// On success, logs size and speed using the URI carried in the event's user state; on
        /// error, it logs the exception and uses the CurrentUri property instead.
        /// </summary>
        private void OnHttpDownloadCompleted(object sender, AsyncCompletedEventArgs e)
        {
            try
            {
                Chrono.Stop();

                DestinationFile.Refresh();

                if (e.Error == null)
                {
                    /*
                     * Here is the actual current uri for the OnCompleted event. Because
                     * we are using an async send we need to get the state that is actually
                     * being handled for the completed event. We have to get the uri, update
                     * the progress item that we have created for it, then report progress.
                     */

                    TaskCompletionSource<object> AsyncRequestTracker = null;
                    Uri CurrentAsyncUri = null;

                    try
                    {
                        // The cast expects the user state to be a TaskCompletionSource whose task
                        // state is the Uri; if either cast fails, the error is logged and the URI
                        // shown is an empty string.
                        AsyncRequestTracker =
                                (TaskCompletionSource<object>)e.UserState;
                        CurrentAsyncUri = (Uri)AsyncRequestTracker.Task.AsyncState;
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError(ex.Message);
                    }

                    var DownloadedUri = CurrentAsyncUri != null ? CurrentAsyncUri.OriginalString : string.Empty;

                    var DownloadedFileSize = NetUtil.GetFormattedFileSize(DestinationFile.Length, _logger);

                    var AverageSpeed = GetAverageSpeed(DestinationFile.Length, Chrono.Elapsed.TotalSeconds);

                    _logger?.LogInformation($"Finished downloading file: [{DownloadedUri}] Average speed: {AverageSpeed} ({DownloadedFileSize})");
                }
                else
                {
                    // e.Error is only logged here; the failure reaches the job result through the
                    // exception raised by the awaited task in DownloadFile.
                    _logger?.LogException($"WebClient reported an error during download ({CurrentUri})", e.Error, "");
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError(ex.Message);
            }
        }

        /// <summary>
        /// Uses the same five-percent rule as the FTP handler and shares LastDownloadProgressValue
        /// with it, but takes the logged URI from the event's user state instead of CurrentUri.
        /// </summary>
        private void OnHttpDownloadProgress(object sender, DownloadProgressChangedEventArgs args)
        {
            try
            {
                int progressPercentage = args.ProgressPercentage;

                if (progressPercentage > 0 && progressPercentage < 100
                     && progressPercentage > LastDownloadProgressValue
                     && progressPercentage % 5 == 0)
                {
                    LastDownloadProgressValue = progressPercentage;

                    /*
                     * Here is the actual current uri for the OnProgress event. Because
                     * we are using an async send we need to get the state that is actually
                     * being handled for the completed event. We have to get the uri, update
                     * the progress item that we have created for it, then report progress.
                     */

                    TaskCompletionSource<object> AsyncRequestTracker = null;
                    Uri CurrentAsyncUri = null;

                    try
                    {
                        // A failed cast is logged and the progress line is still written, with an
                        // empty URI.
                        AsyncRequestTracker =
                            (TaskCompletionSource<object>)args.UserState;
                        CurrentAsyncUri = (Uri)AsyncRequestTracker.Task.AsyncState;
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError(ex.Message);
                    }

                    _logger?.LogDebug($"WebClient reporting progress for download on file [{(CurrentAsyncUri != null ? CurrentAsyncUri.OriginalString : string.Empty)}] {progressPercentage}%");
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError(ex.Message);
            }
        }

        /// <summary>
        /// Turns bytes and seconds into a readable rate. For example, 3,145,728 bytes over 2 s
        /// gives 1,572,864 B/s, which becomes 1536 after the first division by 1024 and 1.5 after
        /// the second, so the method returns "1.5 MB/s".
        /// </summary>
        private string GetAverageSpeed(long fileSize, double elapsedTime)
        {
            try
            {
                // Floating-point division does not throw for a zero elapsed time; it yields
                // infinity or NaN instead.
                double averageSpeed = fileSize / elapsedTime;

                string averageSpeedUnit = " B/s";

                if (averageSpeed >= 1024)
                {
                    averageSpeed = averageSpeed / 1024;

                    averageSpeedUnit = " KB/s";

                    if (averageSpeed >= 1024)
                    {
                        averageSpeed = averageSpeed / 1024;

                        averageSpeedUnit = " MB/s";
                    }
                }

                // The custom format "#.##" keeps at most two decimals and prints no leading zero,
                // so 0.5 shows as ".5" and exactly 0 shows as an empty number before the unit.
                return string.Format("{0:#.##}", averageSpeed) + averageSpeedUnit;
            }
            catch (Exception ex)
            {
                _logger?.LogError(ex.Message);
            }

            // Reached only when the try block throws, so callers then get an empty string in place
            // of a rate.
            return string.Empty;
        }

        /// <summary>
        /// Marks the result as failed and fills in the error message in two steps. First it
        /// switches on the exception's transport status; then, if an HTTP response exists, it
        /// switches on the response status. When both apply, the second step sets HttpStatusCode
        /// and overwrites the message, except for 200.
        /// </summary>
        private void LogWebException(WebException webEx, DownloadResult result)
        {
            result.IsSuccessful = false;
            result.Cause = DownloadResult.Causes.DownloadFailed;
            result.HttpStatusCode = DownloadFailedStatusCode;

            try
            {
                if (webEx.Status != WebExceptionStatus.Success)
                {
                    switch (webEx.Status)
                    {
                        case WebExceptionStatus.SecureChannelFailure:
                        case WebExceptionStatus.TrustFailure:
                            // Only the message text tells apart a channel that could not be
                            // created from other TLS failures, so the two cases point to different
                            // advice.
                            if (webEx.Message.StartsWith("Could not create SSL/TLS secure channel"))
                            {
                                _logger?.LogError("SSL/TLS secure channel failure, please see the KB article: https://kb.example/ui-doc-request-aborted");
                                result.ErrorMessage = "SSL/TLS secure channel failure, please see the KB article: https://kb.example/ui-doc-request-aborted " + webEx.Message;
                            }
                            else
                            {
                                _logger?.LogError("SSL/TLS secure channel failure, please see the KB article: https://kb.example/ui-doc-ssl-tls-trust-relationship-error");
                                result.ErrorMessage = "SSL/TLS secure channel failure, please see the KB article: https://kb.example/ui-doc-ssl-tls-trust-relationship-error " + webEx.Message;
                            }
                            break;
                        //Log the status and message
                        case WebExceptionStatus.Timeout:
                            _logger?.LogError($"The web request for the download has timed out. Please see our KB article https://kb.example/advanced-registry-configurations for how you can increase the default download timeout.");
                            result.ErrorMessage = webEx.Message + " The web request for the download has timed out. Please see our KB article https://kb.example/advanced-registry-configurations for how you can increase the default download timeout.";
                            break;
                        // A canceled request is reported as a timeout, and the log line shows the
                        // configured download timeout fetched through NetUtil.
                        case WebExceptionStatus.RequestCanceled:
                            _logger?.LogError($"Download timed out after {NetUtil.ConvertTimeout(NetUtil.GetDownloadTimeoutValue())}.");;
                            _logger?.LogWarning($"The timeout value can be adjusted in the registry. [Key: HKLM:\\SOFTWARE\\RallaTix Publishing Service] [Property: DownloadTimeout] {Environment.NewLine}See the following KB for more information - https://kb.example/advanced-registry-configurations");
                            result.ErrorMessage = webEx.Message + " The web request for the download has timed out. Please see our KB article https://kb.example/advanced-registry-configurations for how you can increase the default download timeout.";
                            break;
                        //Log the status and message
                        default:
                            _logger?.LogError($"A web error occurred while downloading the file:  {webEx.Status}");
                            result.ErrorMessage = $"A web error occurred while downloading the file:  {webEx.Status} {webEx.Message}";
                            break;
                    }
                }

                // A non-null response means the server replied, so its status code replaces
                // DownloadFailedStatusCode in the result.
                if (webEx.Response != null)
                {
                    // The cast assumes an HTTP response; any other response type throws here and
                    // is handled by the catch below.
                    HttpStatusCode statusCode = ((HttpWebResponse)webEx.Response).StatusCode;
                    result.HttpStatusCode = (int)statusCode;

                    switch (statusCode)
                    {
                        // For a 200 response, the message set by the first switch stays in place.
                        case HttpStatusCode.OK:
                            break;
                        case HttpStatusCode.NotFound:
                            result.ErrorMessage = webEx.Message;
                            _logger?.LogError("This error appears to be a known error. Please see our KB article " +
                                              $"https://kb.example/ui-doc-digest-mismatch-download-url for the resolution. [{statusCode}] {webEx.Message}");
                            break;
                        case HttpStatusCode.UseProxy:
                        case HttpStatusCode.ProxyAuthenticationRequired:
                            result.ErrorMessage = "An error related to the proxy occurred: " + webEx.Message;
                            _logger?.LogError($"An error related to the proxy occurred: [{statusCode}] {webEx.Message}");
                            break;
                        case HttpStatusCode.RequestTimeout:
                            result.ErrorMessage = webEx.Message + " The web request for the download has timed out. Please see our KB article https://kb.example/advanced-registry-configurations for how you can increase the default download timeout.";
                            _logger?.LogError("The web request for the download has timed out. Please see our KB article https://kb.example/advanced-registry-configurations " +
                                              $"for how you can increase the default download timeout. [{statusCode}] {webEx.Message}");
                            break;
                        // Any status not listed above, such as 500 or 403, gets the same generic
                        // advice message.
                        default:
                            result.ErrorMessage = webEx.Message + " This error appears to be a known error. Please see our KB article https://kb.example/ui-doc-digest-mismatch-download-url for the resolution.";
                            _logger?.LogError("This error appears to be a known error. Please see our KB article " +
                                              $"https://kb.example/ui-doc-digest-mismatch-download-url for the resolution. [{statusCode}] {webEx.Message}");
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Falls back to the transport status and message alone, replacing any text the
                // switches had already set.
                result.ErrorMessage = $"A web error occurred while downloading the file:  {webEx.Status} {webEx.Message}";
                _logger?.LogError($"A web error occurred while downloading the file:  {webEx.Status} {webEx.Message}");
                _logger?.LogError("Unable to process the webEx or HttpEx: " + ex.Message);
            }
        }

        /// <summary>
        /// Swallows every error, because it runs inside DownloadFile's catch blocks; a failure here
        /// must not stop the result from being filled in.
        /// </summary>
        private void DeleteCorruptedFile(string filePath)
        {
            try
            {
                if (File.Exists(filePath))
                {
                    File.Delete(filePath);
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
