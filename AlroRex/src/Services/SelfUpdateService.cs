using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Services.Interfaces;
using TordeNia;
using System;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;
using Updater = AlroRex.SelfUpdater.SelfUpdater;

namespace AlroRex.Services
{
    /// <summary>
    /// Self-upgrade of the service on top of <see cref="Updater"/>: the published versions, the
    /// signed installer of a release and its launch through msiexec, one launch at a time (<see cref="SelfUpdateLaunchCoordinator"/>). A scheduled upgrade waits for
    /// its ring's phased-rollout delay, in days after the release's timestamp.
    /// </summary>
    public class SelfUpdateService : ISelfUpdateService
    {
        private readonly IFactory<IDownloader> _downloaderFactory;
        private readonly ICertificateValidationManager _certificateValidator;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly SelfUpdateHubClient _hubClient;
        private readonly VelverenLogger _logger;
        private readonly Random _random = new Random();

        public SelfUpdateService(
            IFactory<IDownloader> downloaderFactory,
            ICertificateValidationManager certificateValidator,
            ICoreSettingsService coreSettingsService,
            SelfUpdateHubClient hubClient,
            ILoggerFactory loggerFactory)
        {
            _downloaderFactory = downloaderFactory;
            _certificateValidator = certificateValidator;
            _coreSettingsService = coreSettingsService;
            _hubClient = hubClient;
            _logger = loggerFactory?.CreateInstance(nameof(SelfUpdateService));
        }

        private bool AllowPreviewBuilds => _coreSettingsService.GetCoreSettings()?.AllowPreviewBuilds ?? false;

        /// <summary>Downloads the published version list.</summary>
        private Updater CreateUpdater() => new Updater(_downloaderFactory.CreateInstance(), _certificateValidator);

        public Version GetCurrentServiceVersion() => Updater.GetCurrentVersion();

        public AvailableReleases GetLatestVersions() => CreateUpdater().LatestVersions;

        public bool IsNewerVersionAvailable()
        {
            bool available = CreateUpdater().IsNewerVersionAvailable(AllowPreviewBuilds, false);
            Updater.SetLastCheckDate();
            return available;
        }

        public SelfUpdateStatusResponse GetStatus()
        {
            Updater updater = CreateUpdater();
            bool allowPreview = AllowPreviewBuilds;
            AvailableReleases releases = updater.LatestVersions;
            bool available = updater.IsNewerVersionAvailable(allowPreview, false);
            Updater.SetLastCheckDate();
            return new SelfUpdateStatusResponse
            {
                ServiceVersion = updater.CurrentVersion.ToString(),
                LatestProductionVersion = releases.ProductionVersionNumber?.ToString(),
                LatestPreviewVersion = releases.PreviewVersionNumber?.ToString(),
                LatestInternalPreviewVersion = releases.InternalPreviewVersionNumber?.ToString(),
                LatestPrivatePreviewVersion = releases.PrivatePreviewVersionNumber?.ToString(),
                MinimumVersion = releases.MinimumVersion?.ToString(),
                IsServiceUpdateAvailable = available,
                IsPreviewEnabled = allowPreview,
                LastCheckUtc = DateTime.UtcNow,
                IsUpdateInProgress = GetNextVersion() != null
            };
        }

        public void DownloadInstaller(ReleaseType releaseType, string destinationPath)
        {
            _downloaderFactory.CreateInstance().DownloadFile(new Uri(GetInstallerUrl(releaseType)), destinationPath);
            // An installer that fails the signature check is never handed on.
            if (!_certificateValidator.ValidateFileSignature(destinationPath))
            {
                File.Delete(destinationPath);
                throw new InvalidDataException("The downloaded service installer is not trusted.");
            }
        }

        public async Task<string> DownloadInstallerToTempFileAsync(ReleaseType releaseType)
        {
            string path = Path.Combine(Path.GetTempPath(), $"RallaTix-Publishing-Service-{Guid.NewGuid():N}.msi");
            await Task.Run(() => DownloadInstaller(releaseType, path)).ConfigureAwait(false);
            return path;
        }

