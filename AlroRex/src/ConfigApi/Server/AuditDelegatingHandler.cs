/*
 * Wraps every Config API request. It reuses the caller's correlation id or mints a new one, and
 * runs the inner pipeline inside an AuditCorrelation scope. It times the request and logs any that
 * take a second or more, with thread-pool figures. It then stamps the id on the response and hands
 * the request, response and id to TryRecordGenericAudit. The static path tables and predicates
 * classify requests by verb, path and status code. Host events go through a delegate that defaults
 * to the logger, and the internal constructor can supply another one.
 */
using AlroRex.Audit;
using velveren.Logger.Extensions;
using System;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http.Controllers;

namespace AlroRex.ConfigApi.Server
{
    /// <summary>
    /// Message handler on the Config API pipeline. Mints/propagates the per-request
    /// correlation id and echoes it in the X-VELVEREN-Correlation-Id response header.
    /// The correlation scope spans the inner handlers via the awaited SendAsync, so any
    /// audit/log calls they make during the request share the same id.
    /// </summary>
    public sealed partial class AuditDelegatingHandler : DelegatingHandler
    {
        public const string AuditRecordedKey = "VELVEREN_AuditRecorded";
        public const string DeniedActorKey = "VELVEREN_AuthDeniedActor";

        /// <summary>
        /// Compared after trimming trailing slashes and ignoring case, so /API/CoreSettings/
        /// matches the first entry.
        /// </summary>
        private static readonly string[] CoreSettingsWritePaths = new[]
        {
            "/api/coresettings",
            "/api/coresettings/import"
        };

        /// <summary>
        /// Matched exactly after trimming trailing slashes, like the core settings paths.
        /// </summary>
        private static readonly string[] SuccessfulInternalMutationSkipExactPaths = new[]
        {
            "/api/service/reloadsettings",
            "/api/uisession/acquire"
        };

        /// <summary>
        /// Matched with StartsWith against the untrimmed path, so /api/uisession/renew/abc matches
        /// while /api/uisession/renew without the slash matches neither list.
        /// </summary>
        private static readonly string[] SuccessfulInternalMutationSkipPathPrefixes = new[]
        {
            "/api/uisession/renew/",
            "/api/uisession/release/"
        };

        private readonly IAuditService _auditService;
        private readonly velveren.Logger.VelverenLogger _logger;
        /// <summary>
        /// Defaults to WriteHostEvent, which does nothing when no logger exists.
        /// </summary>
        private readonly Action<string, EventLogEntryType, Microsoft.Extensions.Logging.EventId> _writeHostEvent;

        /// <summary>
        /// Requests taking this many milliseconds or more are logged as slow, so 1000 ms is logged
        /// but 999 ms is not.
        /// </summary>
        private const int SlowRequestThresholdMs = 1000;

        public AuditDelegatingHandler(IAuditService auditService)
            : this(auditService, null, null)
        {
        }

        public AuditDelegatingHandler(IAuditService auditService, AlroRex.Factories.ILoggerFactory loggerFactory)
            : this(auditService, loggerFactory, null)
        {
        }

        /// <summary>
        /// With a null logger factory no logger is created, so perf timing, slow-request logging
        /// and the default host event writing are all skipped.
        /// </summary>
        internal AuditDelegatingHandler(IAuditService auditService, AlroRex.Factories.ILoggerFactory loggerFactory,
            Action<string, EventLogEntryType, Microsoft.Extensions.Logging.EventId> writeHostEvent)
        {
            _auditService = auditService;
            _logger = loggerFactory != null ? loggerFactory.CreateInstance("AuditDelegatingHandler") : null;
            _writeHostEvent = writeHostEvent ?? WriteHostEvent;
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            var correlationId = ExtractCorrelationId(request);
            // Null when there is no logger, and the null-conditional reads below then pass an
            // elapsed time of 0, which stays below the threshold.
            velveren.Logger.VelverenPerfTimerLogger perfTimer = (_logger == null) ? null : _logger.StartPerfTimer("[ConfigApiPerf] request");

            using (AuditCorrelation.BeginScope(correlationId))
            {
                HttpResponseMessage response = null;
                try
                {
                    response = await base.SendAsync(request, cancellationToken).ConfigureAwait(false);
                    return response;
                }
                finally
                {
                    perfTimer?.Dispose();
                    // Runs even when the inner pipeline throws, in which case response is null and
                    // the log shows (no response).
                    LogSlowRequest(request, response, (long)(perfTimer?.Elapsed.TotalMilliseconds ?? 0));

                    // A correlation header already set by an inner handler is kept, and only a
                    // missing header gets this request's id.
                    if (response != null && !response.Headers.Contains(AuditCorrelation.HeaderName))
                    {
                        response.Headers.TryAddWithoutValidation(AuditCorrelation.HeaderName, correlationId);
                    }

                    // Called last, so it sees the final response, including the correlation
                    // header, or null after an exception.
                    TryRecordGenericAudit(request, response, correlationId);
                }
            }
        }

