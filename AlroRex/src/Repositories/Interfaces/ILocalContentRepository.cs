/*
 * Declares operations on a local content store: listing and finding files, reporting disk space
 * through out parameters, saving a stream asynchronously, and deleting by relative path.
 */
using AlroRex.ConfigApi.DTOs;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface ILocalContentRepository
    {
        string GetRepositoryPath();
        IReadOnlyList<LocalContentFileInfo> ListFiles();
        IReadOnlyList<LocalContentFileInfo> FindByName(string fileName);
        void GetDiskSpace(out long totalBytes, out long availableBytes);
        /// <summary>
        /// expectedSizeBytes defaults to 0 and storeInNewSubfolder to false, so a minimal call
        /// passes only the name and the stream.
        /// </summary>
        Task<LocalContentFileInfo> SaveFileAsync(string fileName, Stream content, long expectedSizeBytes = 0, bool storeInNewSubfolder = false, CancellationToken cancellationToken = default);
        bool DeleteFile(string relativePath);
    }
}
