using AlroRex.ConfigApi.DTOs;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

/// <summary>
/// Reads the Graph permissions granted to the configured client.
/// </summary>
public interface IPermissionsClient
{
    /// <summary>
    /// Queries Microsoft Graph permissions for the currently configured Entra client.
    /// </summary>
    /// <param name="cancellationToken">Cancellation token for the request.</param>
    /// <returns>Permission evaluation results.</returns>
    Task<PermissionsResponse> GetPermissionsAsync(CancellationToken cancellationToken = default);
}
