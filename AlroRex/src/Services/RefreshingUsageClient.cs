/*
 * Wraps a usage client so that each call first rebuilds options from the supplied factory. It
 * compares a pipe-joined signature of selected option fields against the last one seen, and
 * replaces the inner UsageClient only when that signature changes. Options, both SendAsync
 * overloads and TrySendAsync all go through Current(), so each call sees current settings without
 * a restart. The inner client and its signature are shared state guarded by one lock.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using velveren.usage.common;

namespace AlroRex.Services
{
    /// <summary>
    /// Composition-root wrapper that recomputes <see cref="UsageOptions"/> per send and forwards to an inner
    /// <see cref="UsageClient"/>. Picks up license / version / endpoint edits without a restart.
    /// </summary>
    internal sealed class RefreshingUsageClient : IUsageClient
    {
        /// <summary>
        /// Invoked on every call; its result decides whether the inner client is rebuilt.
        /// </summary>
        private readonly Func<UsageOptions> _optionsFactory;
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly ILogger<UsageClient> _logger;
        private readonly object _gate = new object();
        /// <summary>
        /// Changes together with _signature under _gate; null forces the first build.
        /// </summary>
        private UsageClient _inner;
        private string _signature;

        public RefreshingUsageClient(Func<UsageOptions> optionsFactory, IHttpClientFactory httpClientFactory, ILogger<UsageClient> logger)
        {
            _optionsFactory = optionsFactory ?? throw new ArgumentNullException(nameof(optionsFactory));
            _httpClientFactory = httpClientFactory ?? throw new ArgumentNullException(nameof(httpClientFactory));
            // May be null, so the log call below uses the null-conditional operator.
            _logger = logger;
        }

        public ValidatedUsageOptions Options => Current().Options;

        public Task<UsageResult> SendAsync<T>(T data, CancellationToken cancellationToken)
        {
            return Current().SendAsync(data, cancellationToken);
        }

        public Task<UsageResult> SendAsync<T>(T data, HttpClient httpClient, CancellationToken cancellationToken)
        {
            return Current().SendAsync(data, httpClient, cancellationToken);
        }

        public Task<bool> TrySendAsync<T>(T data, CancellationToken cancellationToken)
        {
            return Current().TrySendAsync(data, cancellationToken);
        }

        private IUsageClient Current()
        {
            // The factory runs outside the lock, so concurrent callers may each build options; the
            // lock decides which one replaces the client.
            var newOptions = _optionsFactory();
            // Only the presence of the edge key enters the signature, so a new key value with
            // presence unchanged keeps the existing client.
            var newSignature = string.Join("|",
                newOptions.CallerId,
                newOptions.Version,
                newOptions.ProductId,
                newOptions.Endpoint,
                newOptions.AllowInsecureTransport,
                (newOptions.EdgeApiKey != null));

            lock (_gate)
            {
                // Ordinal comparison: a first call or any differing signature field builds a fresh
                // client; otherwise the cached one is reused.
                if (_inner == null || !string.Equals(_signature, newSignature, StringComparison.Ordinal))
                {
                    _inner = new UsageClient(newOptions, _httpClientFactory, _logger);
                    _signature = newSignature;

                    try
                    {
                        // Only the caller kind is logged, never the license key itself.
                        var kind = string.Equals(newOptions.CallerId, UsageTelemetryRegistration.UnlicensedCallerIdValue, StringComparison.Ordinal)
                            ? "unlicensed"
                            : "licensed";
                        _logger?.LogInformation(
                            "velveren.usage.common client (re)built: endpoint '{Endpoint}', productId {ProductId}, version '{Version}', caller {CallerIdKind}, insecureTransport {AllowInsecureTransport}, edgeApiKey {EdgeApiKeyPresence}.",
                            newOptions.Endpoint,
                            newOptions.ProductId,
                            newOptions.Version,
                            kind,
                            newOptions.AllowInsecureTransport,
                            newOptions.EdgeApiKey == null ? "absent" : "present");
                    }
                    catch
                    {
                        // Never let observability affect dispatch.
                    }
                }

                // Returned inside the lock so the caller gets the client matching the signature
                // just checked.
                return _inner;
            }
        }
    }
}
