using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using AlroRex.Intune;
using AlroRex.Net;
using CyraTia;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using velveren.Logger.Extensions;
using UrlFactory = AlroRex.Intune.UrlFactory;

namespace AlroRex.Repositories
{
    /// <summary>
    /// The calls that go to Graph straight through the proxy of the connection.
    /// </summary>
    public partial class IntuneRepository
    {
        /// <summary>
        /// All pages of mobile apps: the configured page size, then each @odata.nextLink until
        /// Graph sends none. The filter text is appended as given.
        /// </summary>
        public async Task<List<Win32LoBApp>> GetApplicationListAsync(string requestFilter)
        {
            var allApplications = new List<Win32LoBApp>();
            string url = $"{_urlFactory.GetUrl(UrlFactory.Perimeter.AppManagement, string.Empty)}?{new RequestFilter.Top(_coreSettingsService.GetCoreSettings().GraphItemsPerPage)}&{requestFilter}";
            while (!string.IsNullOrWhiteSpace(url))
            {
                _intuneRepositoryLogger.LogDebug("Getting Intune Applications: " + NetUtil.GetSanitizedUrl(url));
                var page = JsonConvert.DeserializeObject<MobileAppCollection>(await _intuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false), _jsonSettings);
                allApplications.AddRange(page.Items);
                url = page.NextLink;
                await Task.Delay(20).ConfigureAwait(false);
            }
            return allApplications;
        }

        /// <summary>
        /// Reads the apps in $batch requests of up to 20; an id that Graph does not answer with 200
        /// (e.g. a deleted app) is left out of the result.
        /// </summary>
        public async Task<List<Win32LoBApp>> GetApplicationsByIdsAsBatchAsync(List<string> appIds)
        {
            var apps = new List<Win32LoBApp>();
            var serializer = JsonSerializer.Create(_jsonSettings);
            var requests = appIds.Select(id => Tuple.Create("GET", "/deviceAppManagement/mobileApps/" + id)).ToList();
            foreach (GraphBatch batch in GraphBatchCollection.Create(requests))
            {
                var content = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8, "application/json");
                var results = JsonConvert.DeserializeObject<BatchResultCollection>(await _intuneProxy.PostBatchToAzureAsync(content).ConfigureAwait(false), _jsonSettings);
                foreach (BatchResult result in results.Responses.Where(r => r.status == 200))
                {
                    object body = result.body;
                    if (body is JToken app)
                        apps.Add(app.ToObject<Win32LoBApp>(serializer));
                }
            }
            return apps;
        }

        /// <summary>
        /// Counts the managed devices by operating system over all pages.
        /// </summary>
        public async Task<Dictionary<string, int>> GetComputerCount()
        {
            var counts = new Dictionary<string, int>();
            string url = _urlFactory.GetUrl(UrlFactory.Perimeter.ManagedDevices, new List<string> { "id", "operatingSystem" });
            while (!string.IsNullOrWhiteSpace(url))
            {
                var page = JsonConvert.DeserializeObject<ManagedDeviceCollection>(await _intuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false), _jsonSettings);
                foreach (var device in page.Items)
                {
                    string operatingSystem = device.operatingSystem ?? string.Empty;
                    counts[operatingSystem] = counts.TryGetValue(operatingSystem, out int count) ? count + 1 : 1;
                }
                url = page.NextLink;
            }
            return counts;
        }

        public Task<RegisteredApplication?> GetRegisteredApplication() => Server.GetRegisteredApplicationAsync();

        /// <summary>
        /// The app registration's secret whose hint begins the configured secret; null with
        /// certificate authentication or when no secret matches. The secret text is not returned.
        /// </summary>
        public async Task<PasswordCredential?> GetConfiguredApplicationSecretCredential()
        {
            string secret = _intuneProxy.ApplicationSecret;
            if (string.IsNullOrEmpty(secret))
                return null;

            var application = await GetRegisteredApplication().ConfigureAwait(false);
            var match = application?.passwordCredentials?.FirstOrDefault(c => !string.IsNullOrEmpty(c.hint) && secret.StartsWith(c.hint));
            return match is null ? null : new PasswordCredential
            {
                keyId = match.keyId,
                displayName = match.displayName,
                hint = match.hint,
                startDateTime = match.startDateTime,
                endDateTime = match.endDateTime,
            };
        }
    }
}
