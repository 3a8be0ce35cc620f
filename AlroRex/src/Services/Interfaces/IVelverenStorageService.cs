using AlroRex.Cloud.Api.Storage;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System;
using System.Drawing;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Cloud client for install metadata and icon downloads. The update id and revision id together
/// select one update revision.
/// </summary>
public interface IVelverenStorageService : IVelverenCloudService<IApiClient, IVelverenTokenProvider>, IVelverenCloudService
{
    /// <summary>
    /// Gets the installation details for a specified update revision.
    /// </summary>
    /// <param name="updateId">The update ID.</param>
    /// <param name="revisionId">The revision ID.</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<InstallUpdateInfo> GetInstallUpdateInfoForRevisionAsync(Guid updateId, int revisionId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Downloads an icon by its filename.
    /// </summary>
    /// <param name="fileName">The filename of the icon.</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<FileResponse> GetIconAsync(string fileName, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Returns the custom icon decoded as a bitmap; the caller must dispose it.
    /// </summary>
    Task<Bitmap> DownloadCustomAppIcon(string iconName, System.Threading.CancellationToken cancellationToken);
}
