using Microsoft.AspNet.SignalR;
using Microsoft.Owin;
using Newtonsoft.Json.Serialization;

using Owin;

using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.Server;
using AlroRex.Factories;

using System;
using System.Net;
using System.Web.Http;
using System.Web.Http.Filters;
using System.Diagnostics;
using System.Web.Http.Dispatcher;

using System.Net.Http;
using System.Net.Http.Headers;

using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using TallaLin.Interfaces;

namespace AlroRex.ConfigApi
{
    /// <summary>
    /// Startup configuration for the Config API HTTP server.
    /// Integrates with ASP.NET Core's service provider to resolve dependencies.
    /// </summary>
    public class ConfigApiServerStartup
    {
        private readonly IServiceProvider _serviceProvider;

        /// <summary>
        /// Creates a new Config API server startup.
        /// </summary>
        /// <param name="serviceProvider">The ASP.NET Core service provider to use for dependency resolution.</param>
        public ConfigApiServerStartup(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }

        /// <summary>
        /// Configures the OWIN application with Web API and SignalR.
        /// </summary>
        /// <param name="builder">The OWIN application builder.</param>
        public void Configuration(IAppBuilder builder)
        {
            // Configure the HTTP listener for Windows Integrated Authentication (Negotiate) alongside anonymous access
            var listener = (System.Net.HttpListener)builder.Properties["System.Net.HttpListener"];
            // Negotiate and Anonymous are both enabled. Identity is present only when the client
            // negotiates, so authorization is left to later filters.
            listener.AuthenticationSchemes = AuthenticationSchemes.Negotiate | AuthenticationSchemes.Anonymous;

            // Add the remote-access guard middleware first so remote requests can be rejected before controller authorization runs.
            // We resolve services from the ASP.NET Core service provider.
            var registry = _serviceProvider.GetRequiredService<IRegistry>();
            // Order matters. The remote-access guard runs before origin validation, and both run
            // before Web API and SignalR, so rejected requests never reach controllers or hubs.
            // GetService returns null when no logger factory is registered, and the origin
            // middleware tolerates a null factory.
            builder.Use(typeof(RemoteAccessGuardMiddleware), registry, _serviceProvider.GetService<ILoggerFactory>());
            builder.Use(typeof(OriginValidationMiddleware), _serviceProvider.GetService<ILoggerFactory>());

            // Configure Web API
            var config = new HttpConfiguration();
            // Read and write [Serializable] types (CoreSettings) by their properties, as the clients' JsonConvert does.
            ((DefaultContractResolver)config.Formatters.JsonFormatter.SerializerSettings.ContractResolver).IgnoreSerializableAttribute = true;

            // Override the default controller activator to resolve controllers from ASP.NET Core's service provider
            config.Services.Replace(
                typeof(IHttpControllerActivator),
                new ServiceProviderControllerActivator(_serviceProvider));

            // Set the dependency resolver for filters and other Web API services
            config.DependencyResolver = new Server.DefaultDependencyResolver(_serviceProvider);

            // Configure attribute-based routing
            config.MapHttpAttributeRoutes();

            // A global filter, so it applies to every attribute-routed action.
            config.Filters.Add(new ReadOnlyUiSessionAuthorizationFilter());

            // Register the audit message handler. Services that are not registered resolve to null.
            config.MessageHandlers.Add(new AuditDelegatingHandler(
                _serviceProvider.GetService(typeof(AlroRex.Audit.IAuditService)) as AlroRex.Audit.IAuditService,
                _serviceProvider.GetService(typeof(ILoggerFactory)) as ILoggerFactory));

            // ConfigureSwagger is not called here. Because of [Conditional], calls to it are
            // compiled only in DEBUG builds.
            ConfigureRoutes(config);

            // Configure SignalR hubs
            ConfigureSignalR(builder);

            // Use Web API middleware
            builder.UseWebApi(config);

        }

        [Conditional("DEBUG")]
        private void ConfigureSwagger(HttpConfiguration config)
        {
            SwaggerConfigurator.EnableSwagger(config);
        }

        private void ConfigureSignalR(IAppBuilder builder)
        {
            var hubConfiguration = CreateHubConfiguration();
            // SignalR is mapped before UseWebApi, so the /VelverenRealtime path is handled before
            // Web API sees the request.
            builder.MapSignalR("/VelverenRealtime", hubConfiguration);
            // These are global settings, applied after the route is mapped. SignalR requires
            // KeepAlive to be no more than one third of DisconnectTimeout (10s vs 30s here).
            GlobalHost.Configuration.ConnectionTimeout = TimeSpan.FromSeconds(110);
            GlobalHost.Configuration.DisconnectTimeout = TimeSpan.FromSeconds(30);
            GlobalHost.Configuration.KeepAlive = TimeSpan.FromSeconds(10);
        }

        private void ConfigureRoutes(HttpConfiguration config)
        {
            SwaggerConfigurator.ConfigureRoutes(config);
        }

        internal static HubConfiguration CreateHubConfiguration()
        {
            var hubConfiguration = new HubConfiguration();

            // Hub exception details are not sent to clients. A HubException message, like the one
            // in UiSessionHub, still is.
            hubConfiguration.EnableDetailedErrors = false;

            hubConfiguration.EnableJSONP = false;

            return hubConfiguration;
        }
    }
}
