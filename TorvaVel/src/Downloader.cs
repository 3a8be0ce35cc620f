/*
 * Fetches payload files into destination paths, either from a local content repository found by
 * file name or over HTTP, and reports each attempt as a DownloadResult. DownloadPayloadFileToCache
 * is the entry point: it reuses a copy already in the staging folder, or downloads into the
 * staging folder and copies from there, or downloads straight to the destination.
 * DownloadPayloadFile chooses repository-first or online, and DownloadOnlineContent turns every
 * exception into a failed result. DownLoadFileAsync blocks on a task-based web request; its
 * progress and completion handlers read DestinationFile, Chrono and LastDownloadProgressValue,
 * which each download call sets before the request starts.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using AlroRex.Settings;
using CylaTra;
using AlroRex.Net;
using WebClientEx = AlroRex.WebClientException;
using VellaRix;
using TorvaVel.Properties;

namespace TorvaVel
{
    /// <summary>
    /// Dispose and the finalizer both dispose the staging folder, which is the only owned resource;
    /// web clients are created and disposed per request.
    /// </summary>
    public class Downloader : IDisposable
    {
        /// <summary>
        /// Chosen once in the constructor; Local makes DownloadPayloadFile try the repository first
        /// for every file, whatever its URI.
        /// </summary>
        private enum DownloadSource
        {
            Local,
            Internet
        }

        /// <summary>
        /// Exceptions are swallowed because an exception escaping a finalizer terminates the
        /// process.
        /// </summary>
        ~Downloader()
        {
            try
            {
                _stagingFolder.Dispose();
            }
            catch (Exception)
            {
                /* Ignore the exceptions */
            }
        }

        /// <summary>
        /// A URI starting with this prefix always goes to the repository first; the first check
        /// lowercases both sides, so the match ignores case.
        /// </summary>
        private const string _localContentUri = @"\\localhost\rallatixrepository";
        /// <summary>
        /// Root of the cache; each cached file sits at root, then FileId, then file name.
        /// </summary>
        private readonly DisposableFolder _stagingFolder;
        /// <summary>
        /// Restarted just before each task-based download and stopped in DownloadCompleted; its
        /// elapsed seconds feed GetAverageSpeed.
        /// </summary>
        private readonly Stopwatch Chrono = new Stopwatch();
        /// <summary>
        /// Highest percentage logged so far for the current download; reset to 0 per download so
        /// each 5% step is logged at most once.
        /// </summary>
        private int LastDownloadProgressValue;

        /// <summary>
        /// Settings are read once here, so later changes to the settings object do not affect this
        /// instance.
        /// </summary>
        public Downloader(CoreSettings settings)
        {
            UserAgent = Common.GetUserAgent();
            PrimarySource = settings.UseLocalContentRepositoryAsPrimarySource
                ? DownloadSource.Local
                : DownloadSource.Internet;
            LocalContentRepository = settings.LocalContentRepository;
            DeleteLocalContentFile = settings.DeleteLocalContentFile;
            // Common.GetProxy returns null when the settings select no proxy or when building the
            // proxy throws.
            Proxy = Common.GetProxy(settings);
            _stagingFolder = new DisposableFolder(settings.TemporaryFolderLocation);
        }

        /// <summary>
        ///     Delete the file stored into the AdminUI file if this option is enabled.
        /// </summary>
        private bool DeleteLocalContentFile { get; }

        /// <summary>
        /// Set by DownLoadFileAsync and DownloadFile, and read by DownloadCompleted to report the
        /// downloaded size.
        /// </summary>
        private FileInfo DestinationFile { get; set; }

        /// <summary>
        ///     AdminUI external content folder file.
        /// </summary>
        private string LocalContentRepository { get; }

        public IWebProxy Proxy { get; }

        private string UserAgent { get; set; }
        private DownloadSource PrimarySource { get; }

        /// <summary>
        /// Any failure while clearing is ignored, so the cache may stay partly filled.
        /// </summary>
        public void ClearCache()
        {
            try
            {
                _stagingFolder.Clear();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        ///     Download the file specified in the PayloadFile object
        /// </summary>
        /// <param name="payloadFile"></param>
        /// <returns>A download result object</returns>
        public DownloadResult DownloadPayloadFileToCache(PayloadFile payloadFile)
        {
            var downloadResult = new DownloadResult();
            // For example, staging folder C:\Tmp, FileId 42 and destination name a.msi give
            // C:\Tmp\42\a.msi.
            var tmpDestination = new FileInfo(Path.Combine(_stagingFolder.FullName, payloadFile.FileId.ToString(), payloadFile.DestinationFile.Name));

            // Cache hit: no network access happens, yet the result still reports ContentSource
            // Online.
            if (tmpDestination.Exists)
            {
                Logger.Write(Resources.Info_GettingFileFromCache, Logger.Severity.Information);
                // The directory is created first because CopyTo fails when the target folder is
                // missing; true overwrites an existing destination file.
                payloadFile.DestinationFile.Directory.Create();
                tmpDestination.CopyTo(payloadFile.DestinationFile.FullName, true);
                // FileInfo caches file state, so without Refresh the Length below could read stale
                // or missing data.
                payloadFile.DestinationFile.Refresh();

                downloadResult.IsSuccessful = true;
                downloadResult.Cause = DownloadResult.Causes.Success;
                downloadResult.Size = payloadFile.DestinationFile.Length;
                downloadResult.ContentSource = DownloadResult.FileOrigin.Online;
            }
            else if (payloadFile.CacheFile)
            {
                // Copy the file to be cached using the "DownloadPayloadFile())" method
                Logger.Write(Resources.Info_GettingFileToCache, Logger.Severity.Information);

                // Copy the file to a tmp folder to be used to cache the file then destroy
                downloadResult = DownloadPayloadFile(payloadFile.Title, payloadFile.Source, tmpDestination);

                // The staged copy is kept after copying, so a later call with the same FileId and
                // name takes the cache-hit branch.
                if (downloadResult.IsSuccessful)
                {
                    payloadFile.DestinationFile.Directory.Create();
                    tmpDestination.CopyTo(payloadFile.DestinationFile.FullName, true);
                }
            }
            else
            {
                // Non-cached files are downloaded straight to their destination, with no staged
                // copy.
                downloadResult = DownloadPayloadFile(payloadFile.Title, payloadFile.Source, payloadFile.DestinationFile);
            }

            return downloadResult;
        }

        /// <summary>
        /// Returns the result of the local copy, of the online download, or of the local miss when
        /// no online fallback is allowed.
        /// </summary>
        private DownloadResult DownloadPayloadFile(string updateTitle, Uri originUri, FileInfo filePath)
        {
            var result = new DownloadResult();

            // If local then copy it
            if (originUri.OriginalString.ToLower().StartsWith(_localContentUri.ToLower()) || PrimarySource == DownloadSource.Local)
            {
                // The repository is tried whenever the URI has the repository prefix or the
                // primary source is Local.
                result = DownloadSharedContent(updateTitle, filePath);

                // The fallback goes online only for URIs outside the repository prefix; the
                // constant is all lowercase, so this test matches the case-insensitive one above.
                if (result.IsSuccessful == false)
                {
                    // Otherwise try download from internet
                    // As the local failed and thus there is no uri, use the existing one.
                    if (originUri.OriginalString.ToLower().StartsWith(_localContentUri) == false)
                    {
                        result = DownloadOnlineContent(originUri, filePath);
                    }
                    else
                    {
                        // A repository URI cannot be fetched online, so a local miss is final; the
                        // error message also names the repository folder.
                        Logger.Write(updateTitle + " " + Resources.Err_CantFindLocalFile1 + " " + filePath.Name + ". " + Resources.Err_CantFindLocalFile2 , Logger.Severity.Warning);
                        result.IsSuccessful = false;
                        result.Cause = DownloadResult.Causes.LocalFileMissing;
                        result.ErrorMessage = updateTitle + " " + Resources.Err_CantFindLocalFile1 + " " + filePath.Name + "." +
                                                Resources.Err_CantFindLocalFile2 + "\r\n\r\n[" + LocalContentRepository + "]";
                    }
                }
            }
            else
            {
                result = DownloadOnlineContent(originUri, filePath);
            }

            return result;
        }

        private DownloadResult DownloadSharedContent(string updateTitle, FileInfo filePath)
        {
            // The success path sets only Size, leaving IsSuccessful and Cause as DownloadResult's
            // constructor sets them.
            var result = new DownloadResult
            {
                ContentSource = DownloadResult.FileOrigin.Local
            };

            try
            {
                // When no unique match is found, the returned fallback path is tested with Exists;
                // a null repository makes Path.Combine throw, which lands in the catch below as
                // Cause Other.
                var fileIsHere = new FileInfo(GetLocalBinaryFolderPath(LocalContentRepository, filePath.Name));

                if (fileIsHere.Exists)
                {
                    Logger.Write(Resources.Info_LocalFileIs + " " + fileIsHere.FullName, Logger.Severity.Information);

                    // copy/move
                    filePath.Directory.Create();
                    // Moving removes the file from the repository, so a later request for it falls
                    // back online. Both MoveTo and CopyTo throw when the destination already
                    // exists, which ends in the catch.
                    if (DeleteLocalContentFile)
                    {
                        fileIsHere.MoveTo(filePath.FullName);
                        Logger.Write(Resources.Info_DownloadPayload_MoveSuccess, Logger.Severity.Information);
                    }
                    else
                    {
                        fileIsHere.CopyTo(filePath.FullName);
                        Logger.Write(Resources.Info_DownloadPayload_CopySuccess, Logger.Severity.Information);
                    }

                    // The size comes from the repository file's FileInfo.
                    result.Size = fileIsHere.Length;
                }
                else
                {
                    result.IsSuccessful = false;
                    result.Cause = DownloadResult.Causes.LocalFileMissing;
                }
            }
            catch (Exception e)
            {
                // Any IO failure, including a missing repository folder during the search, becomes
                // Cause Other with the exception text appended.
                Logger.Write(
                    "An error occurred while moving " + filePath.Name + " from local content repository to the destination folder. " +
                    e.Message, Logger.Severity.Errors);
                result.IsSuccessful = false;
                result.Cause = DownloadResult.Causes.Other;
                result.ErrorMessage = updateTitle + " " + Resources.Err_CantFindLocalFile1 + " " + filePath.Name + ". " + Resources.Err_CantFindLocalFile2
                                        + "\r\n\r\n" + e.Message;
            }

            return result;
        }

        /// <summary>
        /// DownLoadFileAsync waits on a task, so request failures usually arrive wrapped in an
        /// AggregateException; the WebException catch covers errors thrown before the task starts.
        /// </summary>
        private DownloadResult DownloadOnlineContent(Uri originUri, FileInfo filePath)
        {
            var result = new DownloadResult
            {
                ContentSource = DownloadResult.FileOrigin.Online
            };

            try
            {
                DownLoadFileAsync(originUri, filePath.FullName);
                // Refresh is needed so that Length reflects the bytes just written rather than the
                // state cached when the FileInfo was built.
                filePath.Refresh();
                result.Size = filePath.Length;
                Logger.Write(Resources.Info_DownloadPayload_DownloadSuccess, Logger.Severity.Information);
            }
            catch (WebException webEx)
            {
                LogWebException(webEx, result);
            }
            catch (AggregateException exc)
            {
                // Each inner exception overwrites the same result fields, so the last one decides
                // the final message and status.
                if (exc.InnerExceptions?.Count > 0)
                {
                    foreach (var ex in exc.InnerExceptions)
                    {
                        if (ex.GetType() == typeof(WebException))
                        {
                            LogWebException((WebException) ex, result);
                        }
                        else
                        {
                            result.IsSuccessful = false;
                            result.Cause = DownloadResult.Causes.DownloadFailed;
                            // 999 marks a failure with no HTTP status; LogWebException replaces it
                            // whenever the exception carries a response.
                            result.HttpStatusCode = 999;
                            result.ErrorMessage = Resources.Err_DownloadFailedWebErr + " " + ex.Message;
                            Logger.Write($"{Resources.Err_DownloadFailedWebErr} {ex.Message} [{ex.GetType()}]", Logger.Severity.Errors);
                        }
                    }
                }
                else
                {
                    result.IsSuccessful = false;
                    result.Cause = DownloadResult.Causes.DownloadFailed;
                    result.HttpStatusCode = 999;
                    result.ErrorMessage = Resources.Err_DownloadFailedWebErr + " " + exc.Message;
                    Logger.Write(Resources.Err_DownloadFailedWebErr + " " + exc.Message, Logger.Severity.Errors);
                }
            }
            catch (Exception exc)
            {
                result.IsSuccessful = false;
                result.Cause = DownloadResult.Causes.DownloadFailed;
                result.HttpStatusCode = 999;
                result.ErrorMessage = Resources.Err_DownloadFailedWebErr + " " + exc.Message;
                Logger.Write($"{Resources.Err_DownloadFailedWebErr} {exc.Message} [{exc.GetType()}]", Logger.Severity.Errors);
            }

            return result;
        }

        /// <summary>
        /// Despite the name, this blocks until the transfer ends; the task-based call is used so
        /// that the progress and completion events fire.
        /// </summary>
        private void DownLoadFileAsync(Uri url, string path)
        {
            // DestinationFile must be set before the request starts because DownloadCompleted
            // reads it.
            DestinationFile = new FileInfo(path);
            FileSystem.CreateFolderForFile(DestinationFile.FullName);
            DestinationFile.Refresh();
            // Any existing file is removed first, so the reported size is only that of the new
            // download.
            FileSystem.DeleteFile(DestinationFile.FullName);

            Logger.Write(Resources.Info_DownloadFile + url, Logger.Severity.Information);

            // The timeout is in milliseconds: a registry value of 30 gives 30000, and a missing
            // key or a non-integer value leaves the default of 100000.
            using (var wb = new WebClientEx(Common.GetDownloadTimeoutValue()))
            {
                // SecurityProtocol is a process-wide static, so this restricts every later
                // connection in the process to TLS 1.2.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

                wb.Proxy = Proxy;
                wb.DownloadProgressChanged += DownloadProgressChanged;
                wb.DownloadFileCompleted += DownloadCompleted;
                wb.Headers.Add(HttpRequestHeader.UserAgent, UserAgent);

                // Reset immediately before the request so the speed and the progress thresholds
                // cover only this transfer.
                Chrono.Restart();
                LastDownloadProgressValue = 0;

                // Wait rethrows failures wrapped in AggregateException, which
                // DownloadOnlineContent unpacks.
                wb.DownloadFileTaskAsync(url, DestinationFile.FullName).Wait();
            }
        }

        /// <summary>
        /// Synchronous variant with no progress or timing; exceptions reach the caller unwrapped.
        /// </summary>
        public void DownloadFile(Uri url, string path)
        {
            DestinationFile = new FileInfo(path);
            FileSystem.CreateFolderForFile(DestinationFile.FullName);
            DestinationFile.Refresh();
            FileSystem.DeleteFile(DestinationFile.FullName);

            Logger.Write(Resources.Info_DownloadFile + url, Logger.Severity.Information);

            using (var wb = new WebClientEx(Common.GetDownloadTimeoutValue()))
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

                wb.Proxy = Proxy;
                wb.Headers.Add(HttpRequestHeader.UserAgent, UserAgent);

                wb.DownloadFile(url, DestinationFile.FullName);
            }
        }

        /// <summary>
        /// Returns the response body as text; exceptions reach the caller unwrapped.
        /// </summary>
        public string DownloadString(Uri url)
        {
            using (var webClient = new WebClientEx(Common.GetDownloadTimeoutValue()))
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

                webClient.Proxy = Proxy;
                webClient.Headers.Add(HttpRequestHeader.UserAgent, UserAgent);

                return webClient.DownloadString(url);
            }
        }

        /// <summary>
        /// Divides bytes by seconds and scales by 1024 at most twice; 5242880 bytes in 2 s gives
        /// 2621440 B/s, then 2560 KB/s, then "2.5 MB/s". Double division does not throw, so zero
        /// elapsed time yields infinity or NaN rather than an empty string.
        /// </summary>
        public static string GetAverageSpeed(long fileSize, double elapsedTime)
        {
            try
            {
                double speed = fileSize / elapsedTime;
                string unit = " B/s";

                if (speed >= 1024)
                {
                    speed /= 1024;
                    unit = " KB/s";
                    if (speed >= 1024)
                    {
                        speed /= 1024;
                        unit = " MB/s";
                    }
                }

                return string.Format("{0:#.##}", speed) + unit;
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        /// <summary>
        /// Uses integer division, so fractions are dropped: 1572864 bytes becomes 1536, then 1,
        /// printed as "1 MB". With the "#" format, 0 prints as " B".
        /// </summary>
        public static string GetFormattedSize(long fileSize)
        {
            try
            {
                var size = " B";
                if (fileSize >= 1024)
                {
                    fileSize /= 1024;
                    size = " KB";
                    if (fileSize >= 1024)
                    {
                        fileSize /= 1024;
                        size = " MB";
                    }
                }
                return string.Format("{0:#.##}", fileSize) + size;
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        /// <summary>
        ///     Retrieve the path where the file is stored into the local content repository. Have to search it into sub folders
        ///     recursively because it is not possible to control the hierarchy of the files there
        /// </summary>
        /// <param name="rootFolder">THe folder where the files are stored (this folder excluded in the search)</param>
        /// <param name="filename">The name of the file to search for</param>
        /// <returns>The absolute path to the file with the specified name</returns>
        private static string GetLocalBinaryFolderPath(string rootFolder, string filename)
        {
            // The AllDirectories search includes files directly in rootFolder as well as those in
            // every subfolder; a missing folder makes GetFiles throw to the caller.
            if (!string.IsNullOrEmpty(rootFolder))
            {
                Logger.Write("Searching " + filename + " in " + rootFolder + " or one of its subfolders…", Logger.Severity.Information);

                var rootDir = new DirectoryInfo(rootFolder);
                var files = rootDir.GetFiles(filename, SearchOption.AllDirectories);
                
                // Only a single match is accepted; with zero or several matches the code falls
                // through to the plain combined path, which the caller then checks with Exists.
                if (files.Length == 1)
                {
                    return files[0].FullName;
                }

                if (files.Length == 0)
                {
                    Logger.Write("Can not find " + filename + " in local content repository, will download instead", Logger.Severity.Information);
                }
                else
                {
                    Logger.Write("More than one files have been found in local content repository, will download instead", Logger.Severity.Information);
                }
            }
            else
            {
                Logger.Write(Resources.LocalContentFolderNotSpecified, Logger.Severity.Warning);
            }

            return Path.Combine(rootFolder, filename);
        }

        /// <summary>
        /// Logs only increasing multiples of 5 strictly between 0 and 100; for example, reports 3,
        /// 5, 5, 7, 10 log 5 and 10, and a jump from 4 to 6 logs nothing.
        /// </summary>
        private void DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs args)
        {
            try
            {
                var progress = args.ProgressPercentage;

                if (progress > 0 && progress < 100 && progress > LastDownloadProgressValue && progress % 5 == 0)
                {
                    LastDownloadProgressValue = progress;

                    Uri url = null;

                    try
                    {
                        // The cast is guarded, so any other kind of UserState only leaves the URL
                        // empty in the log line.
                        url = (Uri) ((TaskCompletionSource<object>) args.UserState).Task.AsyncState;
                    }
                    catch (Exception)
                    {
                    }

                    Logger.Write(
                        $"{Resources.Debug_DownloadProgress} [{url?.OriginalString ?? string.Empty}] {progress}%", Logger.Severity.Debug);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Only logs; the download outcome is decided by Wait in DownLoadFileAsync. Exceptions are
        /// swallowed so that logging cannot break the transfer.
        /// </summary>
        private void DownloadCompleted(object sender, AsyncCompletedEventArgs e)
        {
            try
            {
                Chrono.Stop();

                // Refreshed so that the size used for speed and formatted size is the final file
                // length.
                DestinationFile.Refresh();

                if (e.Error == null)
                {
                    Uri url = null;
                    try
                    {
                        url = (Uri) ((TaskCompletionSource<object>) e.UserState).Task.AsyncState;
                    }
                    catch (Exception)
                    {
                    }

                    Logger.Write(
                        Resources.Info_DownloadFile_Finished + " [" + (url?.OriginalString ?? string.Empty) + "] Average speed: " +
                        GetAverageSpeed(DestinationFile.Length, Chrono.Elapsed.TotalSeconds) + " (" +
                        GetFormattedSize(DestinationFile.Length) + ")", Logger.Severity.Information);
                }
                else
                {
                    Logger.Write(Resources.Err_DownloadCompleteWithError + " " + e.Error.Message, Logger.Severity.Errors);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Sets failure defaults, picks a message from the transport status, then overwrites it
        /// from the HTTP status when a response exists; for example, a protocol error carrying 407
        /// ends with the proxy message and HttpStatusCode 407.
        /// </summary>
        private void LogWebException(WebException webEx, DownloadResult result)
        {
            result.IsSuccessful = false;
            result.Cause = DownloadResult.Causes.DownloadFailed;
            result.HttpStatusCode = 999;

            try
            {
                if (webEx.Status != WebExceptionStatus.Success)
                {
                    switch (webEx.Status)
                    {
                        case WebExceptionStatus.SecureChannelFailure:
                        case WebExceptionStatus.TrustFailure:
                            Logger.Write(Resources.Err_SSLChannelFailure, Logger.Severity.Errors);
                            result.ErrorMessage = Resources.Err_SSLChannelFailure + " " + webEx.Message;
                            break;
                        case WebExceptionStatus.Timeout:
                            Logger.Write(Resources.Err_DownloadTimeout, Logger.Severity.Errors);
                            result.ErrorMessage = webEx.Message + " " + Resources.Err_DownloadTimeout;
                            break;
                        default:
                            Logger.Write($"{Resources.Err_DownloadFailedWebErr} {webEx.Status}", Logger.Severity.Errors);
                            result.ErrorMessage = $"{Resources.Err_DownloadFailedWebErr} {webEx.Status} {webEx.Message}";
                            break;
                    }
                }

                if (webEx.Response != null)
                {
                    // A non-HTTP response makes this cast yield null; the resulting exception is
                    // handled by the catch, which writes the generic message.
                    var httpWebResponse = webEx.Response as HttpWebResponse;
                    var status = httpWebResponse.StatusCode;
                    result.HttpStatusCode = (int) status;

                    switch (status)
                    {
                        // OK keeps the message chosen from the transport status.
                        case HttpStatusCode.OK:
                            break;
                        // The message is the raw exception text, but the log line uses the
                        // web-filter resource.
                        case HttpStatusCode.NotFound:
                            result.ErrorMessage = webEx.Message;
                            Logger.Write($"{Resources.Err_WebFilterBlocking} [{status}] {webEx.Message}", Logger.Severity.Errors);
                            break;
                        case HttpStatusCode.UseProxy:
                        case HttpStatusCode.ProxyAuthenticationRequired:
                            result.ErrorMessage = Resources.Err_ProxyErr + " " + webEx.Message;
                            Logger.Write($"{Resources.Err_ProxyErr} [{status}] {webEx.Message}", Logger.Severity.Errors);
                            break;
                        case HttpStatusCode.RequestTimeout:
                            result.ErrorMessage = webEx.Message + " " + Resources.Err_DownloadTimeout;
                            Logger.Write($"{Resources.Err_DownloadTimeout} [{status}] {webEx.Message}", Logger.Severity.Errors);
                            break;
                        case HttpStatusCode.MethodNotAllowed:
                        case HttpStatusCode.NotAcceptable:
                        // Every unlisted status, including 405 and 406, is reported with the
                        // web-filter message.
                        default:
                            result.ErrorMessage = webEx.Message + " " + Resources.Err_WebFilterBlocking;
                            Logger.Write($"{Resources.Err_WebFilterBlocking} [{status}] {webEx.Message}", Logger.Severity.Errors);
                            break;
                    }
                }
            }
            catch (Exception exc)
            {
                result.ErrorMessage = $"{Resources.Err_DownloadFailedWebErr} {webEx.Status} {webEx.Message}";
                Logger.Write($"{Resources.Err_DownloadFailedWebErr} {webEx.Status} {webEx.Message}", Logger.Severity.Errors);
                Logger.Write("Unable to process the webEx or HttpEx: " + exc.Message, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Disposes the staging folder; the finalizer disposes it again, with any exception
        /// ignored.
        /// </summary>
        public void Dispose()
        {
            _stagingFolder.Dispose();
        }
    }
}
