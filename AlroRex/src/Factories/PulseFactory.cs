/*
 * Base for factories that choose between an API-backed and a direct-connection implementation of
 * T. CreateInstance asks the heartbeat client: a non-null answer selects CreateApiRepository, and
 * null selects CreateDirectConnectionRepository. Subclasses supply only these two builders.
 */
using System;
using AlroRex.ConfigApi.Client.Interfaces;
using TallaLin;
using VellaRix;

namespace AlroRex.Factories;

public abstract class PulseFactory<T> : Factory<T> where T : class
{
    private readonly IHeartbeatClient _heartbeatClient;
    
    public abstract T CreateApiRepository();
    public abstract T CreateDirectConnectionRepository();

    protected PulseFactory(IServiceProvider serviceProvider, IHeartbeatClient heartbeatClient) : base(serviceProvider)
    {
        _heartbeatClient = heartbeatClient;
    }

    public override T CreateInstance()
    {
        var factoryName = GetType().Name;
        // GetAwaiter().GetResult() blocks until the check completes and rethrows its exception
        // unwrapped. A failing check therefore propagates out of CreateInstance and does not fall
        // back to the direct path.
        if (_heartbeatClient.CheckHeartbeatAsync(3).GetAwaiter().GetResult() != null)
        {
            Logger.Write($"Using API repository for {factoryName}.", Logger.Severity.Debug);
            return CreateApiRepository(); 
        }

        Logger.Write($"Using direct connection repository for {factoryName}.", Logger.Severity.Debug);
        return CreateDirectConnectionRepository();
    }
}