        public bool ApplyServiceUpdate(string msiPath)
        {
            if (!SelfUpdateLaunchCoordinator.TryAcquire(_logger, out string logFilePath, out var lease, out string failureReason))
            {
                _logger?.LogWarning($"The service update was not started: {failureReason}");
                return false;
            }

            using (lease)
            {
                var startInfo = new ProcessStartInfo("MsiExec.exe",
                    $"/i {Updater.QuotePathIfRequired(msiPath)} /qn /L*V {Updater.QuotePathIfRequired(logFilePath)}");
                _logger?.LogInformation($"Starting the service update: {startInfo.FileName} {startInfo.Arguments}");
                try
                {
                    Process.Start(startInfo);
                    return true;
                }
                catch
                {
                    lease.MarkLaunchNotStarted();
                    throw;
                }
            }
        }

        public ServiceUpdateResponse RequestServiceUpdate(ServiceUpdateRequest request)
        {
            AvailableReleases releases = GetLatestVersions();
            string targetVersion = (request.ReleaseType == ReleaseType.InternalPreview ? releases.InternalPreviewVersionNumber
                : request.ReleaseType == ReleaseType.Preview ? releases.PreviewVersionNumber
                : releases.ProductionVersionNumber)?.ToString();
            string installerPath = DownloadInstallerToTempFileAsync(request.ReleaseType).GetAwaiter().GetResult();

            _hubClient?.NotifyServiceUpdateStarting(new ServiceUpdateStartingEvent { TargetVersion = targetVersion, InitiatedBy = request.RequestedBy });
            bool started = ApplyServiceUpdate(installerPath);
            return new ServiceUpdateResponse
            {
                Accepted = started,
                Message = started ? "The service update was started; the service restarts during the update." : "Another installation is in progress.",
                TargetVersion = targetVersion
            };
        }

        public bool PerformScheduledUpgrade(bool allowPreviewBuilds, int selfUpgradeRing)
        {
            Updater updater = CreateUpdater();
            Updater.SetLastCheckDate();
            if (!updater.IsNewerVersionAvailable(allowPreviewBuilds, false))
            {
                return false;
            }

            AvailableReleases releases = updater.LatestVersions;
            // Without a ring or a rollout timestamp the upgrade is not phased.
            if (selfUpgradeRing >= 0 && releases.Timestamp != DateTime.MinValue)
            {
                DateTime plannedUtc = Updater.HasPendingSelfUpgradeDate()
                    ? Updater.GetPendingSelfUpgradeDate()
                    : releases.Timestamp.AddDays(_random.Next(releases.GetMinDelay(selfUpgradeRing), releases.GetMaxDelay(selfUpgradeRing) + 1));
                if (plannedUtc > DateTime.UtcNow)
                {
                    Updater.SetPendingSelfUpgradeDate(plannedUtc);
                    _logger?.LogInformation($"The self-upgrade of ring {selfUpgradeRing} is planned for {plannedUtc:u}.");
                    return false;
                }
            }

            updater.Upgrade(allowPreviewBuilds, false);
            return true;
        }

        public bool CheckForPendingSelfUpgrade(bool allowPreviewBuilds)
        {
            if (!Updater.HasPendingSelfUpgradeDate() || Updater.GetPendingSelfUpgradeDate() > DateTime.UtcNow)
            {
                return false;
            }

            Updater updater = CreateUpdater();
            if (!updater.IsNewerVersionAvailable(allowPreviewBuilds, false))
            {
                Updater.DeletePendingSelfUpgradeDate();
                return false;
            }

            updater.Upgrade(allowPreviewBuilds, false);
            return true;
        }

        public void UntagRegistryForAutoUpgrade() => Updater.UntagRegistryForAutoUpgrade();

        public string GetLastCheckDate() => Updater.GetLastCheckDate();

        public Version GetNextVersion() => Updater.GetNextVersion();

        private static string GetInstallerUrl(ReleaseType releaseType)
        {
            switch (releaseType)
            {
                case ReleaseType.InternalPreview:
                    return LicenseBaseUri + "downloads/publishingservice/RallaTix-Publishing-Service-InternalPreview.msi";
                case ReleaseType.Preview:
                    return LicenseBaseUri + "downloads/publishingservice/RallaTix-Publishing-Service-Preview.msi";
                default:
                    return LicenseBaseUri + "downloads/publishingservice/RallaTix-Publishing-Service.msi";
            }
        }
    }
}
