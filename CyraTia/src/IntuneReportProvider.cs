/*
 * Fetches Intune export reports through Graph. Each public getter builds a report request with a
 * name, a set of columns and an optional filter, then passes it to RequestReport. A fresh request
 * is posted to the export endpoint and polled until its status is completed. The result is then
 * recorded in an in-memory cache keyed by report name, and the report is downloaded, unzipped, and
 * deserialized from the JSON file named after the report id. When the caller allows it, a cached
 * entry that is still at least five minutes from expiry is used instead: its stored URL is
 * downloaded again without asking Graph.
 */
using Newtonsoft.Json;
using CylaTra;
using VellaRix;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net.Http;
using System.Threading.Tasks;

namespace CyraTia
{
  public class IntuneReportProvider
  {
    #region Class Members
    private readonly IIntuneProxy _intuneProxy;
    private readonly UrlFactory _urlFactory;

    /// <summary>
    /// Since that Graph API has a back off policy of 1 report per minute, 
    /// we are caching them for a predefined period of time so that back to 
    /// back calls to get the same report data within a certain timeframe 
    /// will be served by a cache instead of calling the Graph API and then
    /// waiting for the correct report to be generated.
    /// </summary>
    private readonly Dictionary<string, CachedReportInfo> _cachedReports = new Dictionary<string, CachedReportInfo>();

    /// <summary>
    /// Null and default values are dropped when the request is serialized, so a request that leaves
    /// filter unset sends no filter at all.
    /// </summary>
    private readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings
    {
      DefaultValueHandling = DefaultValueHandling.Ignore,
      NullValueHandling = NullValueHandling.Ignore,
      Formatting = Formatting.Indented,
      DateFormatHandling = DateFormatHandling.IsoDateFormat
    };
    #endregion

    #region Constructor
    /// <summary>
    /// Builds a UrlFactory from the base URL and delegates to the other constructor.
    /// </summary>
    public IntuneReportProvider(IIntuneProxy intuneProxy, string baseUrl) : this(intuneProxy, new UrlFactory(baseUrl))
    {
    }

    public IntuneReportProvider(IIntuneProxy intuneProxy, UrlFactory urlFactory)
    {
      _intuneProxy = intuneProxy;
      _urlFactory = urlFactory;
    }
    #endregion

    #region Cache Management
    /// <summary>
    /// Records where a generated report can be downloaded and when it expires. Reuse relies on Url,
    /// Id and ExpiresOn.
    /// </summary>
    private class CachedReportInfo
    {
      public CachedReportInfo(string reportName, string id, DateTime generatedOn, DateTime expiresOn, string url)
      {
        ReportName = reportName;
        Id = id;
        GeneratedOn = generatedOn;
        ExpiresOn = expiresOn;
        Url = url;
      }

      public string ReportName { get; }
      public DateTime GeneratedOn { get; }
      public string Id { get; }
      public DateTime ExpiresOn { get; }
      public string Url { get; }
    }

    /// <summary>
    /// After clearing, every request goes to Graph until new entries are cached.
    /// </summary>
    public void ClearCache()
    {
      Logger.Write($"Clearing cache for {_intuneProxy.Authority}");
      _cachedReports.Clear();
    }
    #endregion

    #region Get Report
    public async Task<IEnumerable<DetectedAppsAggregateItem>> GetDetectedAppsAggregate(bool useCache)
    {
      GraphReportRequest reportRequest = new GraphReportRequest
      {
        reportName = "AppInvAggregate",
        localizationType = "ReplaceLocalizableValues",
        format = "json",
        select = new string[] {
            "ApplicationKey",
            "ApplicationName",
            "ApplicationVersion",
            "DeviceCount",
            "Platform"
        }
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
        select = new string[] {
            "Name",
            "Publisher",
            "Platform",
            "Status",
            "Type",
            "Version",
            "Description",
            "Developer",
            "FeaturedApp",
            "Notes",
            "Owner",
            "DateCreated",
            "LastModified",
            "ExpirationDate",
            "MoreInformationURL",
            "PrivacyInformationURL",
            "StoreURL",
            "Assigned",
            "AppIdentifier"
        }
      };

      return await RequestReport<AppListItem>(reportRequest, useCache);
    }

