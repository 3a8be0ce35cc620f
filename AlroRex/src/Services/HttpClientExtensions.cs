/*
 * Registers typed HttpClient instances with the dependency injection container and builds their
 * configuration from small builder steps: Accept, API-key and Authorization headers, base address,
 * and the choice of primary message handler. The Add… methods are the entry points. Each chains
 * With… steps onto an IHttpClientBuilder, so the settings run whenever the factory builds a client
 * or its primary handler, not at registration. ConfigurePrimaryHttpMessageHandler replaces any
 * earlier primary handler, so only the last handler step in a chain takes effect. Config API and
 * remote UI routing both use IsServiceInstalledLocally to choose between talking to localhost
 * directly and going through a remote endpoint or proxy.
 */
using Microsoft.Extensions.DependencyInjection;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigMgr;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Providers.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TorriLor;
using velveren.Logger.Extensions;
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.ServiceProcess;

namespace AlroRex.Services
{
    public static class HttpClientExtensions
    {
        public static IHttpClientBuilder Accepts(this IHttpClientBuilder builder, MediaTypeWithQualityHeaderValue mediaType, bool clear = true)
        {
            return builder.ConfigureHttpClient(httpClient =>
            {
                if (clear)
                {
                    httpClient.DefaultRequestHeaders.Accept.Clear();
                }
                httpClient.DefaultRequestHeaders.Accept.Add(mediaType);
            });
        }

        /// <summary>
        /// Transient typed client that sends the fixed Authorization header, adds the cloud API key
        /// when one is configured, and routes through the proxy-aware handler.
        /// </summary>
        public static void AddAnonymousHttpClient<TServiceInterface, TServiceImplementation>(this IServiceCollection services) where TServiceInterface : class where TServiceImplementation : class, TServiceInterface
        {
            services
                .AddHttpClient<TServiceInterface, TServiceImplementation>()
                .WithSimpleAuthHeader()
                .WithCloudApiKey()
                .WithProxy();
        }

        /// <summary>
        /// Registers an HttpClient for the License API, routed through the configured proxy
        /// without following redirects automatically.
        /// </summary>
        public static void AddLicenseApiClient<TServiceInterface, TServiceImplementation>(this IServiceCollection services)
            where TServiceInterface : class
            where TServiceImplementation : class, TServiceInterface
        {
            // Only the proxy handler is set here, with auto-redirect turned off; no API key or
            // Authorization header is added.
            services
                .AddHttpClient<TServiceInterface, TServiceImplementation>()
                .WithProxy(false);
        }

        /// <summary>
        /// Same configuration as the parameterless overload, but the interface can be registered
        /// with a non-transient lifetime through AddTypedHttpClient.
        /// </summary>
        public static void AddAnonymousHttpClient<TServiceInterface, TServiceImplementation>(this IServiceCollection services, ServiceLifetime lifetime) where TServiceInterface : class where TServiceImplementation : class, TServiceInterface
        {
            AddTypedHttpClient<TServiceInterface, TServiceImplementation>(services, lifetime, (builder) => builder.WithSimpleAuthHeader().WithCloudApiKey().WithProxy());
        }

        public static void AddProxiedHttpClient<TServiceInterface, TServiceImplementation>(this IServiceCollection services, ServiceLifetime lifetime = ServiceLifetime.Transient)
            where TServiceInterface : class
            where TServiceImplementation : class, TServiceInterface
        {
            // Proxy only; with the default Transient lifetime this is a plain typed-client
            // registration.
            AddTypedHttpClient<TServiceInterface, TServiceImplementation>(services, lifetime, (builder) => builder.WithProxy());
        }

        public static void AddAuthenticatedHttpClient<TServiceInterface, TServiceImplementation>(this IServiceCollection services) where TServiceInterface : class where TServiceImplementation : class, TServiceInterface
        {
            // Unlike the anonymous variant, no Authorization header is set; only the cloud API key
            // and the proxy handler are applied.
            services
                .AddHttpClient<TServiceInterface, TServiceImplementation>()
                .WithCloudApiKey()
                .WithProxy();
        }

