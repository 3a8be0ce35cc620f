/*
 * Declares the asynchronous operations on additional content: listing files for a product type and
 * app, checking free space and path readability, reading text or image content, taking an
 * inventory, and uploading, deleting or migrating files. Every method accepts a cancellation token
 * that defaults to none.
 */
using AlroRex.ConfigApi.DTOs;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces
{
    public interface IAdditionalContentClient
    {
        Task<AdditionalContentListResponse> GetFilesAsync(string productType, string appId, CancellationToken cancellationToken = default);

        Task<AdditionalContentSpaceResponse> CheckSpaceAsync(long requiredBytes, CancellationToken cancellationToken = default);

        Task<AdditionalContentPathReadableResponse> CheckPathReadableAsync(string path, CancellationToken cancellationToken = default);

        Task<AdditionalContentFileContentResponse> GetFileContentAsync(string path, CancellationToken cancellationToken = default);

        /// <summary>
        /// Unlike the other reads, this returns raw bytes rather than a response object.
        /// </summary>
        Task<byte[]> GetImageContentAsync(string path, CancellationToken cancellationToken = default);

        Task<AdditionalContentInventoryResponse> GetInventoryAsync(CancellationToken cancellationToken = default);

        /// <summary>
        /// relativeSubPath is optional and null when omitted; productType and appId are the same
        /// pair GetFilesAsync takes.
        /// </summary>
        Task<AdditionalContentUploadResponse> UploadFileAsync(string filePath, string productType, string appId, string relativeSubPath = null, CancellationToken cancellationToken = default);

        Task<AdditionalContentDeleteResponse> DeleteFileAsync(string relativePath, CancellationToken cancellationToken = default);

        Task<AdditionalContentMigrateResponse> MigrateAsync(string newConfiguredPath, CancellationToken cancellationToken = default);
    }
}
