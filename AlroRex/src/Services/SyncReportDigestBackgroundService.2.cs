/*
 * Each time the base class invokes PerformBackgroundTask, this service first checks the
 * MultiSchedule feature flag and then, if the core settings select the Daily sync report mode,
 * asks the digest report service to send the daily digest if it is due. The precondition check
 * always passes and no events are subscribed, so the flag and the report mode are the only gates
 * on each pass.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Reporting;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    public class SyncReportDigestBackgroundService : BaseBackgroundService
    {
        private readonly ISyncDigestReportService _syncDigestReportService;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly VelverenLogger _logger;

        public SyncReportDigestBackgroundService(
            ISyncDigestReportService syncDigestReportService,
            IFeatureManagerService featureManagerService,
            IRegistry registry,
            IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILoggerFactory loggerFactory)
            : base(registry, eventAggregator, coreSettingsService, loggerFactory, () => 60)
        {
            _syncDigestReportService = syncDigestReportService;
            _featureManagerService = featureManagerService;
            // The logger stays null when no factory is supplied, and every use goes through ?., so
            // a missing factory does not stop the service.
            _logger = loggerFactory?.CreateInstance(nameof(SyncReportDigestBackgroundService));
        }

        protected override Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken)
        {
            return Task.FromResult(true);
        }

        protected override async Task PerformBackgroundTask(CancellationToken cancellationToken)
        {
            // The flag is read again on every pass rather than once at construction.
            var isEnabled = await IsEnabled(cancellationToken).ConfigureAwait(false);
            if (!isEnabled)
            {
                return;
            }

            var settings = _coreSettingsService.GetCoreSettings();
            if (settings.SyncReportMode == SyncReportMode.Daily)
            {
                // Local time is passed in, and the digest service decides whether the daily digest
                // is due.
                _syncDigestReportService.SendDailyDigestIfDue(DateTime.Now);
            }
        }

        /// <summary>
        /// Left empty because this service reacts to no events.
        /// </summary>
        protected override void SubscribeToEvents(CancellationToken cancellationToken)
        {
        }

        private async Task<bool> IsEnabled(CancellationToken cancellationToken)
        {
            try
            {
                return await _featureManagerService
                    .GetFeatureEnablement(FeatureFlags.MultiSchedule)
                    .ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"Unable to evaluate MultiSchedule feature flag for sync digest: {ex.Message}");
                return false;
            }
        }
    }
}
