/*
 * Downloads one remote file to a local path and fills the job's result object with the outcome.
 * DownloadFile picks FTP or HTTP by the URI scheme, blocks on the provider's task, then records
 * the size on disk and any redirect. While the transfer runs, the provider raises progress and
 * completion events, which the subscribed handlers turn into throttled log lines and an average
 * speed. CurrentUri, DestinationFile, LastDownloadProgressValue and the stopwatch hold the state
 * of the current download, so DownloadFile must set them before the provider raises its events. On
 * failure the partial file is deleted and the error is mapped to a status code and message on the
 * result.
 */
using VellaRix;
using AlroRex.Net;
using System;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace TorvaVel
{
    internal class FileDownloader
    {
        private IInternetProvider _internetProvider;

        /// <summary>
        /// Subscribes all four handlers once per instance, so events the provider raises reach
        /// these handlers, which read whatever state the latest DownloadFile call set.
        /// </summary>
        internal FileDownloader(IInternetProvider internetProvider)
        {
            _internetProvider = internetProvider;
            _internetProvider.OnFTPDownloadProgressEventHandler                       += OnFtpDownloadProgress;
            _internetProvider.OnFtpDownloadCompletedEventHandler                      += OnFtpDownloadCompleted;
            _internetProvider.OnHttpDownloadProgressEventHandler                      += OnHttpDownloadProgress;
            _internetProvider.OnHttpDownloadCompletedEventHandler                     += OnHttpDownloadCompleted;

        }

        /// <summary>
        /// Source of the current download, read by the FTP handlers and by the HTTP error log line;
        /// the HTTP success handlers take the URI from the event's user state instead.
        /// </summary>
        private Uri           CurrentUri  { get; set; }

        /// <summary>
        /// Target of the current download; its Length is read after Refresh both for the result
        /// size and for the completion log line.
        /// </summary>
        private FileInfo      DestinationFile { get; set; }

        /// <summary>
        /// Highest progress percentage already logged, reset to 0 at the start of each download so
        /// logging restarts from the first 5% step.
        /// </summary>
        private int           LastDownloadProgressValue { get; set; }

        /// <summary>
        /// Times the whole transfer: restarted just before the provider call and stopped by either
        /// completion handler, whose elapsed seconds feed GetAverageSpeed.
        /// </summary>
        private readonly System.Diagnostics.Stopwatch Chrono = new System.Diagnostics.Stopwatch();

        /// <summary>
        /// Download a file from a url destination endpoint
        /// </summary>
        /// <param name="downloadJob"></param>
        /// <param name="destinationFilePath"></param>
        internal void DownloadFile(DownloadJob downloadJob, string destinationFilePath)
        {
            try
            {
                // The origin is set before anything can throw, so failure results also report an
                // online source.
                downloadJob.Result.ContentSource = DownloadResult.FileOrigin.Online;
                
                LastDownloadProgressValue = 0;

                CurrentUri = downloadJob.PayloadFile.Source;
                DestinationFile = new FileInfo(destinationFilePath);
                // Creates missing parent folders so the provider can write the file;
                // FileInfo.Directory is the parent folder of the given path.
                if (!DestinationFile.Directory.Exists) DestinationFile.Directory.Create();


                // Restart resets and starts in one step, so time from an earlier download is not
                // carried into this one's speed.
                Chrono.Restart();
                LastDownloadProgressValue = 0;
                // Only the ftp scheme takes the FTP path; any other scheme, https included, goes
                // to the HTTP download, which receives the whole payload file object rather than
                // just its URI.
                if(downloadJob.PayloadFile.Source.Scheme == Uri.UriSchemeFtp)
                {
                    // Wait blocks until the transfer ends and rethrows a task failure wrapped in
                    // an AggregateException, which the first catch handles.
                    _internetProvider.DownloadFTPFile(downloadJob.PayloadFile.Source, DestinationFile.FullName).Wait();
                }
                else
                {
                    var downloadResult = _internetProvider.DownloadHttpFile(downloadJob.PayloadFile, DestinationFile.FullName);
                    downloadResult.Wait();
                    // Redirect data is copied only when the provider reports one; the FTP call
                    // returns no result to inspect.
                    if(downloadResult.Result.IsRedirected == true)
                    {
                        downloadJob.Result.IsRedirected = true;
                        downloadJob.Result.RedirectedURL = downloadResult.Result.RedirectedURL;
                    }
                }

                // Reached only when the wait returned without throwing; the status code is 200 for
                // both FTP and HTTP.
                downloadJob.Result.Cause                = DownloadResult.Causes.Success;
                downloadJob.Result.ErrorMessage         = string.Empty;
                downloadJob.Result.HttpStatusCode       = 200;
                downloadJob.Result.IsSuccessful         = true;
                downloadJob.Result.LocalContentPath     = string.Empty;
                // Refresh discards FileInfo's cached state, so Length reports the size on disk
                // after the write and not a value read before the file existed.
                DestinationFile.Refresh();
                downloadJob.Result.Size                 = DestinationFile.Length;


            }
            catch (AggregateException aex)
            {
                // Removes whatever partial file was written before the error so it is not left
                // looking like a finished download.
                DeleteCorruptedFile(destinationFilePath);
                // Each inner exception updates the same result object, so when several are present
                // the fields from the last one remain.
                if (aex.InnerExceptions != null && aex.InnerExceptions.Count > 0)
                {
                    foreach (var exception in aex.InnerExceptions)
                    {
                        // Exact type comparison: a subclass of WebException goes to the generic
                        // branch, not to LogWebException.
                        if (exception.GetType() == typeof(WebException))
                        {
                            this.LogWebException((WebException)exception, downloadJob.Result);
                        }
                        else
                        {
                            downloadJob.Result.IsSuccessful     = false;
                            downloadJob.Result.Cause            = DownloadResult.Causes.DownloadFailed;
                            // 999 is written on every failure path here; LogWebException replaces
                            // it only when a response with a real status came back.
                            downloadJob.Result.HttpStatusCode   = 999;
                            downloadJob.Result.ErrorMessage     = "A web error occurred while downloading the file:  " + exception.Message;
                            Logger.WriteException("A web error occurred while downloading the file (" + downloadJob.PayloadFile.Source.AbsoluteUri + ")", exception, Logger.Severity.Errors);
                        }
                    }
                }
                else
                {
                    // An AggregateException with no inner exceptions is recorded from its own
                    // message.
                    downloadJob.Result.IsSuccessful     = false;
                    downloadJob.Result.Cause            = DownloadResult.Causes.DownloadFailed;
                    downloadJob.Result.HttpStatusCode   = 999;
                    downloadJob.Result.ErrorMessage     = "A web error occurred while downloading the file:  " + aex.Message;
                    Logger.WriteException("A web error occurred while downloading the file (" + downloadJob.PayloadFile.Source.AbsoluteUri + ")", aex, Logger.Severity.Errors);
                }
            }
            catch (Exception ex)
            {
                // Exceptions not wrapped by the task wait, such as one from creating the
                // directory, get the same generic failure fields.
                DeleteCorruptedFile(destinationFilePath);
                downloadJob.Result.IsSuccessful     = false;
                downloadJob.Result.Cause            = DownloadResult.Causes.DownloadFailed;
                downloadJob.Result.HttpStatusCode   = 999;
                downloadJob.Result.ErrorMessage     = "A web error occurred while downloading the file:  " + ex.Message;
                Logger.WriteException("A web error occurred while downloading the file (" + downloadJob.PayloadFile.Source.AbsoluteUri + ")", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Logs the final size and average speed of an FTP transfer from the shared stopwatch and
        /// destination file, ignoring the event arguments; the catch keeps exceptions from logging
        /// or file access inside the handler.
        /// </summary>
        private void OnFtpDownloadCompleted(object sender, EventArgs e)
        {
            try
            {
                Chrono.Stop();
                // Refresh is needed so Length reflects the completed file rather than a cached
                // earlier size.
                DestinationFile.Refresh();
                string formattedSize = NetUtil.GetFormattedFileSize(DestinationFile.Length);
                string formattedElapsed = GetAverageSpeed(DestinationFile.Length, Chrono.Elapsed.TotalSeconds);
                Logger.Write("Finished downloading file: [" + CurrentUri.OriginalString + "] Average speed: " + formattedElapsed + " (" + formattedSize + ")", Logger.Severity.Information);
            }
            catch(Exception ex)
            {
                Logger.WriteException("while reporting FTP download completed", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Shares the progress throttle with the HTTP handler through LastDownloadProgressValue and
        /// names the file through CurrentUri.
        /// </summary>
        private void OnFtpDownloadProgress(object sender, int progressPercentage)
        {
            try
            {
                // Logs only rising multiples of 5 strictly between 0 and 100; for reports 3, 5, 5,
                // 8, 10, 100 only 5 and 10 are written.
                if (progressPercentage > 0 && progressPercentage < 100 && progressPercentage > LastDownloadProgressValue && progressPercentage % 5 == 0)
                {
                    LastDownloadProgressValue = progressPercentage;
                    Logger.Write(string.Format("WebClient reporting progress for download on file [{0}] {1}%", CurrentUri.OriginalString, progressPercentage), Logger.Severity.Debug);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while reporting FTP download progress", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Unlike the FTP handler, it takes the URI from the event's user state, and when the event
        /// carries an error it logs that error instead of the speed line.
        /// </summary>
        private void OnHttpDownloadCompleted(object sender, AsyncCompletedEventArgs e)
        {
            try
            {
                Chrono.Stop();
                DestinationFile.Refresh();
                if (e.Error == null)
                {
                    Uri downloadedUri = null;

                    try
                    {
                        // The user state is expected to be a TaskCompletionSource whose task
                        // carries the source Uri as its AsyncState; if the cast fails, the message
                        // is logged and the URI prints as empty.
                        downloadedUri = (Uri)((TaskCompletionSource<object>)e.UserState).Task.AsyncState;
                    }
                    catch(Exception ex)
                    {
                        Logger.Write(ex.Message, Logger.Severity.Errors);
                    }

                    string currentUriString = downloadedUri != null ? downloadedUri.OriginalString : string.Empty;
                    string formattedSize = NetUtil.GetFormattedFileSize(DestinationFile.Length);
                    string formattedElapsed = GetAverageSpeed(DestinationFile.Length, Chrono.Elapsed.TotalSeconds);
                    Logger.Write("Finished downloading file: [" + currentUriString + "] Average speed: " + formattedElapsed + " (" + formattedSize + ")", Logger.Severity.Information);
                }
                else Logger.WriteException(string.Format("WebClient reported an error during download ({0})", CurrentUri), e.Error, Logger.Severity.Errors);
            }
            catch (Exception ex)
            {
                Logger.Write(ex.Message, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Applies the same 5% throttle as the FTP handler and resolves the URI from the user state
        /// only when a line will actually be written.
        /// </summary>
        private void OnHttpDownloadProgress(object sender, DownloadProgressChangedEventArgs args)
        {
            try
            {
                int progressPercentage = args.ProgressPercentage;
                if (progressPercentage > 0 && progressPercentage < 100 && progressPercentage > LastDownloadProgressValue && progressPercentage % 5 == 0)
                {
                    LastDownloadProgressValue = progressPercentage;
                    Uri downloadedUri = null;

                    try
                    {
                        downloadedUri = (Uri)((TaskCompletionSource<object>)args.UserState).Task.AsyncState;
                    }
                    catch (Exception ex)
                    {
                        Logger.Write(ex.Message, Logger.Severity.Errors);
                    }

                    Logger.Write(string.Format("WebClient reporting progress for download on file [{0}] {1}%", downloadedUri != null ? downloadedUri.OriginalString : string.Empty, progressPercentage), Logger.Severity.Debug);
                }
            }
            catch (Exception ex)
            {
                Logger.Write(ex.Message, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Converts bytes per second into the largest unit up to MB/s, dividing by 1024 per step,
        /// and prints at most two decimals; 3,145,728 bytes in 2 s gives 1,572,864 B/s, then 1536
        /// KB/s, then 1.5, so "1.5 MB/s".
        /// </summary>
        private string GetAverageSpeed(long fileSize, double elapsedTime)
        {
            try
            {
                double bps = fileSize / elapsedTime;
                var scales = " B/s";
                if (bps >= 1024)
                {
                    bps /= 1024;
                    scales = " KB/s";
                    if(bps >= 1024)
                    {
                        bps /= 1024;
                        scales = " MB/s";
                    }
                }

                return string.Format("{0:#.##}", bps) + scales;

            }
            catch (Exception ex)
            {
                Logger.Write(ex.Message, Logger.Severity.Errors);
            }
            // Reached only when the calculation or formatting threw, in which case the completion
            // line shows an empty speed.
            return string.Empty;
        }

        /// <summary>
        /// Marks the result failed, then fills ErrorMessage in two passes: first by the exception's
        /// Status, then, when a response came back, by its HTTP status, which overwrites both
        /// HttpStatusCode and the message from the first pass.
        /// </summary>
        private void LogWebException(WebException webEx, DownloadResult result)
        {
            result.IsSuccessful   = false;
            result.Cause          = DownloadResult.Causes.DownloadFailed;
            result.HttpStatusCode = 999;
            try
            {
                // Secure channel and trust failures are split by message text: a message starting
                // with the channel-creation wording gets one help reference, and every other case
                // gets the trust-relationship one.
                if (webEx.Status == WebExceptionStatus.SecureChannelFailure
                    || webEx.Status == WebExceptionStatus.TrustFailure)
                {
                    if (webEx.Message.StartsWith(@"Could not create SSL/TLS secure channel"))
                    {
                        Logger.Write(@"SSL/TLS secure channel failure, please see the KB article: https://kb.vendor.example/the-request-was-aborted-could-not-create-ssl-tls-secure-channel", Logger.Severity.Errors);
                        result.ErrorMessage = @"SSL/TLS secure channel failure, please see the KB article: https://kb.vendor.example/the-request-was-aborted-could-not-create-ssl-tls-secure-channel " + webEx.Message;
                    }
                    else
                    {
                        Logger.Write(@"SSL/TLS secure channel failure, please see the KB article: https://kb.vendor.example/could-not-establish-trust-relationship-for-the-ssl-tls-secure-channel", Logger.Severity.Errors);
                        result.ErrorMessage = @"SSL/TLS secure channel failure, please see the KB article: https://kb.vendor.example/could-not-establish-trust-relationship-for-the-ssl-tls-secure-channel " + webEx.Message;
                    }
                }
                else if (webEx.Status == WebExceptionStatus.RequestCanceled || webEx.Status == WebExceptionStatus.Timeout)
                {
                    // Timeout and RequestCanceled put the same text on the result but log
                    // differently; cancellation also logs the configured timeout read through
                    // NetUtil and a warning naming the registry setting.
                    if (webEx.Status == WebExceptionStatus.Timeout)
                    {
                        Logger.Write("The web request for the download has timed out. Please see our KB article https://kb.vendor.example/advanced-configurations-available-using-the-registry-for-the-publishing-service for how you can increase the default download timeout.", Logger.Severity.Errors);
                        result.ErrorMessage = webEx.Message + " The web request for the download has timed out. Please see our KB article https://kb.vendor.example/advanced-configurations-available-using-the-registry-for-the-publishing-service for how you can increase the default download timeout.";
                    }
                    else
                    {
                        Logger.Write("Download timed out after "+NetUtil.ConvertTimeout(NetUtil.GetDownloadTimeoutValue()) + ".",Logger.Severity.Errors);
                        Logger.Write("The timeout value can be adjusted in the registry. [Key: HKLM:\\SOFTWARE\\RallaTix Publishing Service] [Property: DownloadTimeout] " + Environment.NewLine  +"See the following KB for more information - https://kb.vendor.example/advanced-configurations-available-using-the-registry-for-the-publishing-service", Logger.Severity.Warning);
                        result.ErrorMessage = webEx.Message + " The web request for the download has timed out. Please see our KB article https://kb.vendor.example/advanced-configurations-available-using-the-registry-for-the-publishing-service for how you can increase the default download timeout.";
                    }
                }
                else if (webEx.Status != WebExceptionStatus.Success)
                {
                    Logger.Write(string.Format("A web error occurred while downloading the file:  {0}", webEx.Status), Logger.Severity.Errors);
                    result.ErrorMessage = string.Format("A web error occurred while downloading the file:  {0} {1}", webEx.Status, webEx.Message);
                }

                if (webEx.Response != null)
                { 
                    var httpWebResponse = webEx.Response as HttpWebResponse;
                    var httpStatusCode = httpWebResponse.StatusCode;
                    // Replaces the 999 set above with the server's actual code, for example 404
                    // when the status is NotFound.
                    result.HttpStatusCode = (int)httpStatusCode;

                    switch (httpStatusCode)
                    {
                        // OK keeps the message from the status pass unchanged.
                        case HttpStatusCode.OK:
                            break;
                        case HttpStatusCode.NotFound:
                            result.ErrorMessage = webEx.Message;
                            Logger.Write("This error appears to be a known error. Please see our KB article " +
                                $"https://kb.vendor.example/digest-mismatch-download-filtered for the resolution. [{httpStatusCode}] {webEx.Message}", Logger.Severity.Errors);
                            break;
                        case HttpStatusCode.UseProxy:
                        case HttpStatusCode.ProxyAuthenticationRequired:
                            result.ErrorMessage = "An error related to the proxy occurred: " + webEx.Message;
                            Logger.Write($"An error related to the proxy occurred: [{httpStatusCode}] {webEx.Message}", Logger.Severity.Errors);
                            break;
                        case HttpStatusCode.RequestTimeout:
                            result.ErrorMessage = webEx.Message + " The web request for the download has timed out. Please see our KB article https://kb.vendor.example/advanced-configurations-available-using-the-registry-for-the-publishing-service for how you can increase the default download timeout.";
                            Logger.Write("The web request for the download has timed out. Please see our KB article https://kb.vendor.example/advanced-configurations-available-using-the-registry-for-the-publishing-service " +
                                $"for how you can increase the default download timeout. [{httpStatusCode}] {webEx.Message}", Logger.Severity.Errors);
                            break;
                        // These listed codes fall through to default, so they get the same message
                        // and log line as any code not listed.
                        case HttpStatusCode.Ambiguous:
                        case HttpStatusCode.BadRequest:
                        case HttpStatusCode.InternalServerError:
                        case HttpStatusCode.MethodNotAllowed:
                        case HttpStatusCode.NotAcceptable:
                        default:
                            result.ErrorMessage = webEx.Message + " This error appears to be a known error. Please see our KB article https://kb.vendor.example/digest-mismatch-download-filtered for the resolution.";
                            Logger.Write("This error appears to be a known error. Please see our KB article " +
                                $"https://kb.vendor.example/digest-mismatch-download-filtered for the resolution. [{httpStatusCode}] {webEx.Message}", Logger.Severity.Errors);
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception raised while classifying falls back to a message built from the
                // exception's status and text; HttpStatusCode keeps whatever value was set before
                // the failure.
                result.ErrorMessage = string.Format("A web error occurred while downloading the file:  {0} {1}", webEx.Status, webEx.Message);
                Logger.Write(string.Format("A web error occurred while downloading the file:  {0} {1}", webEx.Status, webEx.Message), Logger.Severity.Errors);
                Logger.Write("Unable to process the webEx or HttpEx: " + ex.Message, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Removes a partial download; errors from the existence check or the delete are swallowed,
        /// so the failure already recorded on the result stays the reported outcome.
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