        public static void AddConfigApiHttpClient<TServiceInterface, TServiceImplementation>(this IServiceCollection services, TimeSpan? transportTimeout = null) where TServiceInterface : class
            where TServiceImplementation : class, TServiceInterface
        {
            // Every request passes through UiSessionHeaderHandler before it reaches the primary
            // handler chosen by WithRemoteUiProxy.
            services
                .AddHttpClient<TServiceInterface, TServiceImplementation>()
                .ConfigureHttpClient((serviceProvider, httpClient) =>
                {
                    var registry = serviceProvider.GetRequiredService<IRegistry>();
                    ResolveConfigApiEndpoint(registry, out var localService, out var protocol, out var host, out var port);
                    var baseAddress = $"{protocol}://{host}:{port}/";
                    serviceProvider.GetService<ILoggerFactory>()?.CreateInstance("ConfigApiHttpClient")?.LogDebug($"ConfigApiHttpClient BaseAddress set to {baseAddress}");
                    httpClient.BaseAddress = new Uri(baseAddress);
                    // Clearing first makes JSON the only Accept value, whatever earlier
                    // configuration added.
                    httpClient.DefaultRequestHeaders.Accept.Clear();
                    httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                    // A null transportTimeout gives the 60-second default; the timeout covers the
                    // whole request, including every handler in the pipeline.
                    httpClient.Timeout = transportTimeout ?? TimeSpan.FromSeconds(60);
                })
                .WithRemoteUiProxy()
                .AddHttpMessageHandler(() => new ConfigApi.Client.UiSessionHeaderHandler());
        }

        public static void AddConfigMgrContentDownloaderHttpClient(this IServiceCollection services)
        {
            services
                .AddHttpClient<IConfigMgrContentDownloader, ConfigMgrContentDownloader>()
                .ConfigureHttpClient((httpClient) =>
                {
                    // Disables Expect: 100-continue, so request bodies are sent at once instead of
                    // waiting for an interim server response.
                    httpClient.DefaultRequestHeaders.ExpectContinue = false;
                })
                .ConfigurePrimaryHttpMessageHandler(() =>
                {
                    // Sends the process's Windows credentials. PreAuthenticate reuses them on
                    // later requests to the same URI without waiting for another 401 challenge.
                    return new HttpClientHandler()
                    {
                        PreAuthenticate = true,
                        UseDefaultCredentials = true
                    };
                });
        }

        public static void AddGraphMailService(this IServiceCollection services)
        {
            // The token provider, mail factory and notification service are singletons, while the
            // Graph mail client itself is a transient typed client using the proxy handler.
            services.AddSingleton<GraphMailTokenProvider>();
            services.AddHttpClient<IGraphMailService, GraphMailService>().WithProxy();
            services.AddSingleton<IMailServiceFactory, MailServiceFactory>();
            services.AddSingleton<INotificationMailService, NotificationMailService>();
        }

        public static void AddSignalRCoreHttpClient<TClient, TTokenProvider>(this IServiceCollection services) where TClient : BaseSignalRCoreClient<TTokenProvider> where TTokenProvider : IVelverenTokenProvider
        {
            // Typed client registered under its concrete type only; Accepts clears earlier Accept
            // values, so JSON is the only one.
            services
                .AddHttpClient<TClient>()
                .Accepts(new MediaTypeWithQualityHeaderValue("application/json"))
                .WithCloudApiKey()
                .WithProxy();
        }

        public static void AddSignalRHttpClient<TClient>(this IServiceCollection services) where TClient : BaseSignalRClient
        {
            // Same JSON Accept setup as the SignalR Core client, but routed by WithRemoteUiProxy
            // and without the cloud API key.
            services
                .AddHttpClient<TClient>()
                .Accepts(new MediaTypeWithQualityHeaderValue("application/json"))
                .WithRemoteUiProxy();
        }