    public async Task<IEnumerable<AppInstallationStatusItem>> GetAppInstallStatus(bool useCache)
    {
      GraphReportRequest reportRequest = new GraphReportRequest
      {
        reportName = "AppInstallStatusAggregate",
        localizationType = "ReplaceLocalizableValues",
        format = "json",
        filter = "(Platform eq '5')",
        select = new string[] {
            "ApplicationId",
            "DisplayName",
            "Publisher",
            "Platform",
            "AppVersion",
            "InstalledDeviceCount",
            "InstalledUserCount",
            "FailedDeviceCount",
            "FailedUserCount",
            "PendingInstallDeviceCount",
            "PendingInstallUserCount",
            "NotApplicableDeviceCount",
            "NotApplicableUserCount",
            "NotInstalledDeviceCount",
            "NotInstalledUserCount",
            "FailedDevicePercentage",
            "AppPlatform"
        }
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
        select = new string[] {
            "ApplicationKey",
            "ApplicationName",
            "ApplicationVersion",
            "DeviceName",
            "Platform"
        }
      };

      return await RequestReport<AppInventoryRowDataItem>(reportRequest, useCache);
    }
    #endregion

    #region Graph Integration
    private async Task<IEnumerable<T>> RequestReport<T>(GraphReportRequest reportRequest, bool useCache) where T : class
    {
      Logger.Write("Processing a report request for " + _intuneProxy.Authority);

      // Entries are keyed by report name only. A cached report therefore has the columns of
      // whichever request generated it.
      if (useCache && _cachedReports.ContainsKey(reportRequest.reportName))
      {
        // Applies a five-minute safety margin: a report expiring at 12:00 UTC is reused only until
        // 11:55 UTC.
        if (_cachedReports[reportRequest.reportName].ExpiresOn.AddMinutes(-5) > DateTime.UtcNow)
        {
          try
          {
            return await RequestReportFromCache<T>(_cachedReports[reportRequest.reportName]);
          }
          catch (Exception ex)
          {
            // Any failure in the cache path, such as a download timeout or a missing file, falls
            // back to a fresh Graph request.
            Logger.WriteException(
                "while trying to retreive a report from cache, " +
                "sending the request to Graph",
                ex);
            return await RequestReportFromGraph<T>(reportRequest);
          }
        }
      }

      // Reached when caching is off, no entry exists, or the entry is too close to expiry.
      return await RequestReportFromGraph<T>(reportRequest);
    }


    private async Task<IEnumerable<T>> RequestReportFromCache<T>(CachedReportInfo cachedReport) where T : class
    {
      Logger.Write("Retrieving report from cache: " + cachedReport.ReportName);
      return await GetReportFromAzure<T>(cachedReport.Url, cachedReport.Id);
    }

    private async Task<IEnumerable<T>> RequestReportFromGraph<T>(GraphReportRequest reportRequest) where T : class
    {
      Logger.Write("Sending a report request for: " + reportRequest.reportName);

      // The authorization header is renewed before the export POST and the polling that follows.
      _intuneProxy.RenewAuthorizationHeader();
      var requestReportUrl = _urlFactory.GetUrl(UrlFactory.Perimeter.ExportReports, string.Empty);
      var requestJson = JsonConvert.SerializeObject(reportRequest, _jsonSettings);

      var jsonResult = await _intuneProxy.PostToIntuneAsync(requestReportUrl, requestJson);
      var resultContent = await jsonResult.Content.ReadAsStringAsync();

      // The body is read first so that a failed request reports Graph's error text.
      if (!jsonResult.IsSuccessStatusCode)
      {
        throw new InvalidOperationException("An error occurred while requesting a report: " + resultContent);
      }

      var graphReportResponse = JsonConvert.DeserializeObject<GraphReportResponse>(resultContent, _jsonSettings);

      // The POST response only carries the report id. Polling supplies the download URL and expiry
      // once generation completes.
      graphReportResponse = await WaitForReportCompletion(graphReportResponse.id, TimeSpan.FromMinutes(5), TimeSpan.FromSeconds(5));

      var cachedReport = new CachedReportInfo(graphReportResponse.reportName,
                                              graphReportResponse.id,
                                              graphReportResponse.requestDateTime,
                                              graphReportResponse.expirationDateTime,
                                              graphReportResponse.url);
      // The entry is stored under the name Graph returns, while RequestReport looks entries up by
      // the request's name. Any existing entry under that name is replaced.
      if (_cachedReports.ContainsKey(graphReportResponse.reportName))
      {
        _cachedReports.Remove(graphReportResponse.reportName);
      }
      _cachedReports.Add(graphReportResponse.reportName, cachedReport);
      return await GetReportFromAzure<T>(graphReportResponse.url, graphReportResponse.id);
    }

