/*
 * Provides the WSUS repository through PulseFactory. When the heartbeat answers, it returns
 * ApiWsusRepository over a resolved IWsusClient. Otherwise it returns SdkWsusRepository, built
 * from the HttpClient, the event aggregator and the settings service.
 */
using System;
using System.Net.Http;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;

namespace AlroRex.Factories;

public class WsusFactory : PulseFactory<IWsusRepository>
{

    private readonly HttpClient _httpClient;
    private readonly IEventAggregator _eventAggregator;
    private readonly ICoreSettingsService _coreSettingsService;

    public WsusFactory(IServiceProvider serviceProvider, IHeartbeatClient heartbeatClient, HttpClient httpClient, IEventAggregator eventAggregator) : base(serviceProvider, heartbeatClient)
    {
        _eventAggregator = eventAggregator;
        // This is resolved at construction, unlike the sibling factories that resolve inside the
        // direct builder. ICoreSettingsService must be registered even if only the API path is
        // used, or creating the factory throws.
        _coreSettingsService = serviceProvider.GetRequiredService<ICoreSettingsService>();
        _httpClient = httpClient;
    }

    public override IWsusRepository CreateApiRepository()
    {
        var wsusClient = _serviceProvider.GetRequiredService<IWsusClient>();
        return new ApiWsusRepository(wsusClient);
    }

    public override IWsusRepository CreateDirectConnectionRepository()
    {
        return new SdkWsusRepository(_httpClient, _eventAggregator, _coreSettingsService);
    }
}
