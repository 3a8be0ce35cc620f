using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net.Reachability;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.Services
{
    /// <summary>
    /// Probes every one of <see cref="RequiredNetworkEndpoints"/> that the current settings need
    /// (the cloud endpoints when a cloud connection is configured, the timestamp server when the
    /// default one is used), through the configured proxy, and keeps the last report.
    /// </summary>
    public class EndpointReachabilityService : IEndpointReachabilityService
    {
        private readonly IEndpointProbe _probe;
        private readonly IFactory<IWebProxy> _proxyFactory;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly VelverenLogger _logger;

        public EndpointReachabilityService(
            IEndpointProbe probe,
            IFactory<IWebProxy> proxyFactory,
            ICoreSettingsService coreSettingsService,
            ILoggerFactory loggerFactory)
        {
            _probe = probe;
            _proxyFactory = proxyFactory;
            _coreSettingsService = coreSettingsService;
            _logger = loggerFactory?.CreateInstance(nameof(EndpointReachabilityService));
        }

        public EndpointReachabilityReport LastReport { get; private set; }

        public async Task<EndpointReachabilityReport> RunAsync(CancellationToken cancellationToken)
        {
            CoreSettings settings = _coreSettingsService.GetCoreSettings();
            IWebProxy proxy = _proxyFactory.CreateInstance();
            var report = new EndpointReachabilityReport
            {
                CheckedAtUtc = DateTime.UtcNow,
                ServerName = Environment.MachineName,
                ProxyUsed = proxy != null
            };

            foreach (NetworkEndpoint endpoint in RequiredNetworkEndpoints)
            {
                EndpointReachabilityResult result = IsRequired(endpoint, settings)
                    ? await _probe.ProbeAsync(endpoint.Uri, proxy, cancellationToken).ConfigureAwait(false)
                    : new EndpointReachabilityResult
                    {
                        Host = endpoint.Host,
                        Port = endpoint.Port,
                        Scheme = endpoint.Scheme,
                        Status = EndpointReachabilityStatus.Skipped,
                        Detail = "Not used with the current settings"
                    };
                result.Reason = endpoint.Reason;
                result.Category = endpoint.Category;
                result.IsCritical = endpoint.IsCritical;
                report.Results.Add(result);
            }

            LastReport = report;
            if (report.HasFailures)
            {
                _logger?.LogWarning(report.Summary);
            }
            else
            {
                _logger?.LogInformation(report.Summary);
            }
            return report;
        }

        private static bool IsRequired(NetworkEndpoint endpoint, CoreSettings settings)
        {
            switch (endpoint.Requirement)
            {
                case EndpointRequirement.CloudConnected:
                    return settings != null && settings.IsCloudConfigured();
                case EndpointRequirement.Timestamping:
                    return settings == null || settings.UseDefaultTimestampServer;
                default:
                    return true;
            }
        }
    }

    /// <summary>
    /// Runs the endpoint reachability check on the background interval (60 minutes, registry
    /// value EndpointReachabilityBackgroundServiceInterval overrides it).
    /// </summary>
    public class EndpointReachabilityBackgroundService : BaseBackgroundService
    {
        private readonly IEndpointReachabilityService _reachabilityService;

        public EndpointReachabilityBackgroundService(
            IEndpointReachabilityService reachabilityService,
            TallaLin.Interfaces.IRegistry registry,
            AlroRex.Events.IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILoggerFactory loggerFactory) :
            base(registry, eventAggregator, coreSettingsService, loggerFactory)
        {
            _reachabilityService = reachabilityService;
        }

        protected override Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken)
        {
            return Task.FromResult(true);
        }

        protected override Task PerformBackgroundTask(CancellationToken cancellationToken)
        {
            return _reachabilityService.RunAsync(cancellationToken);
        }
    }
}
