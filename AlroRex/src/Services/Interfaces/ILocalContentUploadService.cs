using AlroRex.ConfigApi.DTOs;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Receives Intune-install packages uploaded by the licensing hub.
    /// Unlike <see cref="ICatalogContentUploadService"/>, paths are caller-provided
    /// (the deploy catalog's <c>localFiles.location.path</c>) but must fall inside
    /// a root registered in the core settings' configured network share - a
    /// disk-filling / scheduled-task-dropping primitive is not acceptable for an endpoint
    /// that's intentionally reachable from outside the local host.
    /// Only trusted callers can upload - the controller enforces the same
    /// device-certificate allow-list its sibling controllers use.
    /// </summary>
    public interface ILocalContentUploadService
    {
        /// <summary>
        /// Lists the files under the registered roots.
        /// </summary>
        LocalContentListResponse ListFiles();
        /// <summary>
        /// requiredBytes is a long, so sizes above the int range can be checked.
        /// </summary>
        LocalContentSpaceResponse CheckSpace(long requiredBytes);
        /// <summary>
        /// Matches an existing file by its name together with a digest.
        /// </summary>
        LocalContentMatchResponse MatchFile(string fileName, string digest);
        /// <summary>
        /// expectedSizeBytes defaults to 0. storeInNewSubfolder defaults to false, which writes
        /// without creating a new subfolder.
        /// </summary>
        Task<LocalContentUploadResponse> UploadFileAsync(
            string fileName,
            Stream content,
            string uploadedBy,
            long expectedSizeBytes = 0,
            bool storeInNewSubfolder = false,
            CancellationToken cancellationToken = default);
        /// <summary>
        /// Takes a relative path and records who asked for the delete.
        /// </summary>
        LocalContentDeleteResponse DeleteFile(string relativePath, string deletedBy);
    }
}
