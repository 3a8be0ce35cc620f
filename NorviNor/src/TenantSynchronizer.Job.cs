using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using AlroRex;
using AlroRex.ConfigApi.Client;
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Publishing.Intune;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;
using Quartz;
using Task = System.Threading.Tasks.Task;
using static PelbeFen.Enums;

namespace NorviNor
{
    /// <summary>
    /// One tenant's Intune publishing, run once as a Quartz job handed out by
    /// <see cref="TenantSynchronizerFactory"/>. The Worker reads <see cref="Result"/> afterwards.
    /// </summary>
    public partial class TenantSynchronizer : IJob
    {
        private readonly Tenant _tenant;
        private readonly CoreSettings _settings;
        private readonly TenantPackagesToProcess _packagesToProcess;
        private readonly TenantEncryptionInfo _encryptionInfo;
        private readonly Notificator _notifier;
        private readonly IIntuneRepository _intuneService;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly IApplicableArchitectureService _applicableArchitectureService;
        private readonly IVelverenCloudCatalogService _velverenCatalogService;
        private readonly IVelverenStorageService _velverenStorageService;
        private readonly IProductConfigurationTrackingRepository _productConfigurationTrackingRepository;
        private readonly WorkerSyncHubClient _workerSyncHubClient;
        private readonly IDownloader _downloadMgr;
        private readonly ICertificateValidationManager _certificateValidator;
        private readonly ILoggerFactory _loggerFactory;
        private readonly VelverenLogger _logger;
        private readonly CancellationToken _cancellationToken;
        private readonly List<Win32LoBApp> _allPublishedPackages = new List<Win32LoBApp>();

        public TenantSynchronizer(Tenant tenant, CoreSettings settings, TenantPackagesToProcess packagesToProcess, TenantEncryptionInfo encryptionInfo,
            Notificator notifier, IIntuneRepository intuneService, ICoreSettingsService coreSettingsService, IFeatureManagerService featureManagerService,
            IApplicableArchitectureService applicableArchitectureService, IVelverenCloudCatalogService velverenCatalogService,
            IVelverenStorageService velverenStorageService, IProductConfigurationTrackingRepository productConfigurationTrackingRepository,
            WorkerSyncHubClient workerSyncHubClient, IDownloader downloadMgr, ICertificateValidationManager certificateValidator,
            ILoggerFactory loggerFactory, CancellationToken cancellationToken)
        {
            _tenant = tenant;
            _settings = settings;
            _packagesToProcess = packagesToProcess;
            _encryptionInfo = encryptionInfo;
            _notifier = notifier;
            _intuneService = intuneService;
            _coreSettingsService = coreSettingsService;
            _featureManagerService = featureManagerService;
            _applicableArchitectureService = applicableArchitectureService;
            _velverenCatalogService = velverenCatalogService;
            _velverenStorageService = velverenStorageService;
            _productConfigurationTrackingRepository = productConfigurationTrackingRepository;
            _workerSyncHubClient = workerSyncHubClient;
            _downloadMgr = downloadMgr;
            _certificateValidator = certificateValidator;
            _loggerFactory = loggerFactory;
            _logger = loggerFactory?.CreateInstance(nameof(TenantSynchronizer));
            _cancellationToken = cancellationToken;
            Result = new SynchronizationResult { TenantId = tenant.Id };
        }

        public SynchronizationResult Result { get; }

