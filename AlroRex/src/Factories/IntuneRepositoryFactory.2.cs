/*
 * Hands out IIntuneRepository instances by resolving the registered service from the provider held
 * by the base class.
 */
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Repositories.Interfaces;
using System;

namespace AlroRex.Factories
{
    public class IntuneRepositoryFactory : Factory<IIntuneRepository>
    {
        public IntuneRepositoryFactory(IServiceProvider serviceProvider) : base(serviceProvider) {
        }

        public override IIntuneRepository CreateInstance() {
            // Throws when no registration exists.
            return _serviceProvider.GetRequiredService<IIntuneRepository>();
        }
    }
}
