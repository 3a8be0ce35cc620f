/*
 * Builds the SMS provider repository for ConfigMgr: PulseFactory's CreateInstance runs a heartbeat
 * check on each call and then invokes one of the two methods here, either the config API
 * repository or the direct SmsProviderConfigMgrRepository.
 */
using System;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;

namespace AlroRex.Factories;

/// <summary>
/// Chooses between the config API client and a direct SMS provider repository for ConfigMgr.
/// </summary>
public class SmsProviderFactory : PulseFactory<ISmsProviderRepository>
{
    public SmsProviderFactory(IServiceProvider serviceProvider, IHeartbeatClient heartbeatClient) : base(serviceProvider, heartbeatClient)
    {
    }

    public override ISmsProviderRepository CreateApiRepository()
    {
        var configMgrClient = _serviceProvider.GetRequiredService<IConfigMgrClient>();
        return new ApiConfigMgrRepository(configMgrClient);
    }

    /// <summary>
    /// Dependencies are resolved only on this path, so the API path never needs them registered;
    /// GetRequiredService throws if any of the three is missing.
    /// </summary>
    public override ISmsProviderRepository CreateDirectConnectionRepository()
    {
        var coreSettingsService = _serviceProvider.GetRequiredService<ICoreSettingsService>();
        var eventAggregator = _serviceProvider.GetRequiredService<IEventAggregator>();

        var loggerFactory = _serviceProvider.GetRequiredService<ILoggerFactory>();

        return new SmsProviderConfigMgrRepository(coreSettingsService, eventAggregator, loggerFactory);
    }
}
