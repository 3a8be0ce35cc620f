/*
 * Base classes that hold a cached bearer token and turn whatever a subclass's GetTokenAsync
 * returns into a "Bearer" authorization header; the generic variant passes an extra argument
 * through to that lookup. Subclasses own refreshing the token field, and ClearToken resets it to
 * empty.
 */
using AlroRex.Providers.Interfaces;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Providers;

public abstract class VelverenTokenProvider : IVelverenTokenProvider
{
    protected string _token;
    public abstract Task<string> GetTokenAsync(CancellationToken cancellationToken);

    public virtual async Task<AuthenticationHeaderValue> GetTokenHeaderAsync(CancellationToken cancellationToken)
    {
        var token = await GetTokenAsync(cancellationToken).ConfigureAwait(false);
        // An empty or null token still yields a header with scheme Bearer; no check is made here.
        return new AuthenticationHeaderValue("Bearer", token);
    }

    // Clears the token.Should be called when a connection is removed.
    public void ClearToken() => _token = string.Empty;
}

public abstract class VelverenTokenProvider<T> : IVelverenTokenProvider<T>
{
    protected string _token;
    public abstract Task<string> GetTokenAsync(CancellationToken cancellationToken, T param);

    public virtual async Task<AuthenticationHeaderValue> GetTokenHeaderAsync(CancellationToken cancellationToken, T param)
    {
        var token = await GetTokenAsync(cancellationToken, param).ConfigureAwait(false);
        return new AuthenticationHeaderValue("Bearer", token);
    }

    // Clears the token.Should be called when a connection is removed.
    public void ClearToken() => _token = string.Empty;
}
