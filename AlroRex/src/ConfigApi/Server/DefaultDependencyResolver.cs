/*
 * Adapts a Microsoft.Extensions.DependencyInjection service provider to the Web API resolver
 * interface. The root resolver hands out child resolvers from BeginScope, each wrapping a fresh
 * service scope, and every lookup goes to whichever provider the instance holds.
 */
using System;
using System.Collections.Generic;
using System.Web.Http.Dependencies;
using Microsoft.Extensions.DependencyInjection;

namespace AlroRex.ConfigApi.Server
{
    public class DefaultDependencyResolver : IDependencyResolver
    {
        private readonly IServiceProvider _serviceProvider;
        private readonly IServiceScope _scope;

        public DefaultDependencyResolver(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }

        /// <summary>
        /// Resolves from the scope's own provider and keeps the scope so that Dispose can release
        /// it.
        /// </summary>
        private DefaultDependencyResolver(IServiceScope scope)
            : this(scope.ServiceProvider)
        {
            _scope = scope;
        }

        public IDependencyScope BeginScope()
        {
            // Create a new scope for each Web API request
            return new DefaultDependencyResolver(_serviceProvider.CreateScope());
        }

        public object GetService(Type serviceType)
        {
            return _serviceProvider.GetService(serviceType);
        }

        public IEnumerable<object> GetServices(Type serviceType)
        {
            return _serviceProvider.GetServices(serviceType);
        }

        /// <summary>
        /// Only a resolver made by BeginScope holds a scope, so disposing the root resolver
        /// releases nothing.
        /// </summary>
        public void Dispose()
        {
            if (_scope != null)
            {
                _scope.Dispose();
            }
        }
    }
}
