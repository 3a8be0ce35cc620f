using System;
using System.Net.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Dispatcher;

namespace AlroRex.ConfigApi.Server
{
    /// <summary>
    /// Custom IHttpControllerActivator that resolves controllers from an IServiceProvider (ASP.NET Core's service provider).
    /// This bridges Web API 2's dependency injection system with ASP.NET Core's service provider.
    /// </summary>
    public class ServiceProviderControllerActivator : IHttpControllerActivator
    {
        private readonly IServiceProvider _serviceProvider;

        /// <summary>
        /// Creates a new controller activator bound to the specified service provider.
        /// </summary>
        /// <param name="serviceProvider">The ASP.NET Core service provider used to resolve controller instances.</param>
        /// <exception cref="ArgumentNullException">Thrown when serviceProvider is null.</exception>
        public ServiceProviderControllerActivator(IServiceProvider serviceProvider)
        {
            // Fails at startup rather than on the first request.
            _serviceProvider = serviceProvider ?? throw new ArgumentNullException(nameof(serviceProvider));
        }

        /// <summary>
        /// Creates a controller instance by resolving the controller type from the service provider.
        /// </summary>
        /// <param name="request">The HTTP request message.</param>
        /// <param name="controllerDescriptor">The controller descriptor.</param>
        /// <param name="controllerType">The controller type to resolve.</param>
        /// <returns>The resolved controller instance.</returns>
        public IHttpController Create(HttpRequestMessage request, HttpControllerDescriptor controllerDescriptor, Type controllerType)
        {
            // Any type that is not registered, or that resolves to something other than an
            // IHttpController, ends up here. Controllers must be registered in the container
            // explicitly, because Web API's default activation is replaced.
            var controller = _serviceProvider.GetService(controllerType) as IHttpController;
            if (controller == null)
            {
                throw new InvalidOperationException(
                    $"Unable to resolve controller type '{controllerType.FullName}' from the service provider. " +
                    "Make sure the controller is registered in the DI container using AddControllersAsServices().");
            }
            return controller;
        }
    }
}
