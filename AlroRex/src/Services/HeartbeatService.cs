using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using Microsoft.Extensions.Options;
using TallaLin.Interfaces;
using System;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// How often the service reports that it is alive.
    /// </summary>
    public class HeartbeatOptions
    {
        public TimeSpan HeartbeatInterval { get; set; } = TimeSpan.FromHours(4);
    }

    /// <summary>
    /// Sends the usage heartbeat once every <see cref="HeartbeatOptions.HeartbeatInterval"/>
    /// (registry value HeartbeatServiceInterval, in minutes, overrides it).
    /// </summary>
    public class HeartbeatService : BaseBackgroundService
    {
        private readonly IUsageService _usageService;

        public HeartbeatService(
            IUsageService usageService,
            IOptions<HeartbeatOptions> options,
            IRegistry registry,
            IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILoggerFactory loggerFactory) :
            base(registry, eventAggregator, coreSettingsService, loggerFactory,
                () => (int)options.Value.HeartbeatInterval.TotalMinutes)
        {
            _usageService = usageService;
        }

        protected override Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken)
        {
            return Task.FromResult(true);
        }

        protected override async Task PerformBackgroundTask(CancellationToken cancellationToken)
        {
            TelemetrySendOutcome outcome = await _usageService.SendHeartbeatAsync(DateTime.UtcNow).ConfigureAwait(false);
            _baseBackgroundServiceLogger.LogDebug($"Heartbeat sent: {outcome}");
        }
    }
}
