using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Providers;

/// <summary>
/// No-operation token provider that returns null
/// </summary>
public class NoOpTokenProvider : VelverenTokenProvider
{
    /// <summary>
    /// Gets token header authentication (returns null)
    /// </summary>
    /// <param name="cancellationToken">Cancellation token</param>
    /// <returns>Null authentication header</returns>
    public override Task<AuthenticationHeaderValue?> GetTokenHeaderAsync(System.Threading.CancellationToken cancellationToken)
    {
        // Always returns null, so callers send requests without an Authorization header.
        return Task.FromResult<AuthenticationHeaderValue?>(null);
    }

    public override Task<string?> GetTokenAsync(CancellationToken cancellationToken)
    {
        // Always null, whatever the cancellation state.
        return Task.FromResult<string?>(null);
    }
}
