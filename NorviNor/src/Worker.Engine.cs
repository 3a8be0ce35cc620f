using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using EventId = Microsoft.Extensions.Logging.EventId;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Scheduling;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TordeNia;
using TordeNia.Wsus;
using NorviNor.Publishing;
using velveren.Logger;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace NorviNor
{
    /// <summary>
    /// The sync engine: waits for the schedule or a manual request (WaitForNextRun), then runs
    /// (RunOnce) behind the licence check.
    /// </summary>
    public partial class Worker : BackgroundService
    {
        private static readonly TimeSpan SLEEP_TIME_SLICE = TimeSpan.FromSeconds(3);
        internal static readonly TimeSpan ChildShutdownTimeout = TimeSpan.FromSeconds(30);

        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ISyncScheduleService _syncScheduleService;
        private readonly ILicenseService _licenseService;
        private readonly IFactory<IWebProxy> _proxyFactory;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly IPublishingDispatcher _publishingDispatcher;
        private readonly IServiceProvider _services;
        private readonly VelverenLogger _logger;
        private readonly List<IDisposable> _subscriptions = new List<IDisposable>();
        private readonly List<Task> _childRuns = new List<Task>();
        private readonly List<SyncRunRequest> _parallelQueue = new List<SyncRunRequest>();
        private readonly CancellationManager _cancellationMgr = new CancellationManager();
        private readonly CancellationManager _loopCancellationMgr = new CancellationManager();
        private IReadOnlyList<SyncRunRequest> _pendingCatchUps = Array.Empty<SyncRunRequest>();
        private DateTime? _nextSyncDate;
        private bool _syncLoopErrorOccurred;
        private bool _awaitingUpgradeRestart;
        private volatile bool _runNow;
        private volatile bool _reloadSettings;
        private RunNowCommand _runNowCommand;

        public Worker(
            ICoreSettingsService coreSettingsService,
            ISyncScheduleService syncScheduleService,
            ILicenseService licenseService,
            IFactory<IWebProxy> proxyFactory,
            IFeatureManagerService featureManagerService,
            IPublishingDispatcher publishingDispatcher,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            IServiceProvider services)
        {
            _coreSettingsService = coreSettingsService;
            _syncScheduleService = syncScheduleService;
            _licenseService = licenseService;
            _proxyFactory = proxyFactory;
            _featureManagerService = featureManagerService;
            _publishingDispatcher = publishingDispatcher;
            _services = services;
            _logger = loggerFactory?.CreateInstance(nameof(Worker));
            _loggerFactory = loggerFactory;
            _syncResultRepository = services.GetService<AlroRex.Repositories.Interfaces.ISyncResultRepository>();
            _wsusAdministrationToolsChecker = services.GetService<IWsusAdministrationToolsChecker>();
            _settingsLockSlimProvider = services.GetService<TallaLin.Implementations.ReaderWriterLockSlimProvider<CoreSettings>>();
            Settings = _coreSettingsService.GetCoreSettings();

            // The Config API's service actions reach the engine through these commands.
            _subscriptions.Add(eventAggregator.Subscribe<RunNowCommand>(command =>
            {
                _runNowCommand = command;
                RunNow = true;
            }));
            _subscriptions.Add(eventAggregator.Subscribe<ReloadSettingsCommand>(_ => ReloadSettings = true));
            _subscriptions.Add(eventAggregator.Subscribe<PublishCvePatchesCommand>(_ => RunNow = true));
            _subscriptions.Add(eventAggregator.Subscribe<CertValidationEvent>(SendCertValidationAlert));
            _subscriptions.Add(eventAggregator.Subscribe<CancelSyncRunCommand>(OnCancelSyncRun));
            _eventAggregator = eventAggregator;
        }

        public bool RunNow { get => _runNow; set => _runNow = value; }
        public bool ReloadSettings { get => _reloadSettings; set => _reloadSettings = value; }
        public CoreSettings Settings { get; private set; }
        public TordeNia.Licensing.License CustomerLicense { get; private set; }
        public Uploader Uploader { get; private set; }
        public CancellationManager CancellationMgr => _cancellationMgr;
        public DateTime? NextSyncDate => _nextSyncDate;
        internal DateTime LastSelfUpgradeCheck { get; private set; } = DateTime.Now;
        internal DateTime LastPendingSelfUpgradeCheck { get; private set; } = DateTime.Now;

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            using (stoppingToken.Register(_loopCancellationMgr.RequestCancellation))
            {
                // Leaves the host's start path at once; the loop itself blocks between time slices.
                await Task.Yield();
                Uploader = new Uploader(_proxyFactory.CreateInstance());
                ReportCompletedSelfUpgrade();
                _nextSyncDate = _syncScheduleService.GetNextDueSchedule(DateTime.Now)?.NextSyncDate ?? _syncScheduleService.GetNextSyncDate();
                DateTime? missed = _syncScheduleService.GetMissedScheduledSync();
                if (missed.HasValue)
                {
                    // A slot passed while the service was down: catch it up on the first pass.
                    _pendingCatchUps = SyncRunRequest.CatchUpGroups(_syncScheduleService.GetDueSchedules(missed.Value));
                    if (_pendingCatchUps.Count == 0)
                    {
                        _pendingCatchUps = new[] { new SyncRunRequest(SyncScope.Full, Array.Empty<Guid>(), false, true) };
                    }

                    _nextSyncDate = DateTime.Now;
                    _logger?.LogInformation($"Missed scheduled sync of {missed.Value} detected; catching up.");
                }

                _logger?.LogInformation(_nextSyncDate.HasValue ? $"Next scheduled run: {_nextSyncDate.Value}" : "The schedule is set to never run.");
                SyncHub?.NotifySyncReset();
                await Task.Run(WaitForNextRun).ConfigureAwait(false);
            }
        }

        /// <summary>Stops the wait loop and any running sync; called by the service on stop.</summary>
        public void RequestShutdown()
        {
            _loopCancellationMgr.RequestCancellation();
            _cancellationMgr.RequestCancellation();
            _subscriptions.ForEach(subscription => subscription.Dispose());
        }

        internal static bool IsTimeToRun(DateTime? nextSyncDate, VelverenLogger logger)
        {
            bool due = nextSyncDate.HasValue && DateTime.Now >= nextSyncDate.Value;
            if (due)
            {
                logger?.LogDebug($"Scheduled sync of {nextSyncDate.Value} is due.");
            }

            return due;
        }

        private bool IsMultiScheduleEnabled() =>
            _featureManagerService?.GetFeatureEnablement(FeatureFlags.MultiSchedule).GetAwaiter().GetResult() == true;

        /// <summary>Due schedules run side by side when several schedules exist (multi-schedule).</summary>
        private bool IsParallelSyncEnabled() => IsMultiScheduleEnabled();

        /// <summary>
        /// The requests of one trigger: pending catch-ups first, then a manual run, then the due
        /// schedules grouped by policy. The manual flag is consumed here.
        /// </summary>
        private IReadOnlyList<SyncRunRequest> BuildScheduledRunRequests()
        {
            bool runNow = RunNow;
            RunNowCommand command = _runNowCommand;
            RunNow = false;
            _runNowCommand = null;
            IReadOnlyList<SyncRunRequest> requests;
            if (runNow && command?.ScheduleId != null)
            {
                SyncScheduleEntry entry = _syncScheduleService.GetAllSchedules().FirstOrDefault(schedule => schedule.Id == command.ScheduleId.Value);
                requests = entry != null ? new[] { SyncRunRequest.ManualSchedule(entry) } : new[] { SyncRunRequest.FullRun(true) };
            }
            else
            {
                requests = IsParallelSyncEnabled()
                    ? SyncRunRequest.ResolveParallel(runNow, _pendingCatchUps, _syncScheduleService.GetDueSchedules(DateTime.Now))
                    : SyncRunRequest.ResolveSerial(runNow, _pendingCatchUps, _syncScheduleService.GetDueSchedules(DateTime.Now));
            }

            if (!runNow)
            {
                _pendingCatchUps = Array.Empty<SyncRunRequest>();
            }

            foreach (var request in requests)
            {
                request.SelectiveSync = runNow && command != null && command.SelectiveSync;
                request.RequestedBy = command?.RequestedBy;
                request.CorrelationId = command?.CorrelationId;
                ReportQueued(request);
            }

            return requests;
        }

        private void DispatchParallelRuns()
        {
            lock (_parallelQueue)
            {
                _parallelQueue.AddRange(BuildScheduledRunRequests());
            }

            PumpParallelQueue();
        }

        /// <summary>
        /// Starts each queued request whose time has come as a child run; a request that may not
        /// overlap waits while another run is active.
        /// </summary>
        private void PumpParallelQueue()
        {
            lock (_parallelQueue)
            {
                _childRuns.RemoveAll(run => run.IsCompleted);
                foreach (var request in _parallelQueue.ToList())
                {
                    if (request.NotBeforeLocal.HasValue && request.NotBeforeLocal.Value > DateTime.Now)
                    {
                        continue;
                    }

                    if (request.SkipIfOverlapping && WorkerSharedLocks.ActiveRuns > 0)
                    {
                        continue;
                    }

                    _parallelQueue.Remove(request);
                    _childRuns.Add(Task.Run(() => RunOnce(request)));
                }
            }
        }

        private void CascadeShutdownToChildren() => _cancellationMgr.RequestCancellation();

        private async Task WaitForChildRunsAsync(TimeSpan timeout, CancellationToken cancellationToken)
        {
            Task[] running;
            lock (_parallelQueue)
            {
                running = _childRuns.Where(run => !run.IsCompleted).ToArray();
            }

            if (running.Length > 0)
            {
                await Task.WhenAny(Task.WhenAll(running), Task.Delay(timeout, cancellationToken)).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// One sync run. It stops when the licence is not active; otherwise it publishes to each
        /// target that the licence and the run's scope allow, then moves the schedule on. A failed
        /// run is retried once, 15 minutes later. Every run, a refused one too, ends with its
        /// result row, its end entries and its reports, all from the run's one notifier.
        /// </summary>
        internal void RunOnce(SyncRunRequest request)
        {
            if (!ReportStarted(request))
            {
                return;
            }

            // The reports' header names who asked for the run and the schedules that triggered it.
            var notifier = new AlroRex.Notifications.Notificator(Settings, Uploader, _loggerFactory)
            {
                UserName = request.RequestedBy,
                ScheduleContext = string.Join(", ", GetTriggeredSchedules(request.TriggerScheduleIds).Select(schedule => schedule.Name))
            };
            int countOnEnter = WorkerSharedLocks.EnterRun();
            var stopwatch = Stopwatch.StartNew();
            DateTime startUtc = DateTime.UtcNow;
            bool isSyncFailed = false;
            string trigger = request.RunNow ? "Manual" : "Scheduled";
            string correlationId = request.CorrelationId ?? request.RequestId.ToString();
            SyncScope scope = null;
            SyncRunSummary summary = null;
            string errorMessage = null;
            try
            {
                if (request.SelectiveSync)
                {
                    trigger = $"Manual (selective, {_coreSettingsService.GetSelectiveSyncProducts().Count} items)";
                }

                RecordSyncStart(request.RequestedBy, trigger, correlationId);
                _logger?.LogInformation($"Synchronization started (request {request.RequestId}, RunNow={request.RunNow}, CatchUp={request.IsCatchUp}, attempt {request.Attempt}, sole run: {WorkerSharedLocks.IsSoleRun(countOnEnter)}).");

                CustomerLicense = _licenseService.GetLicense().GetAwaiter().GetResult();
                if (CustomerLicense == null || !CustomerLicense.IsActive)
                {
                    string reason = CustomerLicense == null
                        ? "no licence could be read"
                        : $"{CustomerLicense.FailedReason} {CustomerLicense.GetStatusDescription()}".Trim();
                    errorMessage = $"Synchronization stopped: the licence is not active ({reason}).";
                    _logger?.LogWarning(errorMessage);
                    WriteEventLog(errorMessage, EventLogEntryType.Warning, VelverenEventIds.LicenseProblem);
                    isSyncFailed = true;
                    if (CustomerLicense?.FailedReason.HasFlag(LicenseValidationFailureTypes.Suspended) == true)
                    {
                        notifier.SendLicenseSuspendedMessage(CustomerLicense);
                    }
                    else if (CustomerLicense?.FailedReason.HasFlag(LicenseValidationFailureTypes.Expired) == true && !CustomerLicense.FailedReason.HasFlag(LicenseValidationFailureTypes.Invalid_ID))
                    {
                        notifier.SendLicenseExpiredMessage(CustomerLicense);
                    }
                    return;
                }

                if (CustomerLicense.FailedReason.HasFlag(LicenseValidationFailureTypes.At_Risk))
                {
                    notifier.SendLicenseAtRiskMessage(CustomerLicense);
                }

                SelectiveSync = request.SelectiveSync;
                SynchronizationHelper.ResetCustomAppContentPreflight();
                notifier.SetNetworkReachability(_services.GetService<IEndpointReachabilityService>()?.LastReport);
                scope = SyncRunScopePolicy.ResolveEffectiveScope(request.Scope, IsMultiScheduleEnabled(), request.RunNow, request.SelectiveSync, request.IsManualScheduleRun);
                summary = new SyncRunSummary(scope, request.TriggerScheduleIds);
                var enabledFeatures = Enum.GetValues(typeof(FeatureFlags)).Cast<FeatureFlags>()
                    .Where(feature => _featureManagerService.GetFeatureEnablement(feature).GetAwaiter().GetResult());
                var targets = _publishingDispatcher.GetEnabledTargets(new PublishGate(CustomerLicense, enabledFeatures))
                    .Where(target => SyncRunScopePolicy.ShouldProcessTarget(scope, target))
                    .ToList();
                _logger?.LogInformation(targets.Count == 0
                    ? "No publishing target is enabled by the licence and the run's scope."
                    : $"Publishing targets of this run: {string.Join(", ", targets)}.");
                var packageService = _services.GetService<IPackageService>();
                AutoEnrollFromConfigMgrScan(scope, packageService, notifier);
                foreach (var target in targets)
                {
                    _cancellationMgr.CancellationToken.ThrowIfCancellationRequested();
                    var candidates = packageService?.GetPackages(ProductTypeOf(target)) ?? new List<Package>();
                    var scoped = SyncScopePackageFilter.Instance.Filter(candidates, scope, request.PriorityOptions, _logger);
                    if (request.SelectiveSync)
                    {
                        NarrowToPublishNowProducts(scoped, null, ProductTypeOf(target));
                    }

                    var plan = _publishingDispatcher.OrderForPublishing(target, scoped);
                    var missingContent = SynchronizationHelper.PreflightCustomAppContent(plan, _services.GetService<IVelverenCloudCatalogService>(), _services.GetService<IVelverenStorageService>(), _cancellationMgr.CancellationToken, _logger);
                    packageService?.MarkProductsWithMissingCloudContent(missingContent.Where(problem => problem.ProductId.HasValue).Select(problem => problem.ProductId.Value).ToList());
                    summary.RecordCandidatePackages(target, candidates.Count, plan.Count);
                    _logger?.LogInformation($"{target}: {plan.Count} of {candidates.Count} catalog packages are in this run's scope.");
                    if (target == PublishingTarget.Wsus)
                    {
                        int published = PublishToWsus(plan, notifier);
                        summary.ForTarget(target).Published += published;
                        summary.ForTarget(target).Failed += plan.Count - published;
                        ClearWsusPublishNowFlags(scope, plan);
                    }

                    if (target == PublishingTarget.Intune)
                    {
                        summary.ForTarget(target).Published += PublishToIntune(scope, request.PriorityOptions, notifier);
                    }
                }

                // ConfigMgr's software update point picks up what this run published to WSUS.
                if (SyncRunScopePolicy.ShouldTriggerSupSync(scope, Settings.LaunchConfigManagerSupSync && summary.ForTarget(PublishingTarget.Wsus).Published > 0))
                {
                    ConfigMgrSUPSyncLauncher.LaunchConfigMgrSUPSync(_services.GetRequiredService<IConfigMgrService>(), false);
                }

                _syncScheduleService.SetLastSyncDate(request.TriggerScheduleIds.Count > 0 ? request.TriggerScheduleIds : null);
                SendTelemetry().GetAwaiter().GetResult();
                ReportPublisherStatisticsRefreshed();
            }
            catch (OperationCanceledException) when (_cancellationMgr.IsCancellationRequested)
            {
                _logger?.LogWarning("Synchronization cancelled.");
            }
            catch (Exception ex)
            {
                isSyncFailed = true;
                errorMessage = ex.Message;
                _logger?.LogException("while synchronizing", ex);
                if (request.Attempt < SyncRunRequest.MaxAttempts)
                {
                    var retry = request.CreateRetry(DateTime.Now);
                    _pendingCatchUps = _pendingCatchUps.Concat(new[] { retry }).ToList();
                    _logger?.LogInformation($"The run will be retried after {retry.NotBeforeLocal}.");
                }
            }
            finally
            {
                WorkerSharedLocks.ExitRun();
                _nextSyncDate = _syncScheduleService.GetNextDueScheduleAfterRun(DateTime.Now, request.TriggerScheduleIds)?.NextSyncDate
                                ?? _syncScheduleService.GetNextSyncDate(true);
                _logger?.LogInformation($"End of synchronization{(isSyncFailed ? " (failed)" : string.Empty)} after {stopwatch.Elapsed:hh\\:mm\\:ss}.");
                ReportCompleted(request, isSyncFailed, errorMessage);
                PersistSyncResult(startUtc, DateTime.UtcNow, trigger, scope, summary, notifier, isSyncFailed);
                RecordSyncEnd(request.RequestedBy, trigger, correlationId, isSyncFailed, notifier, stopwatch.Elapsed);
                using (notifier)
                {
                    GenerateReports(notifier, request.SelectiveSync, CustomerLicense);
                }
            }
        }

        private static ProductType ProductTypeOf(PublishingTarget target) =>
            target == PublishingTarget.Wsus ? ProductType.WsusUpdate
            : target == PublishingTarget.ConfigMgr ? ProductType.ConfigMgrApp
            : ProductType.IntuneApp;

        /// <summary>Logs the pairs of schedules that use the same resource in the next days.</summary>
        private void LogScheduleConflicts()
        {
            var conflicts = SyncScheduleConflictDetector.Detect(
                _syncScheduleService.GetActiveSchedules(),
                _syncScheduleService,
                new Dictionary<Guid, TimeSpan>(),
                DateTime.Now,
                SyncScheduleConflictDetector.DefaultHorizon);
            foreach (var conflict in conflicts)
            {
                _logger?.LogWarning($"Schedules '{conflict.ScheduleNameA}' and '{conflict.ScheduleNameB}' overlap on {string.Join(", ", conflict.SharedResources)}.");
            }
        }

        private bool IsAwaitingUpgradeRestart() => _awaitingUpgradeRestart;

        private void SelfUpgrade()
        {
            LastSelfUpgradeCheck = DateTime.Now;
            var selfUpdateService = _services.GetService<ISelfUpdateService>();
            if (selfUpdateService != null && CustomerLicense != null && CustomerLicense.IsActive
                && selfUpdateService.PerformScheduledUpgrade(Settings.AllowPreviewBuilds, CustomerLicense.SelfUpgradeRing))
            {
                _awaitingUpgradeRestart = true;
                _logger?.LogInformation("A self-upgrade was started; syncs wait for the service restart.");
            }
        }

        private void CheckForPendingSelfUpgrade()
        {
            LastPendingSelfUpgradeCheck = DateTime.Now;
            var selfUpdateService = _services.GetService<ISelfUpdateService>();
            if (selfUpdateService != null && selfUpdateService.CheckForPendingSelfUpgrade(Settings.AllowPreviewBuilds))
            {
                _logger?.LogInformation("A self-upgrade is pending.");
            }
        }

        /// <summary>Tests the WSUS database connection with the service account (custom command 130).</summary>
        public bool TestSqlConnection()
        {
            try
            {
                bool result = _services.GetRequiredService<IWsusService>()
                    .TestSqlConnection(new WsusSqlConnectionTestRequestDto(true, null, null)).GetAwaiter().GetResult();
                _logger?.LogInformation($"SQL connection test as the service account: {(result ? "succeeded" : "failed")}.");
                return result;
            }
            catch (Exception ex)
            {
                _logger?.LogException("while testing the SQL connection as the service account", ex);
                return false;
            }
        }

        /// <summary>Tests the connection to an SMS provider with the service account (custom command 131).</summary>
        public bool TestSccmConnection(string smsProviderName)
        {
            try
            {
                var configMgrService = _services.GetRequiredService<IConfigMgrService>();
                configMgrService.EnsureConnection(smsProviderName, null, null);
                bool result = configMgrService.IsConnected();
                _logger?.LogInformation($"ConfigMgr connection test to {smsProviderName} as the service account: {(result ? "succeeded" : "failed")}.");
                return result;
            }
            catch (Exception ex)
            {
                _logger?.LogException($"while testing the ConfigMgr connection to {smsProviderName} as the service account", ex);
                return false;
            }
        }

        private void WriteEventLog(string message, EventLogEntryType type, EventId eventId)
        {
            try
            {
                if (EventLog.SourceExists("Worker"))
                {
                    EventLog.WriteEntry("Worker", message, type, eventId.Id);
                }
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"Event log entry {eventId.Id} not written: {ex.Message}");
            }
        }

        public override void Dispose()
        {
            _subscriptions.ForEach(subscription => subscription.Dispose());
            base.Dispose();
        }
    }
}
