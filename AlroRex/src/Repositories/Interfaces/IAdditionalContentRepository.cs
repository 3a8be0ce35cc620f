/*
 * Declares storage for extra files grouped by product type and application id. It resolves the
 * root and per-product folders, lists files per product or in full, saves uploaded streams
 * asynchronously, deletes by relative path, copies everything to another root, and reports disk
 * space.
 */
using AlroRex.ConfigApi.DTOs;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface IAdditionalContentRepository
    {
        string GetRepositoryPath();

        string ResolveRoot(string configuredPath);

        string GetProductFolderPath(string productType, string appId);

        IReadOnlyList<AdditionalContentFileInfo> ListFiles(string productType, string appId);

        AdditionalContentInventoryResponse ListAllContent();

        IReadOnlyList<AdditionalContentFileMove> CopyContentTo(string destinationRoot);

        void GetDiskSpace(out long totalBytes, out long availableBytes);

        /// <summary>
        /// Only productType, appId, fileName and content are required; the size defaults to 0, the
        /// three text arguments default to null, and the token defaults to none.
        /// </summary>
        Task<AdditionalContentFileInfo> SaveFileAsync(
            string productType,
            string appId,
            string fileName,
            Stream content,
            long expectedSizeBytes = 0,
            string uploadedBy = null,
            string uploadedFrom = null,
            string relativeSubPath = null,
            CancellationToken cancellationToken = default);

        bool DeleteFile(string relativePath);
    }
}