        private void LogSlowRequest(HttpRequestMessage request, HttpResponseMessage response, long elapsedMs)
        {
            try
            {
                // Checked first so the thread-pool and process queries only run for slow requests
                // when a logger exists.
                if (elapsedMs < SlowRequestThresholdMs || _logger == null)
                {
                    return;
                }

                var method = request?.Method?.Method ?? "(unknown)";
                var path = request?.RequestUri?.AbsolutePath ?? "(unknown)";
                var status = response != null ? ((int)response.StatusCode).ToString() : "(no response)";
                _logger.LogWarning($"[ConfigApiPerf] Slow request: {method} {path} -> {status} took {elapsedMs} ms. {BuildThreadPoolDiagnostics()}");
            }
            catch
            {
                // Best-effort performance diagnostics must never fail the request pipeline.
            }
        }

        private static string BuildThreadPoolDiagnostics()
        {
            try
            {
                System.Threading.ThreadPool.GetAvailableThreads(out int availableWorkerThreads, out int availableCompletionThreads);
                System.Threading.ThreadPool.GetMaxThreads(out int maxWorkerThreads, out int maxCompletionThreads);
                // Busy counts are max minus available: with 32767 max and 32760 available, 7
                // worker threads are busy.
                int busyWorkerThreads = maxWorkerThreads - availableWorkerThreads;
                int busyCompletionThreads = maxCompletionThreads - availableCompletionThreads;
                int osThreadCount;
                // The Process object is disposed as soon as its thread count has been read.
                using (var currentProcess = Process.GetCurrentProcess())
                {
                    osThreadCount = currentProcess.Threads.Count;
                }
                return $"ThreadPool worker busy {busyWorkerThreads}/{maxWorkerThreads}, IOCP busy {busyCompletionThreads}/{maxCompletionThreads}; process OS threads {osThreadCount}.";
            }
            catch
            {
                return "ThreadPool diagnostics unavailable.";
            }
        }

        private static string ExtractCorrelationId(HttpRequestMessage request)
        {
            // Takes the first non-blank value of the correlation header; an absent header or
            // all-blank values fall through to a fresh id.
            if (request != null && request.Headers.TryGetValues(AuditCorrelation.HeaderName, out var values))
            {
                foreach (var value in values)
                {
                    if (!string.IsNullOrWhiteSpace(value))
                    {
                        return value;
                    }
                }
            }
            return AuditCorrelation.NewId();
        }

        private static IPrincipal ResolvePrincipal(HttpRequestMessage request)
        {
            IPrincipal principal = null;
            // Prefers the principal on the Web API request context and falls back to the thread
            // principal when the context is missing or holds none.
            if (request != null && request.Properties.TryGetValue("MS_RequestContext", out var boxed))
            {
                principal = (boxed as HttpRequestContext)?.Principal;
            }
            return principal ?? System.Threading.Thread.CurrentPrincipal;
        }

        private static bool IsMutating(HttpMethod method)
        {
            // PATCH is matched by its method name, ignoring case.
            return method == HttpMethod.Post
                || method == HttpMethod.Put
                || method == HttpMethod.Delete
                || string.Equals(method.Method, "PATCH", StringComparison.OrdinalIgnoreCase);
        }

        private static bool IsCoreSettingsWrite(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return false;
            }

            var normalizedPath = path.TrimEnd('/');
            foreach (var corePath in CoreSettingsWritePaths)
            {
                if (string.Equals(normalizedPath, corePath, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        private static bool IsSuccessfulInternalMutationSkipped(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return false;
            }

            var normalizedPath = path.TrimEnd('/');
            foreach (var exactPath in SuccessfulInternalMutationSkipExactPaths)
            {
                if (string.Equals(normalizedPath, exactPath, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }

            foreach (var prefix in SuccessfulInternalMutationSkipPathPrefixes)
            {
                if (path.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }

            return false;
        }

        private static bool IsAuthorizationFailure(HttpResponseMessage response)
        {
            // Both 401 and 403 count, and a null response counts as neither.
            return response != null &&
                (response.StatusCode == HttpStatusCode.Unauthorized || response.StatusCode == HttpStatusCode.Forbidden);
        }

        private static bool IsNegotiateChallengeLeg(HttpRequestMessage request, HttpResponseMessage response, bool isAuthenticated)
        {
            // True only for an unauthenticated request sent without an Authorization header that
            // received a 401.
            return !isAuthenticated && request?.Headers?.Authorization == null && response != null &&
                response.StatusCode == HttpStatusCode.Unauthorized;
        }

        private void WriteHostEvent(string message, EventLogEntryType entryType, Microsoft.Extensions.Logging.EventId eventId)
        {
            var logger = _logger;
            if (logger == null)
            {
                return;
            }

            logger.LogEvent(message, entryType, eventId);
        }
    }
}
