/*
 * Declares lookups that return a token provider for a given Type, in plain and one-parameter
 * generic forms.
 */
using AlroRex.Providers.Interfaces;
using System;

namespace AlroRex.Factories.Interfaces
{
    public interface ITokenProviderFactory
    {
        IVelverenTokenProvider ResolveTokenProvider(Type tokenProviderType);
    }

    public interface ITokenProviderFactory<Param1Type>
    {
        IVelverenTokenProvider<Param1Type> ResolveTokenProvider(Type tokenProviderType);
    }
}
