using AlroRex.Cloud.Api.StorageUpload;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.IO;
using System.Net.Http;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// Uploads migration files to the storage API in chunks, using the publisher token: the event
    /// names the upload and finalize endpoints, the local file is read chunk by chunk and then the
    /// upload is finalized.
    /// </summary>
    public class VelverenStorageUploadService : VelverenCloudService<ChunkedFileUploadClient, VelverenPublisherTokenProvider>, IVelverenStorageUploadService
    {
        private const int ChunkSize = 4 * 1024 * 1024;
        private readonly VelverenLogger _logger;

        public VelverenStorageUploadService(ICoreSettingsService coreSettingsService,
            HttpClient httpClient,
            IEventAggregator eventAggregator,
            ITokenProviderFactory tokenProviderFactory,
            Func<HttpClient, ChunkedFileUploadClient> apiClientFactory,
            IApiVersionOptions apiVersionOptions,
            ILoggerFactory loggerFactory = null) : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
        {
            _logger = loggerFactory?.CreateInstance(nameof(VelverenStorageUploadService));
            SetBaseUri(_coreSettingsService.GetCoreSettings().StorageApiBaseUrl);
        }

        public async Task UploadSingleFile(TriggerSingleFileUploadEvent fileUploadEvent, string filePath, CancellationToken cancellationToken)
        {
            var metadata = CreateMetadata(filePath, fileUploadEvent.FileUploadPath, fileUploadEvent.FileCompleteUploadPath, fileUploadEvent.UpdateId);
            metadata.DeploymentTypeId = fileUploadEvent.DeploymentTypeUniqueId;
            metadata.RevisionId = fileUploadEvent.RevisionId;
            metadata.FileType = UpdateFileType.Installation;
            await UploadAsync(metadata, _apiClient.UploadSingleFileChunkWithRetryAsync, _apiClient.FinalizeSingleFileUploadAsync, cancellationToken).ConfigureAwait(false);
        }

        public async Task UploadMultiFile(TriggerMultiFileUploadEvent multiFileUploadEvent, string zipFile, CancellationToken cancellationToken)
        {
            var metadata = CreateMetadata(zipFile, multiFileUploadEvent.FileUploadPath, multiFileUploadEvent.FileCompleteUploadPath, multiFileUploadEvent.UpdateId);
            metadata.DeploymentTypeId = multiFileUploadEvent.DeploymentTypeUniqueId;
            metadata.RevisionId = multiFileUploadEvent.RevisionId;
            metadata.FileType = UpdateFileType.Zip;
            await UploadAsync(metadata, _apiClient.UploadMultiFileChunkWithRetryAsync, _apiClient.FinalizeMultiFileUploadAsync, cancellationToken).ConfigureAwait(false);
        }

        public async Task UploadAdditionalFile(TriggerAdditionalFileUploadEvent fileUploadEvent, string filePath, CancellationToken cancellationToken)
        {
            var metadata = CreateMetadata(filePath, fileUploadEvent.FileUploadPath, fileUploadEvent.FileCompleteUploadPath, Guid.NewGuid().ToString());
            metadata.DeploymentTypeId = fileUploadEvent.DeploymentTypeId;
            metadata.FileType = UpdateFileType.AdditionalConfig;
            await UploadAsync(metadata, _apiClient.UploadAdditionalFileChunkWithRetryAsync, _apiClient.FinalizeAdditionalFileUploadAsync, cancellationToken).ConfigureAwait(false);
        }

        private static FileUploadMetadata CreateMetadata(string filePath, string uploadEndpoint, string finalizeEndpoint, string fileId)
        {
            using (var stream = File.OpenRead(filePath))
            using (var sha1 = SHA1.Create())
            using (var sha256 = SHA256.Create())
            {
                var sha1Hash = sha1.ComputeHash(stream);
                stream.Position = 0;
                var sha256Hash = sha256.ComputeHash(stream);
                return new FileUploadMetadata
                {
                    FilePath = filePath,
                    UploadEndpoint = uploadEndpoint,
                    FinalizeEndpoint = finalizeEndpoint,
                    FileId = fileId,
                    FileSize = stream.Length,
                    Sha1 = BitConverter.ToString(sha1Hash).Replace("-", string.Empty),
                    Sha256 = BitConverter.ToString(sha256Hash).Replace("-", string.Empty)
                };
            }
        }

        private async Task UploadAsync(FileUploadMetadata metadata,
            Func<FileUploadMetadata, ArraySegment<byte>, int, int, CancellationToken, Task> uploadChunk,
            Func<FileUploadMetadata, CancellationToken, Task> finalize,
            CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken).ConfigureAwait(false);
            int totalChunks = Math.Max(1, (int)((metadata.FileSize + ChunkSize - 1) / ChunkSize));
            _logger?.LogInformation($"Uploading {metadata.FilePath} in {totalChunks} chunk(s).");

            using (var stream = File.OpenRead(metadata.FilePath))
            {
                var buffer = new byte[ChunkSize];
                for (int chunkIndex = 0; chunkIndex < totalChunks; chunkIndex++)
                {
                    int read = 0;
                    int count;
                    while (read < ChunkSize && (count = await stream.ReadAsync(buffer, read, ChunkSize - read, cancellationToken).ConfigureAwait(false)) > 0)
                    {
                        read += count;
                    }
                    await uploadChunk(metadata, new ArraySegment<byte>(buffer, 0, read), chunkIndex, totalChunks, cancellationToken).ConfigureAwait(false);
                }
            }

            await finalize(metadata, cancellationToken).ConfigureAwait(false);
        }
    }
}
