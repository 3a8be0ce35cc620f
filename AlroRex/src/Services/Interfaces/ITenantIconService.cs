using AlroRex.ConfigApi.DTOs;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Paths are relative to the tenant icons folder. An expected size of 0 means the size is not
/// checked against a declared value.
/// </summary>
public interface ITenantIconService
{
    /// <summary>
    /// Validates an incoming tenant icon upload, persists the image bytes below the
    /// tenant icons folder, and returns the path relative to that folder.
    /// </summary>
    Task<TenantIconUploadResponse> UploadIconAsync(
        string tenantId,
        string fileName,
        Stream content,
        long expectedSizeBytes = 0,
        CancellationToken cancellationToken = default);

    /// <summary>
    /// Loads the icon file at the resolved relativePath and returns its
    /// base64-encoded bytes plus mime type.
    /// </summary>
    TenantIconImageContentResponse ReadIconContent(string relativePath);

    /// <summary>
    /// Deletes the icon file at the resolved relativePath.
    /// </summary>
    TenantIconDeleteResponse DeleteIcon(string relativePath);
}
