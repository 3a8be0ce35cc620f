/*
 * Wraps a local content repository with response objects and logging for staged files. Each method
 * makes one or more repository calls, packs the results into a response DTO and, when a logger
 * exists, writes a log entry; the service keeps no state beyond the repository and logger.
 * Listing, space checks and name matching only read, while uploads and deletes change the
 * repository and are logged at information level with the caller's name.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ILoggerFactory = AlroRex.Factories.ILoggerFactory;

namespace AlroRex.Services
{
    /// <summary>
    /// Manages the staged content repository that upload workers read from
    /// when the service runs in local content mode.
    ///
    /// The repository underneath decides where the folder lives.
    /// </summary>
    public class LocalContentUploadService : ILocalContentUploadService
    {
        /// <summary>
        /// Every operation goes through this repository; it is required, so the constructor throws
        /// when it is null.
        /// </summary>
        private readonly ILocalContentRepository _repository;
        /// <summary>
        /// Null when no logger factory was given; every log call uses ?. so the service then runs
        /// without logging.
        /// </summary>
        private readonly velveren.Logger.VelverenLogger _logger;

        public LocalContentUploadService(ILocalContentRepository repository, ILoggerFactory loggerFactory = null)
        {
            _repository = repository ?? throw new ArgumentNullException("repository");
            _logger = loggerFactory != null
                ? loggerFactory.CreateInstance("LocalContentUploadService")
                : null;
        }

        /// <summary>
        /// Builds the response from three separate repository calls (path, file list, disk space),
        /// so the count and free space come from different moments rather than one atomic view. The
        /// files are copied into a new list, so the response holds its own list object.
        /// </summary>
        public LocalContentListResponse ListFiles()
        {
            string repositoryPath = _repository.GetRepositoryPath();
            IReadOnlyList<LocalContentFileInfo> files = _repository.ListFiles();

            long totalBytes;
            long availableBytes;
            _repository.GetDiskSpace(out totalBytes, out availableBytes);

            _logger?.LogDebug(string.Format(
                "Staged content repository [{0}] contains {1} file(s); {2} bytes free of {3} bytes total.",
                repositoryPath, files.Count, availableBytes, totalBytes));

            return new LocalContentListResponse
            {
                RepositoryPath = repositoryPath,
                TotalBytes = totalBytes,
                AvailableBytes = availableBytes,
                Files = new List<LocalContentFileInfo>(files)
            };
        }

        /// <summary>
        /// Compares current free space with the requested size. For example, 500 bytes free against
        /// 800 required gives false, while 0 free, or a required size of 0 or less, gives true. The
        /// response echoes every figure so a caller can show the shortfall.
        /// </summary>
        public LocalContentSpaceResponse CheckSpace(long requiredBytes)
        {
            long totalBytes;
            long availableBytes;
            _repository.GetDiskSpace(out totalBytes, out availableBytes);

            // When free space is unknown or nothing is required, allow the upload.
            bool hasSufficientSpace = availableBytes <= 0 || requiredBytes <= 0 || availableBytes >= requiredBytes;

            _logger?.LogDebug(string.Format(
                "Staged content space check: required {0} bytes, available {1} bytes, sufficient={2}.",
                requiredBytes, availableBytes, hasSufficientSpace));

            return new LocalContentSpaceResponse
            {
                TotalBytes = totalBytes,
                AvailableBytes = availableBytes,
                RequiredBytes = requiredBytes,
                HasSufficientSpace = hasSufficientSpace
            };
        }

        /// <summary>
        /// Finds every staged file with the given name and reports whether one carries exactly this
        /// digest. The digest comparison is ordinal and so case-sensitive; a null or blank digest
        /// always gives false for the exact match, yet the same-named files are still returned.
        /// </summary>
        public LocalContentMatchResponse MatchFile(string fileName, string digest)
        {
            IReadOnlyList<LocalContentFileInfo> matches = _repository.FindByName(fileName);
            bool exactMatchExists = !string.IsNullOrWhiteSpace(digest)
                                    && matches.Any(m => string.Equals(m.Digest, digest, StringComparison.Ordinal));

            _logger?.LogDebug(string.Format(
                "Staged content match for '{0}': {1} same-named file(s), exactMatch={2}.",
                fileName, matches.Count, exactMatchExists));

            return new LocalContentMatchResponse
            {
                FileName = fileName,
                Matches = new List<LocalContentFileInfo>(matches),
                ExactMatchExists = exactMatchExists
            };
        }

        /// <summary>
        /// Passes the stream, expected size and subfolder choice straight to the repository, which
        /// does the writing. Any failure there propagates as an exception, so the only response
        /// built here reports success. The caller name falls back to unknown and appears only in
        /// the log.
        /// </summary>
        public async Task<LocalContentUploadResponse> UploadFileAsync(
            string fileName,
            Stream content,
            string uploadedBy,
            long expectedSizeBytes = 0,
            bool storeInNewSubfolder = false,
            CancellationToken cancellationToken = default)
        {
            string caller = string.IsNullOrWhiteSpace(uploadedBy) ? "unknown" : uploadedBy;

            LocalContentFileInfo stored = await _repository
                .SaveFileAsync(fileName, content, expectedSizeBytes, storeInNewSubfolder, cancellationToken)
                .ConfigureAwait(false);

            _logger?.LogInformation(string.Format(
                "Staged content file '{0}' ({1} bytes) uploaded by {2} at {3:o} to [{4}].",
                stored.RelativePath, stored.SizeBytes, caller, DateTime.UtcNow, _repository.GetRepositoryPath()));

            return new LocalContentUploadResponse
            {
                Success = true,
                FileName = stored.Name,
                Message = "'" + stored.RelativePath + "' uploaded successfully.",
                File = stored
            };
        }

        /// <summary>
        /// Picks the response from the repository's boolean: true gives a success response and an
        /// information log, false is reported as not found with a warning and a failure response.
        /// Exceptions from the repository are not caught here.
        /// </summary>
        public LocalContentDeleteResponse DeleteFile(string relativePath, string deletedBy)
        {
            string caller = string.IsNullOrWhiteSpace(deletedBy) ? "unknown" : deletedBy;

            bool deleted = _repository.DeleteFile(relativePath);

            if (deleted)
            {
                _logger?.LogInformation(string.Format(
                    "Staged content file '{0}' deleted by {1} at {2:o} from [{3}].",
                    relativePath, caller, DateTime.UtcNow, _repository.GetRepositoryPath()));

                return new LocalContentDeleteResponse
                {
                    Success = true,
                    RelativePath = relativePath,
                    Message = "'" + relativePath + "' deleted successfully."
                };
            }

            _logger?.LogWarning("Staged content file '" + relativePath + "' requested for deletion by " + caller
                + " was not found in [" + _repository.GetRepositoryPath() + "].");

            return new LocalContentDeleteResponse
            {
                Success = false,
                RelativePath = relativePath,
                Message = "'" + relativePath + "' was not found in the repository."
            };
        }
    }
}
