/*
 * Talks to the service's self-update endpoints under api/selfupdate: it reads update status,
 * streams an installer to disk and posts a request to apply a service update. The status and apply
 * calls each bound themselves with their own 60-second CancellationTokenSource; the installer
 * download passes no token of its own. RequestServiceUpdateAsync handles the HTTP response itself.
 * A non-success status, or any exception, therefore becomes a ServiceUpdateResponse with Accepted
 * false and is not thrown to the caller.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using TallaLin.Interfaces;
using AlroRex.Factories;
using velveren.Logger.Extensions;
using System;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Self-update API client for downloading and applying product updates.
    /// </summary>
    public class SelfUpdateClient : BaseApiClient, ISelfUpdateClient
    {
        public SelfUpdateClient(
            HttpClient httpClient,
            IRegistry registry,
            ILoggerFactory loggerFactory)
            : base(httpClient, "api/selfupdate", registry, loggerFactory)
        {
        }

        /// <inheritdoc/>
        public async Task<SelfUpdateStatusResponse> GetStatusAsync()
        {
            // Use a dedicated CTS instead of mutating the shared HttpClient.Timeout,
            // which would affect all concurrent requests through the shared client.
            using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(60)))
            {
                // The cts token reaches the lambda as ct through the named cancellationToken
                // argument, so the 60-second limit applies to this request alone.
                var status = await ExecuteRequestOrDefault<SelfUpdateStatusResponse>(
                    (uri, ct) => _httpClient.GetAsync(uri, ct),
                    _baseRoute + "/status",
                    "checking self-update status",
                    cancellationToken: cts.Token).ConfigureAwait(false);
                return status;
            }
        }

        /// <inheritdoc/>
        public async Task<bool> DownloadInstallerAsync(ReleaseType releaseType, string destinationPath)
        {
            _logger.LogInformation($"Downloading {releaseType} installer to {destinationPath}");

            // ResponseHeadersRead lets the call return once the headers arrive, so the installer
            // body can be streamed to destinationPath rather than buffered whole first;
            // releaseType enters the query string by its enum name.
            var success = await ExecuteRequestToFile(
                (uri, ct) => _httpClient.GetAsync(uri, HttpCompletionOption.ResponseHeadersRead, ct),
                _baseRoute + $"/installer?releaseType={releaseType}",
                destinationPath,
                "downloading installer").ConfigureAwait(false);
            return success;
        }

        /// <inheritdoc/>
        public async Task<ServiceUpdateResponse> RequestServiceUpdateAsync(ServiceUpdateRequest request)
        {
            try
            {
                // The request is serialized before the timeout starts; an exception thrown while
                // serializing lands in the outer catch and yields Accepted false.
                var content = new StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
                using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(60)))
                {
                    // This helper takes a second lambda that inspects the raw response, so a
                    // failed status becomes a result here rather than being left to the base
                    // class.
                    return await ExecuteRequestWithResponse<ServiceUpdateResponse>(
                        (uri, ct) => _httpClient.PostAsync(uri, content, ct),
                        async (response, ct) =>
                        {
                            if (response.IsSuccessStatusCode)
                            {
                                return await ParseResponse<ServiceUpdateResponse>(response, ct).ConfigureAwait(false);
                            }
                            else
                            {
                                // A non-success status is logged and returned as a refused
                                // response naming the status, e.g. a 500 gives Message "Request
                                // failed: InternalServerError".
                                _logger.LogWarning($"Service update request failed with status code: {response.StatusCode}");
                                return new ServiceUpdateResponse
                                {
                                    Accepted = false,
                                    Message = $"Request failed: {response.StatusCode}"
                                };
                            }
                        },
                        _baseRoute + "/apply",
                        cts.Token).ConfigureAwait(false);
                }
            }
            catch (Exception ex)
            {
                // Any exception reaching this catch is turned into Accepted false with its
                // message, so this method never surfaces an exception to its caller.
                return new ServiceUpdateResponse
                {
                    Accepted = false,
                    Message = $"Request failed: {ex.Message}"
                };
            }
        }
    }
}
