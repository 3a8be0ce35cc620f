/*
 * Fetches Intune reports through Graph's export-report jobs and returns their rows as typed items,
 * reusing a finished export while it is still valid. Each public getter builds a
 * GraphReportRequest and hands it to RequestReport. RequestReport either downloads a cached export
 * again from its stored URL, or posts a new export job, polls until its status is "completed",
 * records the job in a cache keyed by report name and then downloads it. A download goes to a
 * temporary zip file and is extracted to a temporary folder, and the JSON file named after the
 * report id is deserialized into GraphReportContent<T>. The cache lives in the instance, so reuse
 * depends on callers keeping the same provider.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using CylaTra;
using VellaRix;
using TordeNia.Intune;
using AlroRex.Intune.Interfaces;

namespace AlroRex.Intune
{
    /// <summary>
    /// IntuneReportProviderFactory pools one instance per tenant authority, and that pooling is
    /// what lets this per-instance cache carry over between calls.
    /// </summary>
    public class IntuneReportProvider
    {
        private readonly IIntuneProxy _intuneProxy;
        private readonly UrlFactory _urlFactory;

        /// <summary>
        /// Wraps baseUrl in a new UrlFactory and delegates, so both constructors end up assigning
        /// the same two fields.
        /// </summary>
        public IntuneReportProvider(IIntuneProxy intuneProxy, string baseUrl) : this(intuneProxy, new UrlFactory(baseUrl))
        { }

        /// <summary>
        /// Holds at most one entry per report name, because RequestReportFromGraph removes any
        /// existing entry before adding the new one.
        /// </summary>
        private readonly Dictionary<string, CachedReportInfo> _cachedReports = new Dictionary<string, CachedReportInfo>();
        /// <summary>
        /// Supplies the IntuneReportsRequestTimeout setting read by GetReportRequestTimeout; it is
        /// created here rather than passed in.
        /// </summary>
        private readonly IRegistry _registryProvider = new VelverenServiceRegistry();
        /// <summary>
        /// Used both to serialize requests and to parse responses; ignoring nulls and defaults
        /// drops unset request members such as filter from the posted body.
        /// </summary>
        private readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings {
            DefaultValueHandling = DefaultValueHandling.Ignore,
            NullValueHandling = NullValueHandling.Ignore,
            Formatting = Formatting.Indented,
            DateFormatHandling = DateFormatHandling.IsoDateFormat
        };

        public IntuneReportProvider(IIntuneProxy intuneProxy, UrlFactory urlFactory)
        {
            this._intuneProxy = intuneProxy;
            this._urlFactory = urlFactory;
        }

        /// <summary>
        /// Only forgets the cached export entries, so the next call with useCache true posts a
        /// fresh job to Graph.
        /// </summary>
        public void ClearCache()
        {
            Logger.Write("Clearing cache for " + _intuneProxy.Authority);
            _cachedReports.Clear();
        }

        /// <summary>
        /// The public getters differ only in report name, selected columns, an optional filter and
        /// the row type T used to deserialize values; all of them go through RequestReport.
        /// </summary>
        public async Task<IEnumerable<DetectedAppsAggregateItem>> GetDetectedAppsAggregate(bool useCache)
        {
            GraphReportRequest reportRequest = new GraphReportRequest 
            {
                reportName = "AppInvAggregate",
                localizationType = "ReplaceLocalizableValues",
                format = "json",
                select = new string[] { "ApplicationKey", "ApplicationName", "ApplicationVersion", "DeviceCount", "Platform" }
            };

            return await RequestReport<DetectedAppsAggregateItem>(reportRequest, useCache);
        }

        public async Task<IEnumerable<AppListItem>> GetAppList(bool useCache)
        {
            GraphReportRequest reportRequest = new GraphReportRequest 
            {
                reportName = "AllAppsList",
                localizationType = "ReplaceLocalizableValues",
                format = "json",
                select = new string[] { "Name", "Publisher", "Platform", "Status", "Type", "Version", "Description", "Developer", "FeaturedApp", "Notes", "Owner", "DateCreated", "LastModified", "ExpirationDate", "MoreInformationURL", "PrivacyInformationURL", "StoreURL", "Assigned", "AppIdentifier" }
            };

            return await RequestReport<AppListItem>(reportRequest, useCache);
        }

        public async Task<IEnumerable<AppInstallationStatusItem>> GetAppInstallStatus(bool useCache)
        {
            // Only this request sets filter; the other getters leave it null, and _jsonSettings
            // omits it from their bodies.
            GraphReportRequest reportRequest = new GraphReportRequest {
                reportName = "AppInstallStatusAggregate",
                localizationType = "ReplaceLocalizableValues",
                format = "json",
                filter = "(Platform eq '5')",
                select = new string[] { "ApplicationId", "DisplayName", "Publisher", "Platform", "AppVersion", "InstalledDeviceCount", "InstalledUserCount", "FailedDeviceCount", "FailedUserCount", "PendingInstallDeviceCount", "PendingInstallUserCount", "NotApplicableDeviceCount", "NotApplicableUserCount", "NotInstalledDeviceCount", "NotInstalledUserCount", "FailedDevicePercentage", "AppPlatform" }
            };

            return await RequestReport<AppInstallationStatusItem>(reportRequest, useCache);
        }

        public async Task<IEnumerable<AppInventoryRowDataItem>> GetAppInventoryRowData(bool useCache)
        {
            GraphReportRequest reportRequest = new GraphReportRequest
            {
                reportName = "AppInvRawData",
                localizationType = "ReplaceLocalizableValues",
                format = "json",
                select = new string[] { "ApplicationKey", "ApplicationName", "ApplicationVersion", "DeviceName", "Platform" }
            };

            return await RequestReport<AppInventoryRowDataItem>(reportRequest, useCache);
        }

        /// <summary>
        /// The cache path needs useCache, an entry for the report name and an expiry more than five
        /// minutes away. Otherwise, or if reading the cached export throws, a new export job is
        /// requested from Graph.
        /// </summary>
        private async Task<IEnumerable<T>> RequestReport<T>(GraphReportRequest reportRequest, bool useCache) where T : class
        {
            IEnumerable<T> reportContent;
            
            Logger.Write("Processing a report request for " + _intuneProxy.Authority);
            // Worked example: an entry expiring at 10:30 UTC is reused until 10:25 UTC, and a call
            // at 10:26 goes to Graph.
            if (useCache && _cachedReports.ContainsKey(reportRequest.reportName))
            {
                //Threshold of 5 minutes to accomodate delays during report execution
                if (_cachedReports[reportRequest.reportName].ExpiresOn.AddMinutes(-5) > DateTime.UtcNow)
                {
                    // Any failure in download, unzip or parsing of the cached export is caught
                    // here; the fallback then also replaces the cache entry.
                    try { reportContent = await RequestReportFromCache<T>(_cachedReports[reportRequest.reportName]); }
                    catch(Exception ex)
                    {
                        Logger.WriteException("while trying to retreive a report from cache, sending the request to Graph", ex);
                        return await RequestReportFromGraph<T>(reportRequest);
                    }
                    return reportContent;
                }
            }
            
            // Reached when useCache is false, no entry exists, or the entry is near expiry; even
            // with useCache false, the result refreshes the cache.
            reportContent = await RequestReportFromGraph<T>(reportRequest);
            return reportContent;
        }

        /// <summary>
        /// Needs the stored Id as well as the Url, because the extracted file is named after the
        /// report id.
        /// </summary>
        private async Task<IEnumerable<T>> RequestReportFromCache<T>(CachedReportInfo cachedReport) where T : class
        {
            Logger.Write("Retrieving report from cache: " + cachedReport.ReportName);
            return await GetReportFromAzure<T>(cachedReport.Url, cachedReport.Id);
        }

        private async Task<IEnumerable<T>> RequestReportFromGraph<T>(GraphReportRequest reportRequest) where T : class
        {
            Logger.Write("Sending a report request for: " + reportRequest.reportName);
            // An empty id yields the collection URL where new jobs are posted;
            // WaitForReportCompletion passes the job id to the same perimeter to poll it.
            string url = _urlFactory.GetUrl(UrlFactory.Perimeter.ExportReports, string.Empty);
            string content = JsonConvert.SerializeObject(reportRequest, _jsonSettings);

            HttpResponseMessage response = await _intuneProxy.PostToIntuneAsync(url, content);
            string responseString = await response.Content.ReadAsStringAsync();

            // The body is read before the status check so that the exception message carries
            // Graph's error text.
            if (!response.IsSuccessStatusCode)
                throw new InvalidOperationException("An error occurred while requesting a report: " + responseString);

            // Only the id of this first response is used; it is replaced by the polled response,
            // whose url and expirationDateTime are what get cached.
            GraphReportResponse reportResponse = JsonConvert.DeserializeObject<GraphReportResponse>(responseString, _jsonSettings);
            // Polls every 5 seconds up to the configured timeout and throws
            // InvalidOperationException if the job never reports completed.
            reportResponse = await WaitForReportCompletion(reportResponse.id, GetReportRequestTimeout(), TimeSpan.FromSeconds(5));
            CachedReportInfo cachedReport = new CachedReportInfo(reportResponse.reportName, reportResponse.id, reportResponse.requestDateTime, reportResponse.expirationDateTime, reportResponse.url);

            //Replace the current report in cache
            if (_cachedReports.ContainsKey(reportResponse.reportName))
                _cachedReports.Remove(reportResponse.reportName);
            // The cache is updated before the download, so if the download fails the new entry is
            // still used by the next cached call.
            _cachedReports.Add(reportResponse.reportName, cachedReport);
            
            return await GetReportFromAzure<T>(reportResponse.url, reportResponse.id);
        }

        private async Task<IEnumerable<T>> GetReportFromAzure<T>(string url, string id) where T : class
        {
            // Both temporaries are disposed in the finally block whether the download succeeds,
            // returns false or throws.
            DisposableFile zipReport = new DisposableFile();
            DisposableFolder unzipFolder = new DisposableFolder();
            try { 
                // The download limit is a fixed 5 minutes, unlike the polling limit, which comes
                // from the registry.
                bool success = await DownloadReport(url, zipReport.FullName, TimeSpan.FromMinutes(5));
                
                if (success)
                {
                    await UnzipReport(zipReport.FullName, unzipFolder.FullName);
                    // The archive is expected to contain a single file named <id>.json holding a
                    // values array of T rows.
                    GraphReportContent<T> reportContent = await ParseReport<T>(Path.Combine(unzipFolder.FullName, id + ".json"));

                    Logger.Write($"Retrieved {reportContent.values.Count} items");
                    return reportContent.values;
                }
                // Reached only when DownloadReport returns false, meaning its cancellation token
                // had fired by the time the download returned.
                throw new InvalidOperationException("Failed to download the report in the allotted time. Url: " + url);
            }
            finally{
                zipReport.Dispose();
                unzipFolder.Dispose();
            }
        }

        /// <summary>
        /// The delay runs before each poll, so even a job that is already finished takes one
        /// throttleTime to return. Elapsed time is checked after each poll; with a 5-minute limit
        /// and 5-second throttle that allows roughly 60 polls.
        /// </summary>
        private async Task<GraphReportResponse> WaitForReportCompletion(string reportId, TimeSpan maxWaitingTime, TimeSpan throttleTime)
        {
            Logger.Write("Waiting for report to be ready. ReportId: " + reportId);

            string url = _urlFactory.GetUrl(UrlFactory.Perimeter.ExportReports, reportId);
                
            // Local time is used only to measure elapsed time, so the time zone does not affect
            // the result.
            DateTime startingTime = DateTime.Now;
            do
            {
                await Task.Delay(throttleTime);
                string response = await _intuneProxy.GetFromIntuneAsync(url);
                GraphReportResponse reportResponse = JsonConvert.DeserializeObject<GraphReportResponse>(response, _jsonSettings);

                Logger.Write("Current report status: " + reportResponse.status + " [" + reportId + "]");
                // The status must exactly equal "completed"; any other status, including a failed
                // job, keeps the loop polling until the time limit.
                if (reportResponse.status == "completed")
                    return reportResponse;
                    
            } while (DateTime.Now - startingTime < maxWaitingTime);

            throw new InvalidOperationException(string.Format("Unable to get report from Graph in the allotted time: {0} minutes. Report Id: {1}", maxWaitingTime.TotalMinutes, reportId));
        }

        /// <summary>
        /// The token cancels itself after maxWaitingTime, and the result reports whether that
        /// happened by the time DownloadFile returned.
        /// </summary>
        private async Task<bool> DownloadReport(string url, string filePath, TimeSpan maxWaitingTime)
        {
            Logger.Write("Downloading report from: " + url);
            using (CancellationTokenSource ctSource = new CancellationTokenSource(maxWaitingTime))
            {
                await _intuneProxy.DownloadFile(url, filePath, ctSource.Token);
                return !ctSource.IsCancellationRequested;
            }
        }

        private async Task UnzipReport(string zipFilePath, string destinationFolder)
        {
            Logger.Write("Uncompressing report: " + zipFilePath + " to " + destinationFolder);
            // Extraction runs on the thread pool so the synchronous ZipFile call does not block
            // the caller's async flow.
            await Task.Run(() => ZipFile.ExtractToDirectory(zipFilePath, destinationFolder));
        }

        private async Task<GraphReportContent<T>> ParseReport<T>(string filePath) where T : class
        {
            Logger.Write("Parsing report: " + filePath);
            return await Task.Run(() => {
                // A default serializer is used here rather than _jsonSettings, and it reads from a
                // stream instead of loading the whole file into a string.
                JsonSerializer serializer = new JsonSerializer();
                using (StreamReader file = new StreamReader(filePath))
                using (JsonTextReader json = new JsonTextReader(file))
                    return serializer.Deserialize<GraphReportContent<T>>(json);
            });
        }

        /// <summary>
        /// Worked cases: a stored value of "10" gives 10 minutes, while "0", "-3" or "abc" log a
        /// message and give the 5-minute default. If reading the registry throws, the exception is
        /// logged and the default is also used.
        /// </summary>
        private TimeSpan GetReportRequestTimeout()
        {
            TimeSpan defaultTimeout = TimeSpan.FromMinutes(5);
            string regName = "IntuneReportsRequestTimeout";

            try
            {
                // The default is passed as text ("5"), so a missing value parses back to 5 minutes
                // without logging.
                string regValue = _registryProvider.GetRegistryValueOrDefault(regName, defaultTimeout.TotalMinutes.ToString());
                
                if(int.TryParse(regValue, out int minutes) && minutes > 0)
                    return TimeSpan.FromMinutes(minutes);
                
                Logger.Write($"Invalid value for {regName}: {regValue}. Using default value of {defaultTimeout}.");
            }
            catch (Exception ex)
            {
                Logger.WriteException($"An error occurred while trying to read the registry value {regName}.", ex);
            }

            return defaultTimeout;
        }

        /// <summary>
        /// Holds a snapshot of one completed export job. RequestReport reads ExpiresOn to decide on
        /// reuse, and Url and Id to download the export again.
        /// </summary>
        private class CachedReportInfo
        {
            public CachedReportInfo(string reportName, string id, DateTime generatedOn, DateTime expiresOn, string url)
            {
                this.ReportName = reportName;
                this.Id = id;
                this.GeneratedOn = generatedOn;
                this.ExpiresOn = expiresOn;
                this.Url = url;
            }

            public string ReportName { get; }
            public DateTime GeneratedOn { get; }
            public string Id { get;  }
            public DateTime ExpiresOn { get;  }
            public string Url { get; }
        }
    }
}
