/*
 * Resolves IIntuneRepository from the service provider on every call, so the instance's lifetime
 * follows its registration; GetRequiredService throws if none is registered.
 */
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Repositories.Interfaces;
using System;

namespace AlroRex.Factories;

public class IntuneRepositoryFactory(IServiceProvider serviceProvider) : Factory<IIntuneRepository>(serviceProvider)
{
    public override IIntuneRepository CreateInstance()
    {
        return _serviceProvider.GetRequiredService<IIntuneRepository>();
    }
}
