/*
 * Polls and cancels server-side jobs under the "api/jobs" route. PollAsync issues a GET for the
 * job in a loop. HandlePollResponse turns each response into either a retry signal or a finished
 * result, and throws on error statuses or error payloads. The loop stops when a result arrives,
 * the timeout runs out, or the token is cancelled. CancelAsync sends a DELETE. Both paths use
 * ExtractErrorMessage to pull a readable message out of an error body.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Exceptions;
using AlroRex.Factories;
using TallaLin.Interfaces;
using velveren.Logger.Extensions;
using System;
using System.Diagnostics;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    public class JobsClient : BaseApiClient, IJobsClient
    {
        public JobsClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/jobs", registry, loggerFactory)
        {
        }
        
        /// <summary>
        /// Same as the overload below, but it can't be cancelled and stops only on a result, an
        /// error or the timeout.
        /// </summary>
        public Task<T> PollAsync<T>(Guid jobId, TimeSpan pollInterval, TimeSpan timeout)
        {
            return PollAsync<T>(jobId, pollInterval, timeout, CancellationToken.None);
        }

        public async Task<T> PollAsync<T>(Guid jobId, TimeSpan pollInterval, TimeSpan timeout, CancellationToken cancellationToken)
        {
            // The stopwatch measures the whole polling session, so the timeout covers the requests
            // and the delays together.
            var sw = Stopwatch.StartNew();
            var jobUrl = $"{_baseRoute}/{jobId}";

            // The timeout is only checked before each request, so the total time can go over it by
            // one request and one delay. With a 10 s timeout and a 3 s interval, polls go out at
            // about 0, 3, 6 and 9 s, and at 12 s the loop ends and throws. A zero or negative
            // timeout throws without making any request.
            while (sw.Elapsed < timeout)
            {
                cancellationToken.ThrowIfCancellationRequested();

                // The response handler passes jobId but not the token, so HandlePollResponse reads
                // the body without cancellation.
                var outcome = await ExecuteRequestWithResponse<PollOutcome<T>>(
                    (uri, ct) => _httpClient.GetAsync(uri, ct),
                    async (resp, ct) => await HandlePollResponse<T>(resp, jobId),
                    jobUrl,
                    cancellationToken).ConfigureAwait(false);

                // A Completed outcome returns even when its result is the default of T. Only an
                // explicit Retry keeps the loop going.
                if (!outcome.ShouldRetry)
                    return outcome.Result;

                // wait before the next poll
                await Task.Delay(pollInterval, cancellationToken).ConfigureAwait(false);
            }

            throw new TimeoutException($"Job {jobId} did not complete within the specified timeout {timeout}");
        }

        /// <summary>
        /// Private nested class to signal whether the polling loop should retry or return a completed result.
        /// </summary>
        private class PollOutcome<T>
        {
            /// <summary>
            /// A Retry outcome leaves Result at its default, and a Completed outcome leaves
            /// ShouldRetry false, so a single flag decides what happens.
            /// </summary>
            public bool ShouldRetry { get; private set; }
            public T Result { get; private set; }

            public static PollOutcome<T> Retry() => new PollOutcome<T> { ShouldRetry = true };
            public static PollOutcome<T> Completed(T result) => new PollOutcome<T> { Result = result };
        }

        /// <summary>
        /// Private nested method to handle the HTTP response when polling for job status.
        /// </summary>
        private async Task<PollOutcome<T>> HandlePollResponse<T>(HttpResponseMessage resp, Guid jobId)
        {
            // job still running/pending
            if (resp.StatusCode == HttpStatusCode.Accepted)
            {
                // A 202 Accepted response means the job is still running and has no body worth
                // reading.
                return PollOutcome<T>.Retry();
            }

            // job completed successfully
            if (resp.StatusCode == HttpStatusCode.OK)
            {
                var content = await resp.Content.ReadAsStringAsync().ConfigureAwait(false);
                try
                {
                    // the API wraps the job result in an ApiResponse envelope:
                    // { "error": { "code", "message", "details" } } on failure, or
                    // { "result": <payload> }                       on success.
                    var trimmed = content.TrimStart();
                    // Only a body that starts with an object can be the envelope. Other JSON, such
                    // as 42 or "done", goes straight to the fallback below.
                    if (trimmed.StartsWith("{"))
                    {
                        var env = Newtonsoft.Json.Linq.JObject.Parse(content);

                        // Both camel-case and Pascal-case property names are accepted, and an
                        // error property takes priority over a result.
                        var errorToken = env.SelectToken("error") ?? env.SelectToken("Error");

                        if (errorToken != null)
                        {
                            // An error given as a string becomes the message as it is. An object
                            // is written as compact JSON text.
                            var errMsg = errorToken.Type == Newtonsoft.Json.Linq.JTokenType.String
                                ? (string)errorToken
                                : errorToken.ToString(Newtonsoft.Json.Formatting.None);
                            _logger.LogWarning($"Job {jobId} returned error payload: {errMsg}");
                            throw new InvalidOperationException(errMsg);
                        }

                        var resultToken = env.SelectToken("result") ?? env.SelectToken("Result");

                        // An object with neither error nor result falls through and is
                        // deserialized whole as T.
                        if (resultToken != null)
                        {
                            return PollOutcome<T>.Completed(resultToken.ToObject<T>());
                        }
                    }

                    // fallback: try to deserialize the whole body as T
                    return PollOutcome<T>.Completed(Newtonsoft.Json.JsonConvert.DeserializeObject<T>(content));
                }
                catch (InvalidOperationException)
                {
                    // The error-payload exception thrown above is passed on unchanged, so the
                    // generic catch below doesn't wrap it.
                    throw; 
                }
                catch (ConfigApiException)
                {
                    throw;
                }
                catch (Exception ex)
                {
                    // Parsing or conversion failures are logged with the job id and wrapped, with
                    // the cause kept as the inner exception.
                    _logger.LogException($"while deserializing job {jobId} result", ex);
                    throw new InvalidOperationException("Failed to deserialize job result. Please review the log for more details.", ex);
                }
            }

            // 404 is thrown with a fixed message and no body, unlike the other failure statuses
            // below.
            if (resp.StatusCode == HttpStatusCode.NotFound)
            {
                // job not found -> throw typed exception
                throw new ConfigApiException("Job not found", 404);
            }

            // For any other status (including 5xx server errors), throw a typed exception
            // that includes status code and response body so callers can inspect details.
            var errorBody = await ReadContentSafelyAsync(resp).ConfigureAwait(false);

            // 500 and above are worded as a server error, and any other unexpected status as a
            // failure. Both messages include the body for the log.
            var msg = resp.StatusCode >= HttpStatusCode.InternalServerError
                ? $"Job {jobId} server error {(int)resp.StatusCode} {resp.ReasonPhrase}. Body: {errorBody}"
                : $"Job {jobId} failed with status {(int)resp.StatusCode} {resp.ReasonPhrase}. Body: {errorBody}";

            _logger.LogWarning(msg);

            // The thrown message prefers the server's error text. Without it, a 503 gives "503
            // Service Unavailable".
            var errMessage = ExtractErrorMessage(errorBody) ?? $"{(int)resp.StatusCode} {resp.ReasonPhrase}";
            throw new ConfigApiException(
                errMessage,
                (int)resp.StatusCode,
                errorBody);
        }

        public async Task CancelAsync(Guid jobId)
        {
            await ExecuteRequestWithResponse<object>(
                (uri, ct) => _httpClient.DeleteAsync(uri, ct),
                async (resp, _) =>
                {
                    // A 404 counts as success, so cancelling a job that is already gone doesn't
                    // throw.
                    if (!resp.IsSuccessStatusCode && resp.StatusCode != HttpStatusCode.NotFound)
                    {
                        var raw = await ReadContentSafelyAsync(resp).ConfigureAwait(false);
                        _logger.LogWarning($"Failed to cancel job {jobId}: {(int)resp.StatusCode} {resp.ReasonPhrase}. Body: {raw}");
                        var errorMessage = ExtractErrorMessage(raw) ?? $"Failed to cancel job: {resp.ReasonPhrase}";
                        throw new ConfigApiException(errorMessage, (int)resp.StatusCode, raw);
                    }
                    // The DELETE has no result to return, so the handler gives null as its object
                    // result.
                    return null;
                },
                $"{_baseRoute}/{jobId}").ConfigureAwait(false);
        }
        
        /// <summary>
        /// Returns the error member of a JSON object body as text, or null for an empty body, a
        /// non-object body, a body with no error member, or any parse failure, because the catch
        /// swallows exceptions.
        /// </summary>
        private string ExtractErrorMessage(string content)
        {
            if (string.IsNullOrEmpty(content)) return null;
            try
            {
                if (content.TrimStart().StartsWith("{"))
                {
                    dynamic json = Newtonsoft.Json.JsonConvert.DeserializeObject(content);
                    // For an object-valued error, ToString gives its JSON text, not a single
                    // message field.
                    if (json?.error != null) return (string)json.error.ToString();
                }
            }
            catch { }
            return null;
        }
    }
}