        /// <summary>
        /// An extra folder that receives a copy of each detection script: the value
        /// DetectionScriptAdditionalPath of the service's registry key, empty when not set.
        /// </summary>
        private static string DetectionScriptAdditionalPath
        {
            get
            {
                using (var key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service", false))
                {
                    return key?.GetValue("DetectionScriptAdditionalPath") as string;
                }
            }
        }

        private async Task UpdateIntuneApplication(IIntuneRepository intuneService, Package newIntuneApp, ProductFlags currentFlags, Win32LoBApp replacedIntuneApp,
            Notificator notifier, FileInfo cachedPayloadFile = null)
        {
            _logger?.LogInformation($"Updating Intune application: {replacedIntuneApp.displayName} with {newIntuneApp.Sdp.Title} [{newIntuneApp.Sdp.PackageId}]");
            await UploadIntuneApplication(intuneService, IntuneObjectType.Application, newIntuneApp, currentFlags, replacedIntuneApp, notifier, cachedPayloadFile).ConfigureAwait(false);
        }

        private async Task UpdateIntuneCustomApplication(IIntuneRepository intuneService, Package newIntuneApp, ProductFlags currentFlags, Win32LoBApp replacedIntuneApp,
            Notificator notifier, FileInfo cachedPayloadFile = null)
        {
            _logger?.LogInformation($"Updating Intune custom application: {replacedIntuneApp.displayName} with {newIntuneApp.Sdp.Title} [{newIntuneApp.Sdp.PackageId}]");
            await UploadIntuneApplication(intuneService, IntuneObjectType.CustomApplication, newIntuneApp, currentFlags, replacedIntuneApp, notifier, cachedPayloadFile).ConfigureAwait(false);
        }

        /// <summary>The product's own return codes, for the ones with a code.</summary>
        private static Win32LobAppReturnCode[] GetCustomerReturnCodes(List<ReturnCodeEntry> returnCodes) =>
            returnCodes.Where(entry => entry.Code.HasValue).Select(entry => new Win32LobAppReturnCode
            {
                returnCode = entry.Code.Value,
                type = entry.Type == ReturnCodeType.Success ? Win32LobAppReturnCode.Win32LobAppReturnCodeType.success
                    : entry.Type == ReturnCodeType.Retry ? Win32LobAppReturnCode.Win32LobAppReturnCodeType.retry
                    : entry.Type == ReturnCodeType.HardReboot ? Win32LobAppReturnCode.Win32LobAppReturnCodeType.hardReboot
                    : entry.Type == ReturnCodeType.SoftReboot ? Win32LobAppReturnCode.Win32LobAppReturnCodeType.softReboot
                    : Win32LobAppReturnCode.Win32LobAppReturnCodeType.failed
            }).ToArray();

        /// <summary>The configured maximum run time; without one, the replaced app's, else 120 minutes.</summary>
        private static int ResolveWin32MaxRunTime(Win32LoBApp replacedIntuneObj, PublishingOptions publishingOptions) =>
            publishingOptions.MaxRunTime ?? replacedIntuneObj?.installExperience?.maxRunTimeInMinutes ?? 120;

        private static bool ResolveCopyRequirements(PublishingOptions options, ProductType productType) =>
            productType == ProductType.IntuneApp ? options.CopyRequirementsApplications : options.CopyRequirementsUpdates;

        private static bool ResolveCopyAssignments(PublishingOptions options, ProductType productType) =>
            productType == ProductType.IntuneApp ? options.CopyAssignmentsApplications : options.CopyAssignmentsUpdates;

        private static bool ResolveCopyDependencies(PublishingOptions options, ProductType productType) =>
            productType == ProductType.IntuneApp ? options.CopyDependenciesApplications : options.CopyDependenciesUpdates;

        private static bool ResolveDeleteAssignments(PublishingOptions options, ProductType productType) =>
            productType == ProductType.IntuneApp ? options.DeleteAssignmentsApplications : options.DeleteAssignmentsUpdates;

        /// <summary>The published updates that the package supersedes (in its configuration) and that carry rule tags.</summary>
        private List<Win32LoBApp> GetSupersededUpdatesWithAdrGuid(Package package, List<Win32LoBApp> publishedUpdates)
        {
            var superseded = package.Sdp.SupersededPackages ?? new List<Guid>();
            return publishedUpdates.Where(app => IntuneADRHelper.ExtractADRGuid(app.notes).Any()
                && Guid.TryParse(package.Source == PackageSource.VELVEREN
                    ? IntuneSynchronizationHelper.ExtractFirstUpdateGuid(app.notes, _logger)
                    : IntuneSynchronizationHelper.ExtractFirstCustomUpdateGuid(app.notes, _logger), out var publishedId)
                && superseded.Any(id => IntuneConfigurationIdentityResolver.IsSupersededMatch(id, package.MatchingSearchPattern.ConfigId, publishedId)))
                .ToList();
        }

        /// <summary>
        /// Connects to the tenant, reads its published Win32 apps once, warns of an expiring secret,
        /// publishes the enabled update kinds (catalog, then custom), then resumes and cleans the
        /// postponed binaries.
        /// </summary>
        public async Task Execute(IJobExecutionContext context)
        {
            try
            {
                _logger?.LogInformation($"Synchronizing Intune tenant {_tenant.AuthenticationSettings.FriendlyName}");
                await _intuneService.Connect(_tenant.Id).ConfigureAwait(false);
                if (Guid.TryParse(_intuneService.GetEntraTenantId(), out var entraTenantId))
                {
                    Result.AzureTenantId = entraTenantId;
                }

                _allPublishedPackages.AddRange(await _intuneService.GetApplicationListAsync("$filter=isOf('microsoft.graph.win32LobApp')").ConfigureAwait(false));
                NotifyOnSecretExpiration();
                if (_tenant.EnableUpdatesPublishing)
                {
                    await ProcessIntuneUpdates(_packagesToProcess.UpdatesToPublish, PackageSource.VELVEREN, _notifier).ConfigureAwait(false);
                    await ProcessIntuneUpdates(_packagesToProcess.CustomUpdatesToPublish, PackageSource.Customer, _notifier).ConfigureAwait(false);
                }

                await ProcessAllPostponedIntuneBinaries(_notifier).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                Result.LastIntuneUpdatesErrorMessage = ex.Message;
                _logger?.LogException($"while synchronizing Intune tenant {_tenant.Id}", ex);
            }
            finally
            {
                Result.LastSync = DateTime.Now;
            }
        }
    }
}
