/*
 * Layered cloud service contracts. The base clears tokens, takes cloud config updates and sets the
 * base URI. Both generic variants extend it and add connection checks and token refresh, with
 * constrained client and token provider types.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

public interface IVelverenCloudService<TClient, TTokenProvider>
    : IVelverenCloudService
    where TClient : IApiClient
    where TTokenProvider : IVelverenTokenProvider
{
    Task<bool> IsConnected(System.Threading.CancellationToken cancellationToken);
    Task RefreshToken(System.Threading.CancellationToken cancellationToken);
}

/// <summary>
/// TParam ties the token provider type IVelverenTokenProvider&lt;TParam&gt; to the extra argument
/// that IsConnected and RefreshToken receive.
/// </summary>
public interface IVelverenCloudService<TClient, TTokenProvider, TParam>
    : IVelverenCloudService
    where TClient : IApiClient
    where TTokenProvider : IVelverenTokenProvider<TParam>
{
    Task<bool> IsConnected(System.Threading.CancellationToken cancellationToken, TParam param);
    Task RefreshToken(System.Threading.CancellationToken cancellationToken, TParam param);
}

public interface IVelverenCloudService
{
    void ClearToken();
    void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto);
    void SetBaseUri(string baseUrl);
}
