/*
 * Supplies the configuration-manager database repository for PulseFactory. When the heartbeat
 * answers, it returns ConfigMgrApiDbRepository over the resolved IConfigMgrClient. Otherwise it
 * returns ConfigMgrSqlDbRepository, built from the settings service and IRegistry.
 */
using System;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;

namespace AlroRex.Factories;

public class ConfigMgrDbFactory : PulseFactory<IConfigMgrDbRepository>
{
    public ConfigMgrDbFactory(IServiceProvider serviceProvider, IHeartbeatClient heartbeatClient) : base(serviceProvider, heartbeatClient)
    {
    }
    public override IConfigMgrDbRepository CreateApiRepository()
    {
        var configMgrClient = _serviceProvider.GetRequiredService<IConfigMgrClient>();
        return new ConfigMgrApiDbRepository(configMgrClient);
    }

    public override IConfigMgrDbRepository CreateDirectConnectionRepository()
    {
        // These two services are resolved only when the heartbeat check fails, so a run that
        // always reaches the API never touches them.
        var coreSettingsService = _serviceProvider.GetRequiredService<ICoreSettingsService>();
        var registry = _serviceProvider.GetRequiredService<IRegistry>();
        
        return new ConfigMgrSqlDbRepository(coreSettingsService, registry);
    }
}
