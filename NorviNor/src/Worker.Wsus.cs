using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.UpdateServices.Administration;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Repositories.Interfaces;
using AlroRex.Settings;
using TordeNia;
using TordeNia.Internet;
using TordeNia.Wsus;
using NorviNor.Publishing;
using velveren.Logger;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace NorviNor
{
    /// <summary>
    /// The WSUS branch of a run: the catalog updates of the run's plan are prepared as signed CABs
    /// (CabPreparationService) while the consumers of Worker.CabPreparation publish each one to the update server.
    /// </summary>
    public partial class Worker : BackgroundService
    {
        private static readonly Regex CveIdPattern = new Regex(@"^CVE[-_ ]?(\d{4})[-_ ]?(\d{4,})$", RegexOptions.IgnoreCase | RegexOptions.Compiled);

        private readonly RepublishedUpdatesManager _republishedUpdatesMgr = new RepublishedUpdatesManager();
        private readonly ConcurrentDictionary<string, string> _compressedFiles = new ConcurrentDictionary<string, string>();

        private ICabPreparationService _cabPreparationService => _services.GetRequiredService<ICabPreparationService>();

        private IWsusCabPublisher Publisher => _services.GetRequiredService<IWsusCabPublisher>();

        /// <summary>The download addresses that this service reached; a firewall allow list is made from it.</summary>
        public WebDownloadCollection WebDomainList { get; } = new WebDownloadCollection();

        /// <summary>The last error of a WSUS publication, for the run's report.</summary>
        public string LastWsusErrorMessage { get; private set; }

        /// <summary>Payload addresses that served compressed content, with the compression used.</summary>
        public IReadOnlyDictionary<string, string> CompressedFiles => _compressedFiles;

        /// <summary>
        /// Publishes the planned updates to WSUS: up to the preparation service's parallelism CABs are
        /// prepared at once and as many consumers publish them. Returns the number published.
        /// </summary>
        internal int PublishToWsus(IReadOnlyList<Package> plan, Notificator notifier)
        {
            if (plan.Count == 0)
            {
                return 0;
            }

            var pending = plan.Select(package => new PendingWsusPublish(package, GetWsusProductFlags(package), null)).ToList();
            var activePublishes = new ConcurrentDictionary<Guid, Tuple<string, string, DateTime>>();
            var progressReporter = new WsusSyncProgressReporter(pending.Count, _logger);
            var consumerLock = new object();
            int completedPublishCount = 0;
            using (var cabQueue = new BlockingCollection<PreparedCab>())
            using (var downloader = _services.GetRequiredService<IFactory<IDownloader>>().CreateInstance())
            {
                Task[] consumers = StartCabConsumers(
                    Math.Max(1, _cabPreparationService.GetEffectiveParallelism()),
                    () => ConsumePreparedCabs(cabQueue, progressReporter, activePublishes, notifier, pending.Count, ref completedPublishCount, consumerLock));
                PrepareCabsAsync(pending, cabQueue, downloader, activePublishes).GetAwaiter().GetResult();
                Task.WaitAll(consumers);
            }

            return plan.Count(package => package.SuccessfullyPublished);
        }

        private ProductFlags GetWsusProductFlags(Package package) =>
            _coreSettingsService.GetProductFlags(ProductType.WsusUpdate, package.Source, package.MatchingSearchPattern.ProductId, null, package.MatchingSearchPattern.ConfigId);

        /// <summary>
        /// Clears the publish-now flags that this run's WSUS plan processed; a full run clears every
        /// WSUS product's flags.
        /// </summary>
        private void ClearWsusPublishNowFlags(SyncScope scope, IEnumerable<Package> plan)
        {
            lock (WorkerSharedLocks.PublishNowClear)
            {
                if (SyncRunScopePolicy.ShouldClearAllPublishNowFlags(scope))
                {
                    SynchronizationHelper.ResetAllWsusProductFlags(_coreSettingsService, PackageSource.VELVEREN);
                    SynchronizationHelper.ResetAllWsusProductFlags(_coreSettingsService, PackageSource.Customer);
                    return;
                }

                var processed = new List<ProductFlags>();
                AddProcessedPublishNowFlags(processed, plan, null, _coreSettingsService.GetAllProductsFlags().Where(flag => flag.ProductType == ProductType.WsusUpdate).ToList());
                processed.ForEach(flag => _coreSettingsService.UpdatePublishNowFlag(new PublishNowFlag(flag, false)));
            }
        }

        /// <summary>Writes the package's CVE ids as CVE-YYYY-NNNN, without blanks or repeats.</summary>
        internal static void FixCveFormat(ref Package package, VelverenLogger logger)
        {
            var ids = package.Sdp.CommonVulnerabilitiesIds;
            var fixedIds = ids
                .Where(id => !string.IsNullOrWhiteSpace(id))
                .Select(id => id.Trim())
                .Select(id => CveIdPattern.Match(id) is Match match && match.Success ? $"CVE-{match.Groups[1].Value}-{match.Groups[2].Value}" : id)
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();
            if (!fixedIds.SequenceEqual(ids))
            {
                logger?.LogDebug($"CVE ids of {package.Sdp.Title} rewritten: {string.Join(", ", ids)} -> {string.Join(", ", fixedIds)}");
                ids.Clear();
                ids.AddRange(fixedIds);
            }
        }

        /// <summary>
        /// A custom update installs through the script runner staged beside its payload: its installable
        /// item becomes a command line that starts the runner with the product's custom action arguments.
        /// </summary>
        internal static SoftwareDistributionPackage BuildCustomActionSdp(Package package, CoreSettings settings, VelverenLogger logger)
        {
            var sdp = package.Sdp;
            var original = sdp.InstallableItems[0];
            var item = new CommandLineItem
            {
                Id = original.Id,
                OriginalSourceFile = original.OriginalSourceFile,
                InstallBehavior = original.InstallBehavior,
                UninstallBehavior = original.UninstallBehavior,
                IsInstallableApplicabilityRule = original.IsInstallableApplicabilityRule,
                IsInstalledApplicabilityRule = original.IsInstalledApplicabilityRule,
                IsSupersededApplicabilityRule = original.IsSupersededApplicabilityRule,
                ApplicabilityMetadata = original.ApplicabilityMetadata,
                CommandLineExecutableName = SynchronizationHelper.requiredFiles[0],
                Arguments = new CustomActionArguments(ref package).GetCommandLine(),
            };
            item.Languages.AddRange(original.Languages);
            sdp.InstallableItems[0] = item;
            logger?.LogDebug($"{sdp.Title} installs through {item.CommandLineExecutableName} {item.Arguments}");
            return sdp;
        }

        private void RecordCompressedFile(string originUri, string decompressionAlgorithm)
        {
            _compressedFiles[originUri] = decompressionAlgorithm;
            _logger?.LogInformation($"{originUri} was served compressed ({decompressionAlgorithm}).");
        }

        private void ShowInWsusConsole(ref UpdateRevisionId revisionId)
        {
            _services.GetRequiredService<IWsusRepository>()
                .ChangeUpdateVisibility(new WsusUpdateDto { ID = revisionId.UpdateId, RevisionNumber = revisionId.RevisionNumber }, WsusUpdateVisibilityLevel.Show)
                .GetAwaiter().GetResult();
        }

        private void HandlePublishBinaryException(Exception ex, ref Notification notification)
        {
            Exception cause = ex is AggregateException aggregate ? aggregate.GetBaseException() : ex;
            _logger?.LogException($"while publishing {notification.Title} to WSUS", cause);
            LastWsusErrorMessage = cause.Message;
            notification.Status = PublishingResult.Failed;
            notification.Cause = Causes.PublicationFailed;
            notification.ErrorMessage = cause.Message;
        }

        private static Causes MapDownloadFailureCause(DownloadResult.Causes cause)
        {
            switch (cause)
            {
                case DownloadResult.Causes.DigestsMismatch:
                    return Causes.DigestFailed;
                case DownloadResult.Causes.LocalFileMissing:
                    return Causes.LocalFileMissing;
                case DownloadResult.Causes.PayloadSize:
                    return Causes.PayloadSizeUnderMin;
                default:
                    return Causes.DownloadFailed;
            }
        }

        /// <summary>Records the published update id against the product configuration it was published for.</summary>
        private void TryTrackWsusConfigurationIdentity(Package package, Guid updateId)
        {
            Guid? scopeId = package.MatchingSearchPattern.ConfigId;
            Guid? productId = package.MatchingSearchPattern.ProductId;
            var repository = _services.GetService<IProductConfigurationTrackingRepository>();
            if (!scopeId.HasValue || !productId.HasValue || repository == null)
            {
                return;
            }

            try
            {
                repository.AtomicUpdate(scopeId.Value, null, entry =>
                {
                    entry = entry ?? new ProductConfigurationTrackingEntry { ScopeId = scopeId.Value, ProductId = productId.Value, ProductType = ProductType.WsusUpdate, PackageSource = package.Source, ScopeName = package.MatchingSearchPattern.ConfigurationName };
                    if (entry.WsusUpdateId.HasValue && entry.WsusUpdateId.Value != updateId)
                    {
                        entry.WsusUpdateIdHistory.Add(entry.WsusUpdateId.Value);
                    }

                    entry.WsusUpdateId = updateId;
                    entry.LastUpdatedUtc = DateTime.UtcNow;
                    return entry;
                });
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"The WSUS update {updateId} of {package.Sdp.Title} was not recorded for its configuration: {ex.Message}");
            }
        }
    }
}
