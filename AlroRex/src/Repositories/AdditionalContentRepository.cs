using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Repositories
{
    /// <summary>
    /// Additional content (scripts, icons and other files published with a product), kept as
    /// {root}/{productType}/{appId}/... under the configured AdditionalContentRepository folder, or
    /// the default AdditionalContent folder. Who uploaded each file, from where and when is kept in
    /// one metadata file at the root, keyed by the file's path relative to the root.
    /// </summary>
    public class AdditionalContentRepository : IAdditionalContentRepository
    {
        private const string MetadataFileName = "AdditionalContent.metadata.json";

        private readonly ICoreSettingsService _coreSettingsService;
        private readonly VelverenLogger _logger;
        private readonly object _metadataLock = new object();

        public AdditionalContentRepository(ICoreSettingsService coreSettingsService, ILoggerFactory loggerFactory = null)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _logger = loggerFactory?.CreateInstance(nameof(AdditionalContentRepository));
        }

        public string GetRepositoryPath() => ResolveRoot(_coreSettingsService.GetCoreSettings()?.AdditionalContentRepository);

        /// <summary>
        /// Throws ContentRootPolicyException when the path breaks the content-root policy.
        /// </summary>
        public string ResolveRoot(string configuredPath) => ContentPathResolver.ResolveRoot(configuredPath);

        public string GetProductFolderPath(string productType, string appId)
            => Path.Combine(GetRepositoryPath(), CheckSegment(productType, nameof(productType)), CheckSegment(appId, nameof(appId)));

        public IReadOnlyList<AdditionalContentFileInfo> ListFiles(string productType, string appId)
        {
            string root = GetRepositoryPath();
            string folder = GetProductFolderPath(productType, appId);
            var metadata = ReadMetadata(root);
            return ListFolder(root, folder, metadata);
        }

        public AdditionalContentInventoryResponse ListAllContent()
        {
            string root = GetRepositoryPath();
            var response = new AdditionalContentInventoryResponse { RepositoryPath = root };
            GetDiskSpace(out long total, out long available);
            response.TotalBytes = total;
            response.AvailableBytes = available;
            if (!Directory.Exists(root))
                return response;

            var metadata = ReadMetadata(root);
            foreach (string productTypeFolder in Directory.GetDirectories(root).OrderBy(d => d, StringComparer.OrdinalIgnoreCase))
            {
                foreach (string appFolder in Directory.GetDirectories(productTypeFolder).OrderBy(d => d, StringComparer.OrdinalIgnoreCase))
                {
                    var files = ListFolder(root, appFolder, metadata);
                    if (files.Count == 0)
                        continue;

                    var group = new AdditionalContentProductGroup
                    {
                        ProductType = Path.GetFileName(productTypeFolder),
                        AppId = Path.GetFileName(appFolder),
                        ProductName = files.Select(f => metadata.TryGetValue(f.RelativePath, out var entry) ? entry.ProductName : null)
                                           .FirstOrDefault(name => !string.IsNullOrEmpty(name))
                    };
                    group.Files.AddRange(files);
                    response.Products.Add(group);
                }
            }

            return response;
        }

        /// <summary>
        /// Copies every file, metadata included, to the same relative place under the destination;
        /// files already there are overwritten. The source stays as it is.
        /// </summary>
        public IReadOnlyList<AdditionalContentFileMove> CopyContentTo(string destinationRoot)
        {
            string root = GetRepositoryPath();
            var moves = new List<AdditionalContentFileMove>();
            if (!Directory.Exists(root))
                return moves;

            foreach (string source in Directory.EnumerateFiles(root, "*", SearchOption.AllDirectories))
            {
                string target = Path.Combine(destinationRoot, GetRelativePath(root, source));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(source, target, true);
                if (!string.Equals(Path.GetFileName(source), MetadataFileName, StringComparison.OrdinalIgnoreCase))
                    moves.Add(new AdditionalContentFileMove { OldFullPath = source, NewFullPath = target });
            }

            _logger?.LogInformation($"Copied {moves.Count} additional content file(s) from [{root}] to [{destinationRoot}].");
            return moves;
        }

        /// <summary>
        /// Both values are 0 when the drive of the root cannot be read.
        /// </summary>
        public void GetDiskSpace(out long totalBytes, out long availableBytes)
        {
            totalBytes = 0;
            availableBytes = 0;
            try
            {
                var drive = new DriveInfo(Path.GetPathRoot(GetRepositoryPath()));
                totalBytes = drive.TotalSize;
                availableBytes = drive.AvailableFreeSpace;
            }
            catch (Exception ex) when (ex is ArgumentException || ex is IOException || ex is UnauthorizedAccessException)
            {
                _logger?.LogWarning($"Could not read the free space of the additional content folder: {ex.Message}");
            }
        }

        /// <summary>
        /// Writes to a temporary file first, so a cancelled or short upload leaves nothing behind; a
        /// file of the same name in that folder is replaced.
        /// </summary>
        public async Task<AdditionalContentFileInfo> SaveFileAsync(string productType, string appId, string fileName, Stream content, long expectedSizeBytes = 0,
            string uploadedBy = null, string uploadedFrom = null, string relativeSubPath = null, CancellationToken cancellationToken = default)
        {
            if (content == null)
                throw new ArgumentNullException(nameof(content));
            CheckSegment(fileName, nameof(fileName));

            string root = GetRepositoryPath();
            string folder = GetProductFolderPath(productType, appId);
            if (!string.IsNullOrWhiteSpace(relativeSubPath))
            {
                foreach (string segment in relativeSubPath.Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries))
                    folder = Path.Combine(folder, CheckSegment(segment.Trim(), nameof(relativeSubPath)));
            }
            Directory.CreateDirectory(folder);

            string target = Path.Combine(folder, fileName);
            await LocalContentRepository.WriteUploadAsync(content, target, fileName, expectedSizeBytes, cancellationToken).ConfigureAwait(false);

            string relativePath = GetRelativePath(root, target);
            lock (_metadataLock)
            {
                var metadata = ReadMetadata(root);
                metadata[relativePath] = new AdditionalContentMetadataEntry
                {
                    UploadedUtc = DateTime.UtcNow,
                    UploadedBy = uploadedBy,
                    UploadedFrom = uploadedFrom,
                    OwnerAppId = appId
                };
                WriteMetadata(root, metadata);
            }

            return Describe(root, target, ReadMetadata(root));
        }

        /// <summary>
        /// False when the path is outside the root, names the metadata file or no such file exists.
        /// </summary>
        public bool DeleteFile(string relativePath)
        {
            if (string.IsNullOrWhiteSpace(relativePath))
                return false;

            string root = GetRepositoryPath();
            string prefix = root.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(Path.Combine(root, relativePath));
            if (!fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) || !File.Exists(fullPath)
                || string.Equals(Path.GetFileName(fullPath), MetadataFileName, StringComparison.OrdinalIgnoreCase))
                return false;

            File.Delete(fullPath);
            lock (_metadataLock)
            {
                var metadata = ReadMetadata(root);
                if (metadata.Remove(GetRelativePath(root, fullPath)))
                    WriteMetadata(root, metadata);
            }
            return true;
        }

        private static List<AdditionalContentFileInfo> ListFolder(string root, string folder, Dictionary<string, AdditionalContentMetadataEntry> metadata)
        {
            if (!Directory.Exists(folder))
                return new List<AdditionalContentFileInfo>();

            return Directory.EnumerateFiles(folder, "*", SearchOption.AllDirectories)
                .Select(path => Describe(root, path, metadata))
                .OrderBy(f => f.RelativePath, StringComparer.OrdinalIgnoreCase)
                .ToList();
        }

        private static AdditionalContentFileInfo Describe(string root, string path, Dictionary<string, AdditionalContentMetadataEntry> metadata)
        {
            var file = new FileInfo(path);
            string relativePath = GetRelativePath(root, file.FullName);
            metadata.TryGetValue(relativePath, out var entry);
            return new AdditionalContentFileInfo
            {
                Name = file.Name,
                RelativePath = relativePath,
                FullPath = file.FullName,
                SizeBytes = file.Length,
                LastModifiedUtc = file.LastWriteTimeUtc,
                UploadedUtc = entry?.UploadedUtc,
                UploadedBy = entry?.UploadedBy,
                UploadedFrom = entry?.UploadedFrom
            };
        }

        private static string CheckSegment(string segment, string paramName)
        {
            if (string.IsNullOrWhiteSpace(segment) || segment == "." || segment == ".." || segment.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                throw new ArgumentException($"'{segment}' is not a valid file or folder name.", paramName);
            return segment;
        }

        private static string GetRelativePath(string root, string fullPath)
        {
            string prefix = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) ? fullPath.Substring(prefix.Length) : fullPath;
        }

        private Dictionary<string, AdditionalContentMetadataEntry> ReadMetadata(string root)
        {
            var empty = new Dictionary<string, AdditionalContentMetadataEntry>(StringComparer.OrdinalIgnoreCase);
            string path = Path.Combine(root, MetadataFileName);
            if (!File.Exists(path))
                return empty;
            try
            {
                var stored = JsonConvert.DeserializeObject<Dictionary<string, AdditionalContentMetadataEntry>>(File.ReadAllText(path));
                return stored == null ? empty : new Dictionary<string, AdditionalContentMetadataEntry>(stored, StringComparer.OrdinalIgnoreCase);
            }
            catch (JsonException ex)
            {
                _logger?.LogWarning($"The additional content metadata in [{path}] could not be read and is ignored: {ex.Message}");
                return empty;
            }
        }

        private static void WriteMetadata(string root, Dictionary<string, AdditionalContentMetadataEntry> metadata)
        {
            Directory.CreateDirectory(root);
            File.WriteAllText(Path.Combine(root, MetadataFileName), JsonConvert.SerializeObject(metadata, Formatting.Indented));
        }
    }
}
