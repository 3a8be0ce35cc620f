/*
 * Base factory that builds a T with ActivatorUtilities.CreateInstance. The caller's parameter
 * fills the matching constructor argument, and the stored service provider supplies the rest.
 * CreateInstance is virtual, so subclasses can change how T is built.
 */
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Factories.Interfaces;
using System;

namespace AlroRex.Factories
{
    public abstract class ParameterizedFactory<T, TParam> : IFactory<T, TParam> where T : class
    {
        protected readonly IServiceProvider _serviceProvider;
        protected ParameterizedFactory(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }

        public virtual T CreateInstance(TParam param)
        {
            return ActivatorUtilities.CreateInstance<T>(_serviceProvider, param);
        }
    }

}