    private async Task<IEnumerable<T>> GetReportFromAzure<T>(string url, string id) where T : class
    {
      // Both temporary locations are disposed in the finally block, whether parsing succeeds or
      // throws.
      var zipReport = new DisposableFile();
      var unzipFolder = new DisposableFolder();

      try
      {
        //check if file successfully downloaded
        if (await DownloadReport(url, zipReport.FullName, TimeSpan.FromMinutes(5)))
        {
          await UnzipReport(zipReport.FullName, unzipFolder.FullName);
          // The archive must contain a file named after the report id, for example "<id>.json".
          // Otherwise the parse fails.
          var reportResult = await ParseReport<T>(Path.Combine(unzipFolder.FullName, id + ".json"));
          Logger.Write(string.Format("Retrieved {0} items", reportResult.values.Count));
          return reportResult.values;
        }
        else
        {
          throw new InvalidOperationException("Failed to download the report in the allotted time. Url: " + url);
        }
      }
      finally
      {
        zipReport.Dispose();
        unzipFolder.Dispose();
      }
    }

    /// <summary>
    /// Waits one throttle interval before each poll and keeps polling while the elapsed time is
    /// under the limit. With five minutes and five seconds, that is about 60 polls. A response
    /// still not completed after the loop throws.
    /// </summary>
    private async Task<GraphReportResponse> WaitForReportCompletion(
      string reportId,
      TimeSpan maxWaitingTime,
      TimeSpan throttleTime)
    {
      Logger.Write("Waiting for report to be ready. ReportId: " + reportId);
      string reportsUrl = _urlFactory.GetUrl(UrlFactory.Perimeter.ExportReports, reportId);

      var startingTime = DateTime.Now;

      GraphReportResponse response;
      do
      {
        await Task.Delay(throttleTime);
        var textResult = await _intuneProxy.GetFromIntuneAsync(reportsUrl);
        response = JsonConvert.DeserializeObject<GraphReportResponse>(textResult, _jsonSettings);
        Logger.Write("Current report status: " + response.status + " [" + reportId + "]");
        // Only the exact lower-case status "completed" counts as done.
        if (response.status == "completed")
        {
          break;
        }
      }
      while (DateTime.Now - startingTime < maxWaitingTime);

      if (response.status != "completed")
      {
        throw new InvalidOperationException(
          $"Unable to get report from Graph in the allotted time: {maxWaitingTime.TotalMinutes} minutes. Report Id: {reportId}");
      }

      return response;
    }

    private async Task<bool> DownloadReport(string url, string filePath, TimeSpan maxWaitingTime)
    {
      Logger.Write("Downloading report from: " + url);

      // The token cancels itself once maxWaitingTime has passed.
      using (var ctSource = new System.Threading.CancellationTokenSource(maxWaitingTime))
      {
        await _intuneProxy.DownloadFile(url, filePath, ctSource.Token);
        // Returns false when the time limit elapsed before DownloadFile returned. The caller then
        // treats the download as failed.
        return !ctSource.IsCancellationRequested;
      }
    }

    private async Task UnzipReport(string zipFilePath, string destinationFolder)
    {
      Logger.Write("Uncompressing report: " + zipFilePath + " to " + destinationFolder);
      // Extraction is synchronous, so it is moved onto the thread pool to keep the caller's async
      // flow free.
      await Task.Run(() =>
      {
        System.IO.Compression.ZipFile.ExtractToDirectory(zipFilePath, destinationFolder);
      });
    }

    private async Task<GraphReportContent<T>> ParseReport<T>(string filePath) where T : class
    {
      Logger.Write("Parsing report: " + filePath);

      return await Task.Run(() =>
      {
        // Uses a default JsonSerializer rather than _jsonSettings. It streams straight from the
        // file instead of loading the whole report into a string.
        JsonSerializer serializer = new JsonSerializer();

        using (StreamReader sr = new StreamReader(filePath))
        using (JsonReader reader = new JsonTextReader(sr))
        {
          return serializer.Deserialize<GraphReportContent<T>>(reader);
        }
      });
    }
    #endregion
  }
}
