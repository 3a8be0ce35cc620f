/*
 * Supplies the configuration-manager component repository for PulseFactory, which calls one of
 * these two overrides after its heartbeat check. The API override wraps the resolved
 * IConfigMgrClient, and the direct override builds a WmiConfigMgrComponentManager. Services are
 * resolved on every call, so each CreateInstance yields a new repository.
 */
using System;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;

namespace AlroRex.Factories;

public class ConfigMgrComponentManagerFactory : PulseFactory<IConfigMgrComponentRepository>
{
    public ConfigMgrComponentManagerFactory(IServiceProvider serviceProvider, IHeartbeatClient heartbeatClient) : base(serviceProvider, heartbeatClient)
    {
    }

    public override IConfigMgrComponentRepository CreateApiRepository()
    {
        // GetRequiredService throws InvalidOperationException when IConfigMgrClient is not
        // registered, so a missing client surfaces here and not later inside the repository.
        var configMgrCLient = _serviceProvider.GetRequiredService<IConfigMgrClient>();
        return new ApiConfigMgrComponentRepository(configMgrCLient);
    }

    /// <summary>
    /// Dependencies are resolved only on this path, so the API path never needs the settings
    /// service, event aggregator or logger factory registered.
    /// </summary>
    public override IConfigMgrComponentRepository CreateDirectConnectionRepository()
    {
        var coreSettingsService = _serviceProvider.GetRequiredService<ICoreSettingsService>();
        var eventAggregator = _serviceProvider.GetRequiredService<IEventAggregator>();
        var loggerFactory = _serviceProvider.GetRequiredService<ILoggerFactory>();
        
        return new WmiConfigMgrComponentManager(coreSettingsService, eventAggregator, loggerFactory);
    }
}
