using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// Default <see cref="IAdditionalContentUploadService"/>. Delegates the actual file I/O to
    /// <see cref="IAdditionalContentRepository"/> and returns the for-the-record status to the API.
    /// </summary>
    public class AdditionalContentUploadService : IAdditionalContentUploadService
    {
        private readonly IAdditionalContentRepository _repository;
        private readonly VelverenLogger _logger;

        /// <summary>Maximum number of bytes the <see cref="ReadFileContent"/> call returns.</summary>
        private const int _maxReadableContentBytes = 1024 * 1024;

        /// <summary>Maximum number of bytes the <see cref="ReadImageContent"/> call returns.</summary>
        private const int _maxImageContentBytes = 10 * 1024 * 1024;

        /// <summary>
        /// Initializes a new instance of the <see cref="AdditionalContentUploadService"/> class.
        /// </summary>
        /// <param name="repository">The repository that owns the on-disk folder.</param>
        /// <param name="loggerFactory">The logger factory. May be null.</param>
        public AdditionalContentUploadService(
            IAdditionalContentRepository repository,
            ILoggerFactory loggerFactory = null)
		{
            // Only the repository is required, because every operation goes through it.
            _repository = repository ?? throw new ArgumentNullException(nameof(repository));
			// The logger may be null, and every log call uses the null-conditional operator, so
			// the service works without logging.
			_logger = loggerFactory?.CreateInstance("AdditionalContentUploadService");
		}

        /// <summary>
        /// Enumerates the additional content files on disk for a single product so the Maintenance
        /// page can show and manage them.
        /// </summary>
        /// <param name="productType">The product type folder.</param>
        /// <param name="appId">The catalogue app id folder.</param>
        /// <returns>The response DTO.</returns>
        public AdditionalContentListResponse ListFiles(string productType, string appId)
        {
            var repositoryPath = this._repository.GetRepositoryPath();
            var files = this._repository.ListFiles(productType, appId);
            this._repository.GetDiskSpace(out var total, out var available);

            // The message counts the files and gives free and total bytes exactly as the
            // repository reports them.
            this._logger?.LogDebug($"Additional content folder for [{productType}\\{appId}] contains {files.Count} file(s); {available} bytes free of {total} bytes total.");

            return new AdditionalContentListResponse
            {
                RepositoryPath = repositoryPath,
                TotalBytes = total,
                AvailableBytes = available,
                Files = new System.Collections.Generic.List<AdditionalContentFileInfo>(files)
            };
        }

        /// <summary>
        /// Reports the available space across the additional content repository and whether
        /// <paramref name="requiredBytes"/> would fit. Used by the UI before a multi-GB download.
        /// </summary>
        /// <param name="requiredBytes">Estimated space, in bytes, the operation will require.</param>
        /// <returns>The response DTO.</returns>
        public AdditionalContentSpaceResponse CheckSpace(long requiredBytes)
        {
            this._repository.GetDiskSpace(out var total, out var available);
            // Unknown free space (zero or negative) and a zero or negative requirement both count
            // as enough, so the UI is only warned when both numbers are known. For example, 5 GB
            // required with 0 available gives true, but 5 GB required with 4 GB available gives
            // false.
            var hasSpace = available <= 0 || requiredBytes <= 0 || available >= requiredBytes;

            this._logger?.LogDebug($"Additional content space check: required {requiredBytes} bytes, available {available} bytes, sufficient={hasSpace}.");

            return new AdditionalContentSpaceResponse
            {
                TotalBytes = total,
                AvailableBytes = available,
                RequiredBytes = requiredBytes,
                HasSufficientSpace = hasSpace
            };
        }

        /// <summary>
        /// Tests whether a path inside the Additional Content folder exists and can be read by the service.
        /// Used by Tools, Add Software and the ExecutableName file picker before any file is downloaded or copied.
        /// Never throws.
        /// </summary>
        /// <param name="path">
        /// The file or folder to probe. May be an absolute path, a %TOKEN% path or a cm://AdditionalContent
        /// reference. When null or empty, the check fails with a message.
        /// </param>
        /// <returns>An <see cref="AdditionalContentPathReadableResponse"/> describing the outcome.</returns>
        public AdditionalContentPathReadableResponse CheckPathReadable(string path)
        {
            // Whitespace-only input is treated like null, so it is never resolved against the
            // repository root.
            if (string.IsNullOrWhiteSpace(path))
            {
                return new AdditionalContentPathReadableResponse
                {
                    Path = path,
                    Readable = false,
                    Message = "No path was supplied."
                };
            }

            string resolved;
            try
            {
                // Resolve can throw on malformed input, so a bad path becomes a failed response
                // rather than an exception. That keeps the method's never-throws contract.
                resolved = ContentPathResolver.Resolve(_repository.GetRepositoryPath(), path);
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Additional content path readability check could not normalize '{path}': {ex.Message}");
                return new AdditionalContentPathReadableResponse
                {
                    Path = path,
                    Readable = false,
                    Message = $"The path '{path}' is not a valid path: {ex.Message}"
                };
            }

            // Confine the probe to the Additional Content folder so this does not become an endpoint that can
            // enumerate or read arbitrary service-machine paths. An external location is refused outright here.
            if (!this.TryConfineToContentRoot(path, resolved, "readability check", out var confined, out var refusal, out var isExternal))
            {
                return new AdditionalContentPathReadableResponse
                {
                    Path = path,
                    Readable = false,
                    OutsideContentRoot = isExternal,
                    Message = refusal
                };
            }

            // The confined path, not the raw input, is what gets probed. The original string is
            // kept only for the response's Path.
            return this.ProbePathReadable(path, confined);
        }

        /// <summary>
        /// Confines a resolved path to the Additional Content folder, logging the refusal. Returns
        /// <see langword="false"/> (with an operator-facing message) when the path resolves outside the folder.
        /// </summary>
        /// <param name="originalPath">The path exactly as the caller supplied it, for the message.</param>
        /// <param name="resolved">The path collapsed with <see cref="ContentPathResolver.Resolve(string, string)"/>.</param>
        /// <param name="operation">A short label for the log, e.g. "readability check" or "file read".</param>
        /// <param name="confined">Receives the confined absolute path when contained.</param>
        /// <param name="refusal">Receives the operator-facing message when refused.</param>
        /// <param name="isExternalPath"><see langword="true"/> when the path resolves outside the content folder.</param>
        private bool TryConfineToContentRoot(string originalPath, string resolved, string operation, out string confined, out string refusal, out bool isExternalPath)
        {
            // Every caller resolves the path first and then confines it against the current
            // repository root. The refusal reason comes from the resolver and is passed on to both
            // the log and the message.
            if (ContentPathResolver.TryConfineToRoot(_repository.GetRepositoryPath(), resolved, out confined, out var reason, out isExternalPath))
            {
                refusal = null;
                return true;
            }

            _logger?.LogWarning($"Additional content {operation} refused '{originalPath}' (resolved '{resolved}'): {reason}");
            refusal = $"The service only reads paths inside the Additional Content folder, so '{originalPath}' was not checked. {reason}";
            return false;
        }

        /// <summary>
        /// Probes a confined path with the service account and reports whether it is a readable file or folder.
        /// Split out of <see cref="CheckPathReadable"/> so the probe is only reachable once the input has been
        /// confined to the Additional Content folder.
        /// </summary>
        private AdditionalContentPathReadableResponse ProbePathReadable(string originalPath, string resolved)
        {
            // A path that is not an existing folder skips this block and is probed as a file
            // below. So the catches here only ever describe a folder failure.
            try
            {
                // A directory is readable when it can be enumerated; probing its first entry forces the
                // security descriptor to be evaluated without pulling the whole listing.
                if (Directory.Exists(resolved))
                {
                    using (var enumerator = Directory.EnumerateFileSystemEntries(resolved).GetEnumerator())
                    {
                        // The result of MoveNext is ignored on purpose. An empty folder is still
                        // readable, because only the access check on the first entry matters.
                        enumerator.MoveNext();
                    }

                    _logger?.LogDebug($"Additional content path readability check: folder '{resolved}' is readable by the service.");
                    return Readable(originalPath, $"'{resolved}' is a folder readable by the service.");
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                _logger?.LogWarning($"Additional content path readability check: folder '{resolved}' exists but the service account cannot read it: {ex.Message}");
                return NotReadable(originalPath,
                    $"The service found the folder '{resolved}' but the service account cannot read it. Grant the service account read access (the service runs under its configured account, not the signed-in user).");
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Additional content path readability check: folder '{resolved}' could not be read: {ex.Message}");
                return NotReadable(originalPath,
                    $"The service could not read the folder '{resolved}': {ex.Message}");
            }

            try
            {
                // A file is readable when it can be opened read-only, which is the access a copy or an
                // install step would perform with the same account.
                using (var stream = new FileStream(resolved, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    // Opening the stream is the actual test. This line only touches the stream so
                    // the using block has a body.
                    _ = stream.CanRead;
                }

                _logger?.LogDebug($"Additional content path readability check: '{resolved}' is readable by the service.");
                return Readable(originalPath, $"'{resolved}' is readable by the service.");
            }
            catch (FileNotFoundException)
            {
                _logger?.LogDebug($"Additional content path readability check: '{resolved}' does not exist on the service machine.");
                return NotReadable(originalPath,
                    $"The service cannot find '{resolved}'. The file must exist on the service machine (or a location the service can reach), not only on the machine running the UI.");
            }
            catch (DirectoryNotFoundException)
            {
                _logger?.LogDebug($"Additional content path readability check: the folder for '{resolved}' does not exist on the service machine.");
                return NotReadable(originalPath,
                    $"The service cannot find '{resolved}'. The file must exist on the service machine (or a location the service can reach), not only on the machine running the UI.");
            }
            catch (UnauthorizedAccessException ex)
            {
                _logger?.LogWarning($"Additional content path readability check: '{resolved}' exists but the service account cannot read it: {ex.Message}");
                return NotReadable(originalPath,
                    $"The service found '{resolved}' but the service account cannot read it. Grant the service account read access (the service runs under its configured account, not the signed-in user).");
            }
            catch (IOException ex)
            {
                _logger?.LogWarning($"Additional content path readability check: '{resolved}' could not be opened: {ex.Message}");
                return NotReadable(originalPath,
                    $"The service could not open '{resolved}': {ex.Message}");
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Additional content path readability check failed for '{resolved}': {ex.Message}");
                return NotReadable(originalPath,
                    $"The service could not read '{resolved}': {ex.Message}");
            }
        }

        /// <summary>
        /// Both response helpers copy the caller's original path, never the resolved one, so the UI
        /// can match the response to its request.
        /// </summary>
        private static AdditionalContentPathReadableResponse Readable(string path, string message)
        {
            return new AdditionalContentPathReadableResponse
            {
                Path = path,
                Readable = true,
                Message = message
            };
        }

        private static AdditionalContentPathReadableResponse NotReadable(string path, string message)
        {
            return new AdditionalContentPathReadableResponse
            {
                Path = path,
                Readable = false,
                Message = message
            };
        }

        /// <summary>
        /// Reads the beginning of a file under the service account. Used by the Maintenance Edit dialog.
        /// Never throws.
        /// </summary>
        /// <param name="path">The file to read. May be an absolute path, a %TOKEN% path or cm://AdditionalContent/.</param>
        /// <returns>An <see cref="AdditionalContentFileContentResponse"/> describing the outcome.</returns>
        public AdditionalContentFileContentResponse ReadFileContent(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return new AdditionalContentFileContentResponse
                {
                    Path = path,
                    Success = false,
                    Message = "No path was supplied."
                };
            }

            string resolved;
            try
            {
                resolved = ContentPathResolver.Resolve(_repository.GetRepositoryPath(), path);
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Additional content file read could not normalize '{path}': {ex.Message}");
                return new AdditionalContentFileContentResponse
                {
                    Path = path,
                    Success = false,
                    Message = $"The path '{path}' is not a valid path: {ex.Message}"
                };
            }

            // Confine the read to the Additional Content folder. This call returns raw file bytes, so allowing
            // an arbitrary service-machine path here would make the service a disclosure conduit for any file the
            // service account can read; an external location is refused.
            if (!this.TryConfineToContentRoot(path, resolved, "file read", out resolved, out var refusal, out _))
            {
                return FileContentFailure(path, refusal);
            }

            try
            {
                using (var stream = new FileStream(resolved, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    long totalLength = 0;
                    // Length can throw on a stream that cannot seek. The size is then reported as
                    // 0, but the read itself still goes ahead.
                    try { totalLength = stream.Length; } catch { }

                    var buffer = new byte[_maxReadableContentBytes];
                    var totalRead = 0;
                    int bytesRead;
                    // Read may return fewer bytes than asked even before end of file, so it keeps
                    // filling until the buffer is full or Read returns 0. The 1 MB buffer is
                    // allocated in full even for a tiny file.
                    while (totalRead < buffer.Length && (bytesRead = stream.Read(buffer, totalRead, buffer.Length - totalRead)) > 0)
                    {
                        totalRead += bytesRead;
                    }

                    // Truncated means the file had more data than the buffer holds. A single read past the
                    // buffer is enough to identify that.
                    var truncated = stream.ReadByte() != -1;

                    // The content is decoded as UTF-8; invalid bytes are replaced rather than rejected.
                    var text = new System.Text.UTF8Encoding(false, false).GetString(buffer, 0, totalRead);

                    _logger?.LogDebug($"Additional content file read: returned {totalRead} byte(s) of '{resolved}' (truncated={truncated}).");

                    return new AdditionalContentFileContentResponse
                    {
                        Path = path,
                        Success = true,
                        Content = text,
                        Truncated = truncated,
                        SizeBytes = totalLength,
                        Message = truncated
                            ? $"'{resolved}' is larger than {_maxReadableContentBytes / 1024} KB; showing the first {_maxReadableContentBytes / 1024} KB."
                            : $"'{resolved}' was read by the service."
                    };
                }
            }
            catch (FileNotFoundException)
            {
                _logger?.LogDebug($"Additional content file read: '{resolved}' does not exist on the service machine.");
                return FileContentFailure(path, $"The service cannot find '{resolved}'. The file must exist on the service machine (or a location the service can reach), not only on the machine running the UI.");
            }
            catch (DirectoryNotFoundException)
            {
                _logger?.LogDebug($"Additional content file read: the folder for '{resolved}' does not exist on the service machine.");
                return FileContentFailure(path, $"The service cannot find '{resolved}'. The file must exist on the service machine (or a location the service can reach), not only on the machine running the UI.");
            }
            catch (UnauthorizedAccessException ex)
            {
                _logger?.LogWarning($"Additional content file read: '{resolved}' exists but the service account cannot read it: {ex.Message}");
                return FileContentFailure(path, $"The service found '{resolved}' but the service account cannot read it. Grant the service account read access (the service runs under its configured account, not the signed-in user).");
            }
            catch (IOException ex)
            {
                _logger?.LogWarning($"Additional content file read: '{resolved}' could not be opened: {ex.Message}");
                return FileContentFailure(path, $"The service could not open '{resolved}': {ex.Message}");
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Additional content file read failed for '{resolved}': {ex.Message}");
                return FileContentFailure(path, $"The service could not read '{resolved}': {ex.Message}");
            }
        }

        private static AdditionalContentFileContentResponse FileContentFailure(string path, string message)
        {
            return new AdditionalContentFileContentResponse
            {
                Path = path,
                Success = false,
                Message = message
            };
        }

        /// <summary>
        /// Reads an image under the service account so the Maintenance Edit dialog can render the very
        /// same image the service has on disk.
        /// Caps the response at <see cref="_maxImageContentBytes"/> (10 MB); anything larger fails.
        /// </summary>
        /// <param name="path">The image to read. May be an absolute path, a %TOKEN% path or cm://AdditionalContent/.</param>
        /// <returns>An <see cref="AdditionalContentImageContentResponse"/> with the bytes.</returns>
        public AdditionalContentImageContentResponse ReadImageContent(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return new AdditionalContentImageContentResponse { Path = path, Success = false, Message = "No path was supplied." };
            }

            string resolved;
            try
            {
                resolved = ContentPathResolver.Resolve(_repository.GetRepositoryPath(), path);
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Additional content image read could not normalize '{path}': {ex.Message}");
                return ImageContentFailure(path, $"The path '{path}' is not a valid path: {ex.Message}");
            }

            // Confine the read to the Additional Content folder. This call returns raw file bytes, so an
            // external location is refused just as it is for a text file read.
            if (!this.TryConfineToContentRoot(path, resolved, "image read", out resolved, out var refusal, out _))
            {
                return ImageContentFailure(path, refusal);
            }

            // The extension check runs after confinement, so a refused external path is never
            // described by its extension. This list must stay in step with GetImageContentType.
            if (!IsSupportedImageExtension(resolved))
            {
                _logger?.LogWarning($"Additional content image read refused '{resolved}': not a supported image extension.");
                return ImageContentFailure(path, $"'{resolved}' is not a supported image. Only .png, .jpg, .jpeg, .bmp, .ico and .gif files can be previewed.");
            }

            try
            {
                using (var stream = new FileStream(resolved, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    long totalLength = 0;
                    // This uses the same tolerance as the text read: when the length is
                    // unavailable, it stays 0.
                    try { totalLength = stream.Length; } catch { }

                    // Refuse oversized payloads up front rather than reading another 10 MB.
                    if (totalLength > _maxImageContentBytes)
                    {
                        _logger?.LogWarning($"Additional content image read: '{resolved}' is {totalLength} bytes, larger than the {_maxImageContentBytes} byte cap.");
                        // The divisor turns the byte cap into whole MB, giving 10.
                        return ImageContentFailure(path, $"'{resolved}' is larger than {_maxImageContentBytes / (1024 * 1024)} MB and cannot be previewed.");
                    }

                    // Files of unknown length must still be capped while we read them.
                    using (var memory = new System.IO.MemoryStream())
                    {
                        // Each chunk is 80 KB. The whole image is still buffered in memory, up to
                        // the cap.
                        var chunk = new byte[81920];
                        int read;
                        long totalRead = 0;
                        while ((read = stream.Read(chunk, 0, chunk.Length)) > 0)
                        {
                            totalRead += read;
                            // The cap is checked before the chunk is written, so the memory stream
                            // never holds more than 10 MB. With 81,920-byte chunks, a file of
                            // exactly 10,485,760 bytes is 128 full chunks and passes; one more
                            // byte fails.
                            if (totalRead > _maxImageContentBytes)
                            {
                                _logger?.LogWarning($"Additional content image read: '{resolved}' exceeded the {_maxImageContentBytes} byte cap while reading.");
                                return ImageContentFailure(path, $"'{resolved}' is larger than {_maxImageContentBytes / (1024 * 1024)} MB and cannot be previewed.");
                            }
                            memory.Write(chunk, 0, read);
                        }

                        var contentBytes = memory.ToArray();
                        var contentType = GetImageContentType(resolved);
                        _logger?.LogDebug($"Additional content image read: returned {contentBytes.Length} byte(s) of '{resolved}' as {contentType}.");
                        return new AdditionalContentImageContentResponse
                        {
                            Path = path,
                            Success = true,
                            Content = contentBytes,
                            ContentType = contentType,
                            SizeBytes = totalLength > 0 ? totalLength : contentBytes.Length,
                            Message = $"'{resolved}' was read by the service."
                        };
                    }
                }
            }
            catch (FileNotFoundException)
            {
                _logger?.LogDebug($"Additional content image read: '{resolved}' does not exist on the service machine.");
                return ImageContentFailure(path, $"The service cannot find '{resolved}'. The image must exist on the service machine (or a location the service can reach), not only on the machine running the UI.");
            }
            catch (DirectoryNotFoundException)
            {
                _logger?.LogDebug($"Additional content image read: the folder for '{resolved}' does not exist on the service machine.");
                return ImageContentFailure(path, $"The service cannot find '{resolved}'. The image must exist on the service machine (or a location the service can reach), not only on the machine running the UI.");
            }
            catch (UnauthorizedAccessException ex)
            {
                _logger?.LogWarning($"Additional content image read: '{resolved}' exists but the service account cannot read it: {ex.Message}");
                return ImageContentFailure(path, $"The service found '{resolved}' but the service account cannot read it. Grant the service account read access (the service runs under its configured account, not the signed-in user).");
            }
            catch (IOException ex)
            {
                _logger?.LogWarning($"Additional content image read: '{resolved}' could not be opened: {ex.Message}");
                return ImageContentFailure(path, $"The service could not open '{resolved}': {ex.Message}");
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Additional content image read failed for '{resolved}': {ex.Message}");
                return ImageContentFailure(path, $"The service could not read '{resolved}': {ex.Message}");
            }
        }

        private static AdditionalContentImageContentResponse ImageContentFailure(string path, string message)
        {
            return new AdditionalContentImageContentResponse
            {
                Path = path,
                Success = false,
                Message = message
            };
        }

        private static string GetImageContentType(string filePath)
        {
            // For a null path, GetExtension returns null, and the null-conditional operator passes
            // that on, so it falls to the default type.
            switch (Path.GetExtension(filePath)?.ToLowerInvariant())
            {
                case ".png":
                    return "image/png";
                case ".jpg":
                case ".jpeg":
                    return "image/jpeg";
                case ".bmp":
                    return "image/bmp";
                case ".gif":
                    return "image/gif";
                case ".ico":
                    return "image/x-icon";
                default:
                    return "application/octet-stream";
            }
        }

        /// <summary>
        /// Keep this list identical to the cases in GetImageContentType, otherwise an accepted
        /// image would be served as application/octet-stream.
        /// </summary>
        private static bool IsSupportedImageExtension(string filePath)
        {
            var extension = Path.GetExtension(filePath)?.ToLowerInvariant();
            return extension == ".png" || extension == ".jpg" || extension == ".jpeg" || extension == ".bmp" || extension == ".gif" || extension == ".ico";
        }

        /// <summary>
        /// Saves a browser-uploaded additional content file through the repository and returns the
        /// <see cref="AdditionalContentUploadResponse"/> with the path the caller should record as the
        /// catalogue ExecutableName.
        /// </summary>
        /// <param name="productType">The product type folder.</param>
        /// <param name="appId">The catalogue app id folder.</param>
        /// <param name="fileName">Original file name from the client (no path).</param>
        /// <param name="content">Readable stream containing the raw file bytes.</param>
        /// <param name="uploadedBy">Display name of the signed-in UI user, recorded for the audit trail.</param>
        /// <param name="expectedSizeBytes">Optional client-declared size, passed to the repository.</param>
        /// <param name="uploadedFrom">Optional caller IP captured at the API boundary, recorded for the audit trail.</param>
        /// <param name="relativeSubPath">Optional forward-slash path inside the app folder, preserving the sub-directory of a folder upload (empty for a loose file). Its top-level folder is surfaced as the response's <see cref="AdditionalContentUploadResponse.RootFolderPath"/>.</param>
        /// <param name="cancellationToken">Propagated into the save so a client cancellation aborts the upload.</param>
        /// <returns>The <see cref="AdditionalContentUploadResponse"/> describing the saved file and its path.</returns>
        public async Task<AdditionalContentUploadResponse> UploadFileAsync(string productType, string appId, string fileName, Stream content, string uploadedBy, long expectedSizeBytes = 0, string uploadedFrom = null, string relativeSubPath = null, CancellationToken cancellationToken = default)
        {
            // A blank user name is recorded as unknown, so the audit line always names someone.
            var caller = string.IsNullOrWhiteSpace(uploadedBy) ? "unknown" : uploadedBy;
            // The cancellation token is passed on so an aborted client request stops the save. Any
            // exception from the repository propagates, and nothing is logged for it here.
            var file = await _repository.SaveFileAsync(productType, appId, fileName, content, expectedSizeBytes, caller, uploadedFrom, relativeSubPath, cancellationToken).ConfigureAwait(false);
            this._logger?.LogInformation($"Additional content file '{file.Name}' ({file.SizeBytes} bytes) uploaded by {caller} from '{uploadedFrom ?? "unknown"}' at {DateTime.UtcNow:o} to [{file.FullPath}].");

            // Return the tokenised form of the saved path relative to the repository rather than the
            // OS-absolute path.
            var repositoryPath = _repository.GetRepositoryPath();
            // The client records this token form as ExecutableName instead of the machine-specific
            // absolute path, so the value survives a change of root.
            var tokenPath = ContentPathResolver.Tokenize(repositoryPath, file.FullPath);

            // For a folder upload, surface the tokenised path of its top-level folder inside the app folder.
            // Null for an ordinary single-file upload.
            string rootFolderPath = null;
            // For example, Setup/bin/a.dll gives Setup, so the response points at the upload's top
            // folder inside the app folder.
            var rootSegment = GetFirstPathSegment(relativeSubPath);
            if (!string.IsNullOrEmpty(rootSegment))
            {
                var appFolderPath = this._repository.GetProductFolderPath(productType, appId);
                var folderPath = System.IO.Path.Combine(appFolderPath, rootSegment);
                rootFolderPath = ContentPathResolver.Tokenize(repositoryPath, folderPath);
            }

            return new AdditionalContentUploadResponse
            {
                Success = true,
                FileName = file.Name,
                FullPath = tokenPath,
                RootFolderPath = rootFolderPath,
                Message = $"'{file.Name}' uploaded successfully.",
                File = file
            };
        }

        /// <summary>
        /// Takes the first (app-folder-relative) segment of an uploaded file's forward-slash path, which identifies the
        /// top-level folder of a folder upload. Returns null for a loose file (no sub-folder).
        /// </summary>
        /// <param name="relativeSubPath">The forward-slash path inside the app folder, or null for a loose file.</param>
        /// <returns>The top-level folder segment, or null when there is none.</returns>
        private static string GetFirstPathSegment(string relativeSubPath)
        {
            if (string.IsNullOrWhiteSpace(relativeSubPath))
            {
                return null;
            }

            // Both separators are accepted, and empty entries are dropped, so /Setup/x and Setup\x
            // both give Setup. A path made only of separators gives no segment.
            var segments = relativeSubPath.Split(new[] { '\\', '/' }, System.StringSplitOptions.RemoveEmptyEntries);
            if (segments.Length == 0)
            {
                return null;
            }

            // The segment is trimmed, so a name with surrounding spaces maps to the trimmed folder
            // name.
            return segments[0].Trim();
        }

        /// <summary>
        /// Enumerates every product folder in the repository together with its additional content
        /// files, so the Supersede screen can render each product's folder as one card.
        /// </summary>
        /// <returns>The response DTO containing the repository path, disk space and the inventory.</returns>
        public AdditionalContentInventoryResponse ListAllContent()
        {
            var response = _repository.ListAllContent();

            this._logger?.LogDebug($"Additional content inventory: {response.Products.Count} product(s) with content under [{response.RepositoryPath}].");
            return response;
        }

        /// <summary>
        /// Deletes a single additional content file by its repository-relative path and returns the
        /// for-the-record status to the API.
        /// </summary>
        /// <param name="relativePath">Repository-relative path identifying the file.</param>
        /// <param name="deletedBy">Display name of the signed-in UI user, recorded in the logs for the audit trail.</param>
        /// <returns>The response DTO describing the outcome.</returns>
        public AdditionalContentDeleteResponse DeleteFile(string relativePath, string deletedBy)
        {
            // A blank user name is logged as unknown. A false result from the repository is
            // reported as not found.
            var caller = string.IsNullOrWhiteSpace(deletedBy) ? "unknown" : deletedBy;
            var deleted = this._repository.DeleteFile(relativePath);

            if (deleted)
            {
                this._logger?.LogInformation($"Additional content file '{relativePath}' deleted by {caller} at {DateTime.UtcNow:o} from [{this._repository.GetRepositoryPath()}].");

                return new AdditionalContentDeleteResponse
                {
                    Success = true,
                    RelativePath = relativePath,
                    Message = $"'{relativePath}' deleted successfully."
                };
            }

            // This is a warning rather than an error, because a missing file is an expected
            // outcome and the response still returns normally.
            this._logger?.LogWarning($"Additional content file '{relativePath}' requested for deletion by {caller} was not found in [{this._repository.GetRepositoryPath()}].");

            return new AdditionalContentDeleteResponse
            {
                Success = false,
                RelativePath = relativePath,
                Message = $"'{relativePath}' was not found in the repository."
            };
        }

        /// <summary>
        /// Copies every additional content file from the current repository to a new location.
        /// Used by the Maintenance page when the operator changes the Additional Content folder,
        /// so existing files follow the configured repository rather than going orphaned.
        /// </summary>
        /// <param name="newConfiguredPath">
        /// The new configured location. May be an absolute path, a %TOKEN% path or the cm://AdditionalContent/ prefix.
        /// </param>
        /// <param name="requestedBy">Display name of the signed-in UI user, recorded in the logs for the audit trail.</param>
        /// <returns>The response DTO describing the migration outcome.</returns>
        public AdditionalContentMigrateResponse MigrateContent(string newConfiguredPath, string requestedBy)
        {
            var caller = string.IsNullOrWhiteSpace(requestedBy) ? "unknown" : requestedBy;
            var oldRoot = NormalizeRoot(this._repository.GetRepositoryPath());
            var newRoot = NormalizeRoot(this._repository.ResolveRoot(newConfiguredPath));

            // No-op when the new path resolves to the same folder we currently use. Avoids a
            // destructive copy onto itself when the operator clicks Apply without changing anything.
            if (string.Equals(oldRoot, newRoot, StringComparison.OrdinalIgnoreCase))
            {
                this._logger?.LogDebug($"Additional content migration requested by {caller} is a no-op: old and new roots both resolve to [{oldRoot}].");

                return new AdditionalContentMigrateResponse
                {
                    Success = true,
                    OldRoot = oldRoot,
                    NewRoot = newRoot,
                    FileCount = 0,
                    Message = "The Additional Content folder did not change; nothing was copied."
                };
            }

            this._logger?.LogInformation($"Migrating additional content from [{oldRoot}] to [{newRoot}] requested by {caller}.");

            // This runs only when the roots differ. FileCount and Moves both come from the list
            // the repository returns.
            var moves = this._repository.CopyContentTo(newRoot);

            var response = new AdditionalContentMigrateResponse
            {
                Success = true,
                OldRoot = oldRoot,
                NewRoot = newRoot,
                FileCount = moves.Count,
                Message = $"Copied {moves.Count} file(s) from '{oldRoot}' to '{newRoot}'."
            };
            response.Moves.AddRange(moves);

            this._logger?.LogInformation($"Additional content migration copied {moves.Count} file(s) from [{oldRoot}] to [{newRoot}] for {caller}.");

            return response;
        }

        /// <summary>
        /// Expands environment variables and trims trailing directory separators so the migrate response
        /// reports a familiar form to the UI. Returns the input unchanged when it is null or whitespace.
        /// </summary>
        /// <param name="root">The root to normalize. Expected to already be an absolute path.</param>
        /// <returns>The normalized root.</returns>
        private static string NormalizeRoot(string root)
        {
            if (string.IsNullOrWhiteSpace(root))
            {
                return root;
            }

            var expanded = Environment.ExpandEnvironmentVariables(root);
            // GetFullPath throws on an invalid path. That exception propagates out of
            // MigrateContent, because nothing here catches it.
            var fullPath = Path.GetFullPath(expanded);
            // Trimming lets C:\Content and C:\Content\ match in the no-op comparison.
            return fullPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
        }
    }
}