        public static void AddWsusHttpClient<TClientInterface, TClientImplementation>(this IServiceCollection services) where TClientInterface : class where TClientImplementation : class, TClientInterface
        {
            services
                .AddHttpClient<TClientInterface, TClientImplementation>()
                .ConfigureHttpClient((httpClient) =>
                {
                    httpClient.DefaultRequestHeaders.Connection.Add("keep-alive");
                    httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("*/*"));
                })
                .ConfigurePrimaryHttpMessageHandler(() =>
                {
                    // Uses default Windows credentials with preauthentication; gzip and deflate
                    // responses are decompressed transparently.
                    return new HttpClientHandler()
                    {
                        UseDefaultCredentials = true,
                        PreAuthenticate = true,
                        AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate
                    };
                });
        }

        public static IHttpClientBuilder WithBaseAddress(this IHttpClientBuilder builder, string baseAddress)
        {
            // Checked eagerly, so an invalid address fails at registration with ArgumentException
            // rather than when a client is first built.
            if (!baseAddress.IsUrl())
            {
                throw new ArgumentException($"The base address '{baseAddress}' is not a valid URI.");
            }

            return builder
                .ConfigureHttpClient(httpClient =>
                {
                    httpClient.BaseAddress = new Uri(baseAddress);
                });
        }

        public static IHttpClientBuilder WithCloudApiKey(this IHttpClientBuilder builder)
        {
            return builder.ConfigureHttpClient((serviceProvider, httpClient) =>
            {
                try
                {
                    // Settings are read on each client creation, so a key changed later is picked
                    // up by the next client built. A null or whitespace key adds no header.
                    var coreSettingsService = serviceProvider.GetRequiredService<ICoreSettingsService>();
                    var coreSettings = coreSettingsService.GetCoreSettings();
                    if (!string.IsNullOrWhiteSpace(coreSettings.CloudApiKey))
                    {
                        httpClient.DefaultRequestHeaders.Add("x-api-key", coreSettings.CloudApiKey);
                    }
                }
                catch (Exception ex)
                {
                    // Any failure, including the settings service not being registered, is logged
                    // and swallowed, so client creation still succeeds, just without the header.
                    serviceProvider.GetService<ILoggerFactory>()?.CreateInstance("HttpClientExtensions")?.LogException("while adding the cloud api key header; continuing without it", ex);
                }
            });
        }

        public static IHttpClientBuilder WithProxy(this IHttpClientBuilder builder, bool allowAutoRedirect = true)
        {
            return builder.ConfigurePrimaryHttpMessageHandler(serviceProvider =>
            {
                // GetRequiredService throws if the IWebProxy factory is not registered, so every
                // client using WithProxy depends on it. The factory and the redirect flag are
                // handed to ProxyfiedHttpMessageHandler.
                var proxyFactory = serviceProvider.GetRequiredService<IFactory<IWebProxy>>();
                return new ProxyfiedHttpMessageHandler(proxyFactory, allowAutoRedirect);
            });
        }

        public static IHttpClientBuilder WithSimpleAuthHeader(this IHttpClientBuilder builder)
        {
            return builder.ConfigureHttpClient((serviceProvider, httpClient) =>
            {
                // Clearing the typed Authorization first avoids two Authorization values.
                // TryAddWithoutValidation then stores the fixed value as a raw string and skips
                // header-format parsing.
                httpClient.DefaultRequestHeaders.Authorization = null;
                httpClient.DefaultRequestHeaders.TryAddWithoutValidation("Authorization", "AUTH_HEADER_VALUE_PLACEHOLDER");
            });
        }

        /// <summary>
        /// Routes the client through the remote UI proxy, unless the service is installed on this host,
        /// in which case the client talks to the listener directly.
        /// </summary>
        public static IHttpClientBuilder WithRemoteUiProxy(this IHttpClientBuilder builder)
        {
            return builder.ConfigurePrimaryHttpMessageHandler(serviceProvider =>
            {
                // Default credentials are used on both the direct path and the proxied path.
                var handler = new HttpClientHandler { UseDefaultCredentials = true };

                // The service is installed locally: talk to the listener directly.
                if (IsServiceInstalledLocally())
                {
                    return handler;
                }

                // The proxy factory is optional. If it is not registered or returns null, the
                // handler keeps its default proxy settings.
                var factory = serviceProvider.GetService<IRemoteUiProxyFactory>();
                var proxy = factory?.CreateInstance();
                if (proxy != null)
                {
                    handler.Proxy = proxy;
                    handler.UseProxy = true;
                }
                return handler;
            });
        }

