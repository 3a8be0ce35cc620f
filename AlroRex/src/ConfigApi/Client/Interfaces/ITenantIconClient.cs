/*
 * Uploads an icon file for a tenant id. Reads the icon bytes or deletes the icon by relative path.
 */
using AlroRex.ConfigApi.DTOs;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

public interface ITenantIconClient
{
    Task<TenantIconUploadResponse> UploadIconAsync(string filePath, string tenantId, CancellationToken cancellationToken = default);
    Task<byte[]> GetIconContentAsync(string relativePath, CancellationToken cancellationToken = default);
    Task<TenantIconDeleteResponse> DeleteIconAsync(string relativePath, CancellationToken cancellationToken = default);
}
