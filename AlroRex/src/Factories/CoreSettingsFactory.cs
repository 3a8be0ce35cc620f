/*
 * Picks the store behind core settings. When the heartbeat answers, it returns
 * ApiCoreSettingsRepository over the settings config API client. Otherwise it returns an
 * XmlCoreSettingsRepository.
 */
using System;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using TallaLin.Implementations;
using VellaRix;
using AlroRex.Settings;

namespace AlroRex.Factories;

public class CoreSettingsFactory : PulseFactory<ICoreSettingsRepository>
{
    public CoreSettingsFactory(IServiceProvider serviceProvider, IHeartbeatClient heartbeatClient) : base(serviceProvider, heartbeatClient)
    {
    }

    public override ICoreSettingsRepository CreateApiRepository()
    {
        var coreSettingsApiClient = _serviceProvider.GetRequiredService<ISettingsConfigApiClient>();
        return new ApiCoreSettingsRepository(coreSettingsApiClient);
    }

    public override ICoreSettingsRepository CreateDirectConnectionRepository()
    {
        // The lock provider comes from the container and is not created here. Every XML repository
        // built by this factory therefore gets whatever instance the container hands out, and
        // shares that instance's locking.
        var repository = _serviceProvider.GetRequiredService<ReaderWriterLockSlimProvider<CoreSettings>>();
        return new XmlCoreSettingsRepository(repository);
    }
}
