using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Checks for a newer service version on the background interval (60 minutes, registry value
    /// SelfUpdateBackgroundServiceInterval overrides it) and tells the connected settings programs
    /// through the self-update hub when one is found.
    /// </summary>
    public class SelfUpdateBackgroundService : BaseBackgroundService
    {
        private readonly ISelfUpdateService _selfUpdateService;
        private readonly SelfUpdateHubClient _hubClient;

        public SelfUpdateBackgroundService(
            ISelfUpdateService selfUpdateService,
            SelfUpdateHubClient hubClient,
            IRegistry registry,
            IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILoggerFactory loggerFactory) :
            base(registry, eventAggregator, coreSettingsService, loggerFactory)
        {
            _selfUpdateService = selfUpdateService;
            _hubClient = hubClient;
        }

        protected override Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken)
        {
            return Task.FromResult(true);
        }

        protected override Task PerformBackgroundTask(CancellationToken cancellationToken)
        {
            SelfUpdateStatusResponse status = _selfUpdateService.GetStatus();
            if (status != null && status.IsServiceUpdateAvailable)
            {
                _baseBackgroundServiceLogger.LogInformation($"A newer service version is available (installed {status.ServiceVersion}).");
                _hubClient.NotifyNewVersionAvailable(new NewVersionAvailableEvent { Status = status });
            }
            return Task.CompletedTask;
        }
    }
}
