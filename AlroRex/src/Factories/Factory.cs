/*
 * Base for the container-backed factories: it keeps the service provider for derived classes and,
 * unless CreateInstance is overridden, builds T through ActivatorUtilities, which fills
 * constructor parameters from that provider.
 */
using AlroRex.Factories.Interfaces;
using Microsoft.Extensions.DependencyInjection;
using System;

namespace AlroRex.Factories
{
    public abstract class Factory<T> : IFactory<T> where T : class
    {
        protected readonly IServiceProvider _serviceProvider;

        protected Factory(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }

        public virtual T CreateInstance()
        {
            return (T)ActivatorUtilities.CreateInstance(_serviceProvider, typeof(T));
        }
    }
}
