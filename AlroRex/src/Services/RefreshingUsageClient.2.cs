using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using velveren.usage.common;

namespace AlroRex.Services;


/// <summary>
/// An <see cref="IUsageClient"/> that carries no state of its own beyond a cached inner client. On every
/// call it reads the current usage options and returns the <see cref="UsageClient"/> that was built for
/// those exact options, building a fresh one whenever they change.
/// </summary>
internal sealed class RefreshingUsageClient : IUsageClient
{
    private readonly Func<UsageOptions> _optionsFactory;
    private readonly IHttpClientFactory _httpClientFactory;
    private readonly ILogger<UsageClient> _logger;

    /// <remarks>
    /// Both guarded by <see cref="_gate"/>, so concurrent callers cannot observe a half-built client or
    /// build two of them.
    /// </remarks>
    private UsageClient _inner;
    private string _signature;
    private readonly object _gate = new object();

    public RefreshingUsageClient(Func<UsageOptions> optionsFactory, IHttpClientFactory httpClientFactory, ILogger<UsageClient> logger)
    {
        _optionsFactory = optionsFactory ?? throw new ArgumentNullException(nameof(optionsFactory));
        _httpClientFactory = httpClientFactory ?? throw new ArgumentNullException(nameof(httpClientFactory));
        _logger = logger;
    }

    /// <summary>
    /// The options of the client built for the options in force right now.
    /// </summary>
    public ValidatedUsageOptions Options
    {
        get { return Current().Options; }
    }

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

    /// <summary>
    /// The client for the options in force right now, replacing the cached one when they have changed.
    /// </summary>
    private IUsageClient Current()
    {
        UsageOptions options = _optionsFactory();
        string signature = string.Join("|", new object[]
        {
            options.CallerId,
            options.Version,
            options.ProductId,
            options.Endpoint,
            options.AllowInsecureTransport,
            options.EdgeApiKey != null,
        });

        lock (_gate)
        {
            if (_inner == null || !string.Equals(_signature, signature, StringComparison.Ordinal))
            {
                _inner = new UsageClient(options, _httpClientFactory, _logger);
                _signature = signature;

                // The endpoint is logged; of the edge key only its presence is.
                try
                {
                    string callerIdKind = string.Equals(options.CallerId, UsageTelemetryRegistration.UnlicensedCallerIdValue, StringComparison.Ordinal)
                        ? "unlicensed"
                        : "licensed";

                    _logger?.LogInformation("velveren.usage.common client (re)built: endpoint '{Endpoint}', productId {ProductId}, version '{Version}', caller {CallerIdKind}, insecureTransport {AllowInsecureTransport}, edgeApiKey {EdgeApiKeyPresence}.",
                        options.Endpoint,
                        options.ProductId,
                        options.Version,
                        callerIdKind,
                        options.AllowInsecureTransport,
                        options.EdgeApiKey != null ? "present" : "absent");
                }
                catch
                {
                }
            }

            return _inner;
        }
    }
}
