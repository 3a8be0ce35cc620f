using AlroRex.ConfigMgr;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Resiliency;
using AlroRex.Services.Interfaces;
using TordeNia.ConfigMgr;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// Runs the migration file uploads the hub queues: finds the content folder of the requested
    /// deployment type in the local migration store and uploads the installer (single file), the
    /// whole folder as a zip (multi file) or the named files (additional files) to cloud storage.
    /// A failure is retried, and dead-lettered on the final attempt.
    /// </summary>
    public class MigrationUploadService : IMigrationUploadService
    {
        private readonly AppMigrationDbHelper _appMigrationDbHelper;
        private readonly IVelverenStorageUploadService _storageUploadService;
        private readonly VelverenLogger _logger;

        public MigrationUploadService(AppMigrationDbHelper appMigrationDbHelper, IVelverenStorageUploadService storageUploadService, ILoggerFactory loggerFactory)
        {
            _appMigrationDbHelper = appMigrationDbHelper;
            _storageUploadService = storageUploadService;
            _logger = loggerFactory.CreateInstance("AppMigrationService");
        }

        public Task<InboxProcessResult> UploadSingleFileAsync(TriggerSingleFileUploadEvent fileUploadEvent, bool isFinalAttempt, CancellationToken cancellationToken)
        {
            return RunAsync(fileUploadEvent.ApplicationUniqueId, fileUploadEvent.DeploymentTypeUniqueId, isFinalAttempt, cancellationToken, async content =>
            {
                var installer = content.Files?.FirstOrDefault()
                    ?? throw new FileNotFoundException($"The content of deployment type {fileUploadEvent.DeploymentTypeUniqueId} holds no file.");
                await _storageUploadService.UploadSingleFile(fileUploadEvent, Path.Combine(content.Location, installer.Name), cancellationToken).ConfigureAwait(false);
            });
        }

        public Task<InboxProcessResult> UploadMultiFileAsync(TriggerMultiFileUploadEvent fileUploadEvent, bool isFinalAttempt, CancellationToken cancellationToken)
        {
            return RunAsync(fileUploadEvent.ApplicationUniqueId, fileUploadEvent.DeploymentTypeUniqueId, isFinalAttempt, cancellationToken, async content =>
            {
                string zipFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".zip");
                try
                {
                    using (var zip = new ZipArchive(File.Create(zipFile), ZipArchiveMode.Create))
                    {
                        foreach (var file in Directory.GetFiles(content.Location, "*", SearchOption.AllDirectories))
                        {
                            var entry = zip.CreateEntry(file.Substring(content.Location.Length).TrimStart('\\', '/').Replace('\\', '/'));
                            using (var source = File.OpenRead(file))
                            using (var target = entry.Open())
                            {
                                source.CopyTo(target);
                            }
                        }
                    }
                    await _storageUploadService.UploadMultiFile(fileUploadEvent, zipFile, cancellationToken).ConfigureAwait(false);
                }
                finally
                {
                    File.Delete(zipFile);
                }
            });
        }

        public Task<InboxProcessResult> UploadAdditionalFileAsync(TriggerAdditionalFileUploadEvent fileUploadEvent, bool isFinalAttempt, CancellationToken cancellationToken)
        {
            return RunAsync(fileUploadEvent.ApplicationId, fileUploadEvent.DeploymentTypeId, isFinalAttempt, cancellationToken, async content =>
            {
                foreach (var fileName in fileUploadEvent.FileNames ?? new string[0])
                {
                    await _storageUploadService.UploadAdditionalFile(fileUploadEvent, Path.Combine(content.Location, fileName), cancellationToken).ConfigureAwait(false);
                }
            });
        }

        private async Task<InboxProcessResult> RunAsync(string applicationId, string deploymentTypeId, bool isFinalAttempt, CancellationToken cancellationToken, Func<CMContent, Task> upload)
        {
            try
            {
                var application = await _appMigrationDbHelper.GetApplicationAsync(applicationId, cancellationToken).ConfigureAwait(false);
                var content = application?.DeploymentTypes?
                    .FirstOrDefault(dt => dt.Id != null && (dt.Id.ToString() == deploymentTypeId || dt.Id.ToModelNameString() == deploymentTypeId))?
                    .Installer?.Contents?.FirstOrDefault(c => !string.IsNullOrEmpty(c.Location));
                if (content == null)
                {
                    return InboxProcessResult.Fail($"No content was found for deployment type {deploymentTypeId} of application {applicationId}.");
                }

                await upload(content).ConfigureAwait(false);
                return InboxProcessResult.Success();
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while uploading the migration content of deployment type {deploymentTypeId}", ex);
                return isFinalAttempt ? InboxProcessResult.Fail(ex.Message) : InboxProcessResult.Retry(ex.Message);
            }
        }
    }
}
