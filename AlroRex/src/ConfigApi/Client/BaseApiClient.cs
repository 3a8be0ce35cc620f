using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Exceptions;
using AlroRex.Factories;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using TallaLin.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Shared base of the Config API clients: sends a request to a route relative to the
    /// HttpClient's base address and turns the answer into a result. A failed status becomes a
    /// ConfigApiException that carries the status, the server's Message and the raw body.
    /// </summary>
    public class BaseApiClient : BaseApiClientRequests
    {
        /// <summary>Job wait used when the registry holds no value under the caller's timeout name.</summary>
        private const int DefaultJobTimeoutSeconds = 600;

        protected readonly HttpClient _httpClient;
        protected readonly string _baseRoute;
        protected readonly IRegistry _registry;
        protected readonly VelverenLogger _logger;

        public BaseApiClient(HttpClient httpClient, string baseRoute, IRegistry registry, ILoggerFactory loggerFactory)
        {
            _httpClient = httpClient;
            _baseRoute = baseRoute;
            _registry = registry;
            _logger = loggerFactory?.CreateInstance(GetType().Name);
        }

        /// <summary>Hands the one-parameter form of <see cref="BaseApiClientRequests"/> on to ExecuteRequest.</summary>
        protected override Task<T> SendRequest<T>(Func<string, CancellationToken, Task<HttpResponseMessage>> request, string url, CancellationToken cancellationToken)
        {
            return ExecuteRequest<T>(request, url, cancellationToken);
        }

        /// <summary>Sends the request and returns the body as <typeparamref name="T"/>; an empty body gives default.</summary>
        protected Task<T> ExecuteRequest<T>(Func<string, CancellationToken, Task<HttpResponseMessage>> request, string url, CancellationToken cancellationToken = default)
        {
            return ExecuteRequestWithResponse(request, ParseResponse<T>, url, cancellationToken);
        }

        /// <summary>Sends the request and lets <paramref name="handleResponse"/> read the answer, whatever its status.</summary>
        protected async Task<T> ExecuteRequestWithResponse<T>(
            Func<string, CancellationToken, Task<HttpResponseMessage>> request,
            Func<HttpResponseMessage, CancellationToken, Task<T>> handleResponse,
            string url,
            CancellationToken cancellationToken = default)
        {
            _logger?.LogDebug($"Config API request: {url}");
            using (var response = await request(url, cancellationToken).ConfigureAwait(false))
            {
                return await handleResponse(response, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>As <see cref="ExecuteRequest{T}"/>, but any failure is logged and gives <paramref name="defaultValue"/>.</summary>
        protected async Task<T> ExecuteRequestOrDefault<T>(
            Func<string, CancellationToken, Task<HttpResponseMessage>> request,
            string url,
            string operation,
            T defaultValue = default,
            bool logErrorOnException = false,
            CancellationToken cancellationToken = default)
        {
            try
            {
                return await ExecuteRequest<T>(request, url, cancellationToken).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                if (logErrorOnException)
                {
                    _logger?.LogException($"while {operation}", ex);
                }
                else
                {
                    _logger?.LogWarning($"Failed {operation}: {ex.Message}");
                }
                return defaultValue;
            }
        }

        /// <summary>True when the server answers with a success status; failures are logged.</summary>
        protected async Task<bool> ExecuteRequestForSuccess(
            Func<string, CancellationToken, Task<HttpResponseMessage>> request,
            string url,
            string operation,
            CancellationToken cancellationToken = default)
        {
            try
            {
                using (var response = await request(url, cancellationToken).ConfigureAwait(false))
                {
                    if (response.IsSuccessStatusCode)
                    {
                        return true;
                    }
                    var body = await ReadContentSafelyAsync(response).ConfigureAwait(false);
                    _logger?.LogWarning($"Failed {operation}: HTTP {(int)response.StatusCode} {response.ReasonPhrase}. Body: {body}");
                    return false;
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed {operation}: {ex.Message}");
                return false;
            }
        }

        /// <summary>Writes a successful answer's body to <paramref name="destinationPath"/>; false on any failure.</summary>
        protected async Task<bool> ExecuteRequestToFile(
            Func<string, CancellationToken, Task<HttpResponseMessage>> request,
            string url,
            string destinationPath,
            string operation,
            CancellationToken cancellationToken = default)
        {
            try
            {
                using (var response = await request(url, cancellationToken).ConfigureAwait(false))
                {
                    if (!response.IsSuccessStatusCode)
                    {
                        var body = await ReadContentSafelyAsync(response).ConfigureAwait(false);
                        _logger?.LogWarning($"Failed {operation}: HTTP {(int)response.StatusCode} {response.ReasonPhrase}. Body: {body}");
                        return false;
                    }
                    using (var source = await response.Content.ReadAsStreamAsync().ConfigureAwait(false))
                    using (var target = File.Create(destinationPath))
                    {
                        await source.CopyToAsync(target, 81920, cancellationToken).ConfigureAwait(false);
                    }
                    return true;
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException($"while {operation}", ex);
                return false;
            }
        }

        /// <summary>
        /// Sends a request that the server may run as a job: 202 Accepted carries the job id, which
        /// is polled until done or until the registry value <paramref name="timeoutSettingName"/>
        /// (seconds) has passed; any other answer is read as the result itself.
        /// </summary>
        protected async Task<T> ExecuteRequestWithJobPolling<T>(
            Func<string, Task<HttpResponseMessage>> request,
            string url,
            IJobsClient jobsClient,
            string timeoutSettingName,
            TimeSpan pollInterval,
            CancellationToken cancellationToken = default)
        {
            _logger?.LogDebug($"Config API job request: {url}");
            using (var response = await request(url).ConfigureAwait(false))
            {
                if (response.StatusCode != HttpStatusCode.Accepted)
                {
                    return await ParseResponse<T>(response, cancellationToken).ConfigureAwait(false);
                }

                var accepted = JsonConvert.DeserializeObject<JobAcceptedDto>(await response.Content.ReadAsStringAsync().ConfigureAwait(false));
                var timeoutValue = _registry?.GetRegistryValueOrDefault(timeoutSettingName, null);
                var timeoutSeconds = int.TryParse(timeoutValue, out var seconds) && seconds > 0 ? seconds : DefaultJobTimeoutSeconds;
                return await jobsClient.PollAsync<T>(accepted.JobId, pollInterval, TimeSpan.FromSeconds(timeoutSeconds), cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>The body as text, or an empty string when it can't be read.</summary>
        public static async Task<string> ReadContentSafelyAsync(HttpResponseMessage response)
        {
            try
            {
                return response?.Content == null ? string.Empty : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>The body of a successful answer as <typeparamref name="T"/> (default when empty); a failed status throws ConfigApiException.</summary>
        protected async Task<T> ParseResponse<T>(HttpResponseMessage response, CancellationToken cancellationToken)
        {
            var body = await ReadContentSafelyAsync(response).ConfigureAwait(false);
            if (!response.IsSuccessStatusCode)
            {
                var message = ReadServerMessage(body) ?? $"{(int)response.StatusCode} {response.ReasonPhrase}";
                _logger?.LogWarning($"Config API request {response.RequestMessage?.RequestUri} failed: HTTP {(int)response.StatusCode}. {message}");
                throw new ConfigApiException(message, (int)response.StatusCode, body, null, null);
            }
            return string.IsNullOrWhiteSpace(body) ? default : JsonConvert.DeserializeObject<T>(body);
        }

        /// <summary>The Message member of an error body (as the controllers write it), else null.</summary>
        private static string ReadServerMessage(string body)
        {
            try
            {
                return body != null && body.TrimStart().StartsWith("{")
                    ? (string)(JObject.Parse(body)["Message"] ?? JObject.Parse(body)["message"])
                    : null;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }

    /// <summary>
    /// The request form written as a one-parameter lambda (uri => ...). It stands in this base class
    /// so that a method group such as _httpClient.GetAsync binds to <see cref="BaseApiClient"/>'s
    /// form with a cancellation token.
    /// </summary>
    public abstract class BaseApiClientRequests
    {
        protected abstract Task<T> SendRequest<T>(Func<string, CancellationToken, Task<HttpResponseMessage>> request, string url, CancellationToken cancellationToken);

        protected Task<T> ExecuteRequest<T>(Func<string, Task<HttpResponseMessage>> request, string url, CancellationToken cancellationToken = default)
        {
            return SendRequest<T>((uri, ct) => request(uri), url, cancellationToken);
        }
    }
}
