/*
 * Reports UI opens to the service under api/usagesession through two routes. The authenticated
 * route classifies the outcome into a three-way UsageSessionReportResult; the anonymous route
 * returns a bool. ReportOpenedAuthenticatedAsync calls _httpClient directly, not a base helper, so
 * it can tell 401 and 403 apart from other failures. Only an Unauthorized result signals the
 * caller to try ReportOpenedAsync next.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using TallaLin.Interfaces;
using AlroRex.Factories;
using Newtonsoft.Json;
using velveren.Logger.Extensions;
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// <c>api/usagesession</c> client. Reports when the user opens the UI.
    /// </summary>
    public class UsageSessionClient : BaseApiClient, IUsageSessionClient
    {
        public UsageSessionClient(
            HttpClient httpClient,
            IRegistry registry,
            ILoggerFactory loggerFactory)
            : base(httpClient, "api/usagesession", registry, loggerFactory)
        {
        }

        /// <inheritdoc/>
        public async Task<UsageSessionReportResult> ReportOpenedAuthenticatedAsync(UsageSessionOpenedRequest request)
        {
            // The relative route is given straight to PostAsync, so it resolves against the
            // HttpClient's base address without any base class helper.
            var route = _baseRoute + "/opened-authenticated";
            try
            {
                var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
                // The using disposes the response once its status has been read; the body is never
                // read.
                using (var response = await _httpClient.PostAsync(route, content).ConfigureAwait(false))
                {
                    if (response.IsSuccessStatusCode)
                        return UsageSessionReportResult.Reported;

                    // 401 and 403 both map to Unauthorized, e.g. a 403 Forbidden returns
                    // Unauthorized, not Failed.
                    if (response.StatusCode == HttpStatusCode.Unauthorized || response.StatusCode == HttpStatusCode.Forbidden)
                    {
                        // Not an error: the caller falls back to the anonymous endpoint.
                        _logger.LogDebug(
                            $"Authenticated UI session report was rejected with {(int)response.StatusCode} " +
                            $"({response.ReasonPhrase}); falling back to the anonymous endpoint.");
                        return UsageSessionReportResult.Unauthorized;
                    }

                    // Every other non-success status, e.g. 500, returns Failed, which tells the
                    // caller not to fall back.
                    _logger.LogWarning(
                        $"Authenticated UI session report failed with status code {(int)response.StatusCode} " +
                        $"({response.ReasonPhrase}). No anonymous fallback will be attempted.");
                    return UsageSessionReportResult.Failed;
                }
            }
            catch (Exception ex)
            {
                // An exception such as a network error also returns Failed rather than
                // Unauthorized, so no fallback follows it either.
                _logger.LogException("while reporting authenticated UI session opened", ex);
                return UsageSessionReportResult.Failed;
            }
        }

        /// <inheritdoc/>
        public async Task<bool> ReportOpenedAsync(UsageSessionOpenedRequest request)
        {
            // On the anonymous route the outcome shrinks to a bool, and the status code is not
            // exposed.
            var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");

            var success = await ExecuteRequestForSuccess(
                (uri, ct) => _httpClient.PostAsync(uri, content, ct),
                _baseRoute + "/opened",
                "reporting UI session opened").ConfigureAwait(false);
            return success;
        }
    }
}
