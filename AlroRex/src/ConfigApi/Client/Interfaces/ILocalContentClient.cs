/*
 * Handles local content storage. A caller can check space for a byte count and match a name and
 * digest before uploading from a file path. The upload response returns a relative path, and
 * DeleteFileAsync takes a relative path.
 */
using AlroRex.ConfigApi.DTOs;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

public interface ILocalContentClient
{
    Task<LocalContentListResponse> GetFilesAsync(CancellationToken cancellationToken = default);
    Task<LocalContentSpaceResponse> CheckSpaceAsync(long requiredBytes, CancellationToken cancellationToken = default);
    Task<LocalContentMatchResponse> MatchFileAsync(string fileName, string digest, CancellationToken cancellationToken = default);
    Task<LocalContentUploadResponse> UploadFileAsync(string filePath, bool storeInSubfolder = false, CancellationToken cancellationToken = default);
    Task<LocalContentDeleteResponse> DeleteFileAsync(string relativePath, CancellationToken cancellationToken = default);
}
