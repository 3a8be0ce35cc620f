using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace velveren.usage.common
{
    /// <summary>
    /// SDK for sending telemetry to the VELVEREN telemetry service.
    /// </summary>
    public interface IUsageClient
    {
        /// <summary>The configuration this client sends with. Useful for logging at application startup.</summary>
        ValidatedUsageOptions Options { get; }

        /// <summary>Sends a telemetry event.</summary>
        Task<UsageResult> SendAsync<T>( T data, CancellationToken cancellationToken = default );

        /// <summary>Sends a telemetry event through the given <see cref="HttpClient"/>.</summary>
        Task<UsageResult> SendAsync<T>( T data, HttpClient httpClient, CancellationToken cancellationToken = default );

        /// <summary>Like <see cref="SendAsync{T}(T, CancellationToken)"/> but reports success as a bool.</summary>
        Task<bool> TrySendAsync<T>( T data, CancellationToken cancellationToken = default );
    }
}
