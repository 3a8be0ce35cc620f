/*
 * Sends UI usage telemetry to the service under api/uiusage. Opened, closed and feature-used
 * events are each serialized to JSON and posted through the inherited ExecuteRequestForSuccess,
 * which reduces the outcome to a bool. Opened and closed share the UiUsageOpenedRequest type and
 * differ only in route and log text, so a change to that DTO affects both.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using TallaLin.Interfaces;
using AlroRex.Factories;
using Newtonsoft.Json;
using velveren.Logger.Extensions;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// API client for reporting UI usage telemetry to the background service.
    /// </summary>
    public class UiUsageClient : BaseApiClient, IUiUsageClient
    {
        public UiUsageClient(
            HttpClient httpClient,
            IRegistry registry,
            ILoggerFactory loggerFactory)
            : base(httpClient, "api/uiusage", registry, loggerFactory)
        {
        }

        /// <inheritdoc/>
        public async Task<bool> ReportOpenedAsync(UiUsageOpenedRequest request)
        {
            // The content is built once before the call, and the lambda captures this single
            // instance.
            var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");

            var success = await ExecuteRequestForSuccess(
                (uri, ct) => _httpClient.PostAsync(uri, content, ct),
                _baseRoute + "/opened",
                "reporting UI opened").ConfigureAwait(false);
            return success;
        }

        /// <inheritdoc/>
        public async Task<bool> ReportClosedAsync(UiUsageOpenedRequest request)
        {
            // This call reuses the opened-request type; only the /closed route tells the service
            // the UI closed.
            var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");

            var success = await ExecuteRequestForSuccess(
                (uri, ct) => _httpClient.PostAsync(uri, content, ct),
                _baseRoute + "/closed",
                "reporting UI closed").ConfigureAwait(false);
            return success;
        }

        /// <inheritdoc/>
        public async Task<bool> ReportFeatureUsedAsync(string featureKey, string correlationId)
        {
            // The method wraps the key and correlation id in a UiUsageFeatureRequest itself; a
            // null value in either field is serialized as a JSON null.
            var dto = new UiUsageFeatureRequest { FeatureKey = featureKey, CorrelationId = correlationId };
            var content = new StringContent(JsonConvert.SerializeObject(dto), Encoding.UTF8, "application/json");

            // The feature key is embedded in the action text, e.g. key "export" gives "reporting
            // UI feature usage for 'export'".
            var success = await ExecuteRequestForSuccess(
                (uri, ct) => _httpClient.PostAsync(uri, content, ct),
                _baseRoute + "/feature",
                "reporting UI feature usage for '" + featureKey + "'").ConfigureAwait(false);
            return success;
        }
    }
}
