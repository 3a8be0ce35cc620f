using System;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers.Interfaces;

namespace AlroRex.Factories
{
    public class TokenProviderFactory : ITokenProviderFactory
    {
        private readonly IServiceProvider _serviceProvider;

        public TokenProviderFactory(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }
        /// <summary>Resolves the token provider registered for the concrete type <paramref name="tokenProviderType"/>.</summary>
        public IVelverenTokenProvider ResolveTokenProvider(Type tokenProviderType)
        {
            // The type must be registered as itself. GetRequiredService throws if it is missing,
            // and the cast throws if the type does not implement IVelverenTokenProvider.
            return (IVelverenTokenProvider)_serviceProvider.GetRequiredService(tokenProviderType);
        }
    }

    public class TokenProviderFactory<Param1Type> : ITokenProviderFactory<Param1Type>
    {
        private readonly IServiceProvider _serviceProvider;

        public TokenProviderFactory(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }

        /// <summary>
        /// Resolves the token provider registered for the concrete type passed in <paramref name="tokenProviderType"/>.
        /// </summary>
        public IVelverenTokenProvider<Param1Type> ResolveTokenProvider(Type tokenProviderType)
        {
            // This behaves like the non-generic version. The resolved service must implement
            // IVelverenTokenProvider of Param1Type, or the cast throws.
            return (IVelverenTokenProvider<Param1Type>)_serviceProvider.GetRequiredService(tokenProviderType);
        }
    }
}
