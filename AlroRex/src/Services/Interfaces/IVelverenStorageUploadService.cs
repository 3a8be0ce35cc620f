/*
 * Uploads files for three trigger event types: a multi-file upload given as a zip file, a single
 * file, and an additional file. Each takes its event, a local path and a cancellation token.
 */
using AlroRex.Events;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

public interface IVelverenStorageUploadService : IVelverenCloudService<IApiClient, IVelverenTokenProvider>, IVelverenCloudService
{
    Task UploadMultiFile(TriggerMultiFileUploadEvent multiFileUploadEvent, string zipFile, System.Threading.CancellationToken cancellationToken);

    Task UploadSingleFile(TriggerSingleFileUploadEvent fileUploadEvent, string filePath, System.Threading.CancellationToken cancellationToken);

    Task UploadAdditionalFile(TriggerAdditionalFileUploadEvent fileUploadEvent, string filePath, System.Threading.CancellationToken cancellationToken);
}
