using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using CylaTra;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Repositories
{
    /// <summary>
    /// Staged content: files uploaded for products that publish local installers, kept under the
    /// configured LocalContentRepository folder, or under StagedContent in the install folder when
    /// none is configured. Relative paths use the root as their base.
    /// </summary>
    public class LocalContentRepository : ILocalContentRepository
    {
        private const string DefaultFolderName = "StagedContent";

        private readonly ICoreSettingsService _coreSettingsService;
        private readonly VelverenLogger _logger;

        public LocalContentRepository(ICoreSettingsService coreSettingsService, ILoggerFactory loggerFactory = null)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _logger = loggerFactory?.CreateInstance(nameof(LocalContentRepository));
        }

        /// <summary>
        /// StagedContent under the install folder; the folder of this assembly stands in when no
        /// install folder is registered.
        /// </summary>
        public static string DefaultRepositoryPath
        {
            get
            {
                string installDirectory = FileSystem.GetInstallDirectory();
                if (string.IsNullOrWhiteSpace(installDirectory))
                    installDirectory = Path.GetDirectoryName(typeof(LocalContentRepository).Assembly.Location);
                return Path.Combine(installDirectory, DefaultFolderName);
            }
        }

        /// <summary>
        /// Throws ContentRootPolicyException when the configured root breaks the content-root policy.
        /// </summary>
        public string GetRepositoryPath()
        {
            string configured = _coreSettingsService.GetCoreSettings()?.LocalContentRepository;
            string expanded = string.IsNullOrWhiteSpace(configured) ? configured : Environment.ExpandEnvironmentVariables(configured);
            return ContentPathResolver.ResolveStagedContentRoot(expanded, DefaultRepositoryPath);
        }

        public IReadOnlyList<LocalContentFileInfo> ListFiles()
        {
            string root = GetRepositoryPath();
            if (!Directory.Exists(root))
                return new List<LocalContentFileInfo>();

            return Directory.EnumerateFiles(root, "*", SearchOption.AllDirectories)
                .Select(path => Describe(root, path, withDigest: false))
                .OrderBy(f => f.RelativePath, StringComparer.OrdinalIgnoreCase)
                .ToList();
        }

        /// <summary>
        /// Every stored file of that name, in any subfolder, with its SHA1 digest (Base64).
        /// </summary>
        public IReadOnlyList<LocalContentFileInfo> FindByName(string fileName)
        {
            string root = GetRepositoryPath();
            if (string.IsNullOrWhiteSpace(fileName) || !Directory.Exists(root))
                return new List<LocalContentFileInfo>();

            string name = Path.GetFileName(fileName);
            return Directory.EnumerateFiles(root, "*", SearchOption.AllDirectories)
                .Where(path => string.Equals(Path.GetFileName(path), name, StringComparison.OrdinalIgnoreCase))
                .Select(path => Describe(root, path, withDigest: true))
                .ToList();
        }

        /// <summary>
        /// Both values are 0 when the drive of the root cannot be read (for example a UNC root).
        /// </summary>
        public void GetDiskSpace(out long totalBytes, out long availableBytes)
        {
            totalBytes = 0;
            availableBytes = 0;
            try
            {
                var drive = new DriveInfo(Path.GetPathRoot(Path.GetFullPath(GetRepositoryPath())));
                totalBytes = drive.TotalSize;
                availableBytes = drive.AvailableFreeSpace;
            }
            catch (Exception ex) when (ex is ArgumentException || ex is IOException || ex is UnauthorizedAccessException)
            {
                _logger?.LogWarning($"Could not read the free space of the staged content folder: {ex.Message}");
            }
        }

        /// <summary>
        /// Writes to a temporary file first, so a cancelled or short upload leaves nothing behind. An
        /// existing file of the same name in the target folder is replaced.
        /// </summary>
        public async Task<LocalContentFileInfo> SaveFileAsync(string fileName, Stream content, long expectedSizeBytes = 0, bool storeInNewSubfolder = false, CancellationToken cancellationToken = default)
        {
            if (content == null)
                throw new ArgumentNullException(nameof(content));
            if (string.IsNullOrWhiteSpace(fileName) || Path.GetFileName(fileName) != fileName || fileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                throw new ArgumentException($"'{fileName}' is not a valid file name.", nameof(fileName));

            string root = GetRepositoryPath();
            string folder = storeInNewSubfolder ? Path.Combine(root, DateTime.UtcNow.ToString("yyyyMMddHHmmssfff")) : root;
            Directory.CreateDirectory(folder);

            string target = Path.Combine(folder, fileName);
            await WriteUploadAsync(content, target, fileName, expectedSizeBytes, cancellationToken).ConfigureAwait(false);

            return Describe(root, target, withDigest: true);
        }

        /// <summary>
        /// Writes an upload beside its target first and moves it into place only when the announced size
        /// (if any) matches, so a broken upload never replaces the file.
        /// </summary>
        internal static async Task WriteUploadAsync(Stream content, string target, string fileName, long expectedSizeBytes, CancellationToken cancellationToken)
        {
            string temporary = target + ".uploading";
            try
            {
                long written;
                using (var output = new FileStream(temporary, FileMode.Create, FileAccess.Write, FileShare.None, 81920, useAsync: true))
                {
                    await content.CopyToAsync(output, 81920, cancellationToken).ConfigureAwait(false);
                    written = output.Length;
                }

                if (expectedSizeBytes > 0 && written != expectedSizeBytes)
                    throw new InvalidDataException($"'{fileName}' arrived with {written} bytes, {expectedSizeBytes} were announced.");

                if (File.Exists(target))
                    File.Delete(target);
                File.Move(temporary, target);
            }
            finally
            {
                if (File.Exists(temporary))
                    File.Delete(temporary);
            }
        }

        /// <summary>
        /// False when the path is outside the root or no such file exists.
        /// </summary>
        public bool DeleteFile(string relativePath)
        {
            if (string.IsNullOrWhiteSpace(relativePath))
                return false;

            string root = Path.GetFullPath(GetRepositoryPath()).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(Path.Combine(root, relativePath));
            if (!fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) || !File.Exists(fullPath))
                return false;

            File.Delete(fullPath);
            return true;
        }

        private static LocalContentFileInfo Describe(string root, string path, bool withDigest)
        {
            var file = new FileInfo(path);
            return new LocalContentFileInfo
            {
                Name = file.Name,
                RelativePath = GetRelativePath(root, file.FullName),
                SizeBytes = file.Length,
                LastModifiedUtc = file.LastWriteTimeUtc,
                FileVersion = FileVersionInfo.GetVersionInfo(file.FullName).FileVersion,
                Digest = withDigest ? ComputeDigest(file.FullName) : null
            };
        }

        private static string GetRelativePath(string root, string fullPath)
        {
            string prefix = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) ? fullPath.Substring(prefix.Length) : fullPath;
        }

        private static string ComputeDigest(string path)
        {
            using (var sha1 = SHA1.Create())
            using (var stream = File.OpenRead(path))
                return Convert.ToBase64String(sha1.ComputeHash(stream));
        }
    }
}