        public static IHttpClientBuilder WithUseDefaultCredentials(this IHttpClientBuilder builder)
        {
            return builder
                .ConfigurePrimaryHttpMessageHandler(serviceProvider =>
                {
                    // Plain handler that sends the process's default credentials and sets no
                    // explicit proxy.
                    return new HttpClientHandler
                    {
                        UseDefaultCredentials = true
                    };
                });
        }


        private static void AddTypedHttpClient<TServiceInterface, TServiceImplementation>(this IServiceCollection services, ServiceLifetime lifetime, Func<IHttpClientBuilder, IHttpClientBuilder> configure) where TServiceInterface : class where TServiceImplementation : class, TServiceInterface
        {
            // Transient keeps the standard typed-client registration under the interface.
            if (lifetime == ServiceLifetime.Transient)
            {
                configure.Invoke(services.AddHttpClient<TServiceInterface, TServiceImplementation>());
            }
            else
            {
                // For Scoped or Singleton, the typed client is registered under the implementation
                // type, which AddHttpClient makes transient. The interface is then mapped to it
                // with the requested lifetime. For example, with Singleton the implementation is
                // resolved once, and that same instance and its HttpClient go to every consumer of
                // the interface.
                configure.Invoke(services.AddHttpClient<TServiceImplementation, TServiceImplementation>());

                ServiceDescriptor descriptor = new ServiceDescriptor(typeof(TServiceInterface), provider => provider.GetRequiredService<TServiceImplementation>(), lifetime);
                services.Add(descriptor);
            }
        }

        /// <summary>
        /// Resolves the Config API endpoint the management UI client should talk to.
        /// </summary>
        /// <remarks>
        /// <list type="bullet">
        /// <item>Service installed on this host &rarr; http://localhost:<see cref="CoreSettings.ConfigApiPort"/>.</item>
        /// <item>Otherwise &rarr; the remote connection host and port, falling back to the
        /// "ConfigApiHostname" registry value and <see cref="CoreSettings.ConfigApiPort"/>; HTTPS unless the
        /// host resolves to localhost.</item>
        /// </list>
        /// </remarks>
        internal static void ResolveConfigApiEndpoint(IRegistry registryProvider, out bool localService, out string protocol, out string host, out int port)
        {
            // A local installation takes priority over any remote connection settings.
            localService = IsServiceInstalledLocally();

            if (localService)
            {
                // This host value is replaced by localhost below, because localService forces the
                // localhost/http branch.
                host = registryProvider.GetRegistryValue("ConfigApiHostname", RegistryBaseKey.LocalMachine);
                port = CoreSettings.ConfigApiPort;
            }
            else
            {
                // On the remote path, the remote-connection host is tried first, then the
                // ConfigApiHostname registry value. A port of zero or less falls back to
                // CoreSettings.ConfigApiPort.
                host = RemoteConnectionSettings.GetHostname(registryProvider);
                if (string.IsNullOrEmpty(host))
                {
                    host = registryProvider.GetRegistryValue("ConfigApiHostname", RegistryBaseKey.LocalMachine);
                }

                port = RemoteConnectionSettings.GetPort(registryProvider);
                if (port <= 0)
                {
                    port = CoreSettings.ConfigApiPort;
                }
            }

            if (localService || string.IsNullOrEmpty(host) || host == "localhost")
            {
                host = "localhost";
                protocol = "http";
            }
            else
            {
                protocol = "https";
            }
        }

        internal static bool IsServiceInstalledLocally()
        {
            try
            {
                // Constructing the controller does not query the service. Reading Status does, and
                // it throws if no service named EvtaLor exists.
                using (var controller = new ServiceController("EvtaLor"))
                {
                    _ = controller.Status;
                    // A stopped service still counts as installed, because the status value itself
                    // is not checked.
                    return true;
                }
            }
            catch
            {
                // Any exception, including missing permissions or a platform without Windows
                // services, is treated as not installed.
                return false;
            }
        }
    }
}
