using AlroRex.ConfigApi.DTOs;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Receives multi-file / other supporting content uploaded by the licensing hub.
    ///
    /// Structural mirror of <see cref="ILocalContentUploadService"/> but restricted
    /// to the additional-content root via the runtime-configurable path resolver
    /// (reads <c>contentRoot.additionalPath</c> from <c>appsettings.json</c> first,
    /// falls back to <c>RallaTix:AdditionalContentPath</c> / default
    /// <c>C:\RallaTix</c>). Only
    /// trusted callers can upload — the controller enforces the same device-certificate
    /// allow-list its sibling controllers use. Each upload carries a <c>productType</c>
    /// (one of <see cref="AdditionalContentProductType"/>) and the connector's
    /// internal <c>appId</c> from <c>dbo.appSettings</c>; the file lands under
    /// <c>{additionalRoot}\{productType}\{appId}\{fileName}</c>.
    /// </summary>
    public interface IAdditionalContentUploadService
    {
        /// <summary>
        /// The listing is scoped to a single productType and appId pair, which matches the
        /// productType\appId folder level of the storage layout.
        /// </summary>
        AdditionalContentListResponse ListFiles(string productType, string appId);
        /// <summary>
        /// requiredBytes is a long, so sizes above the int range can be checked.
        /// </summary>
        AdditionalContentSpaceResponse CheckSpace(long requiredBytes);
        AdditionalContentPathReadableResponse CheckPathReadable(string path);
        AdditionalContentFileContentResponse ReadFileContent(string path);
        AdditionalContentImageContentResponse ReadImageContent(string path);
        /// <summary>
        /// expectedSizeBytes defaults to 0. uploadedFrom and relativeSubPath are optional and
        /// default to null.
        /// </summary>
        Task<AdditionalContentUploadResponse> UploadFileAsync(
            string productType,
            string appId,
            string fileName,
            Stream content,
            string uploadedBy,
            long expectedSizeBytes = 0,
            string uploadedFrom = null,
            string relativeSubPath = null,
            CancellationToken cancellationToken = default);

        AdditionalContentInventoryResponse ListAllContent();
        /// <summary>
        /// Takes a path relative to the additional-content root and records who asked for the
        /// delete.
        /// </summary>
        AdditionalContentDeleteResponse DeleteFile(string relativePath, string deletedBy);
        /// <summary>
        /// Moves existing content to a newly configured root on behalf of the named requester.
        /// </summary>
        AdditionalContentMigrateResponse MigrateContent(string newConfiguredPath, string requestedBy);
    }
}
