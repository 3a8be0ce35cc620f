/*
 * Fluent builder for IntuneServer. Create stores the TenantAuth, and the With methods set optional
 * proxies, settings, the uploader thread limit and the chunk size. One of two Build methods then
 * assembles the server. Both builds reuse an injected Intune proxy or create one. The upload build
 * also wires an AzureStorageUploader with the thread limit and chunk size. With connect left true,
 * each build calls ConnectAndGetRoles before returning.
 */
using System;
using System.Net;
using AlroRex.Intune.Interfaces;
using AlroRex.Net;
using AlroRex.Settings;
using TordeNia.Intune;
using velveren.Logger;

namespace AlroRex.Intune
{
    public class IntuneServerBuilder : IIntuneServerBuilder
    {
        private int AzureUploaderMaxThreadCount { get; set; } = 10;
        private long ChunkSize { get; set; } = 12582912L;

        /// <summary>
        /// The constructor is private, so instances come only from Create.
        /// </summary>
        private IntuneServerBuilder(TenantAuth authenticationSettings)
        {
            AuthenticationSettings = authenticationSettings;
        }

        private IWebProxy InternetProxy { get; set; }
        private IIntuneProxy IntuneProxy { get; set; }
        private TenantAuth AuthenticationSettings { get; set; }
        private CoreSettings Settings { get; set; }

        public IntuneServer BuildWithContentUploadCapability(bool connect = true)
        {
            // The internet proxy is resolved first because GetIntuneProxy passes InternetProxy
            // into any IntuneProxy it creates. Storing both results means a later build on the
            // same builder reuses them.
            InternetProxy = GetInternetProxy();
            IntuneProxy = GetIntuneProxy();
            // The uploader gets a UrlFactory rooted at the tenant's GraphBaseUrl and the same two
            // proxies as the server. The initializer then applies the configured thread limit and
            // chunk size.
            var azureUploader = new AzureStorageUploader(new UrlFactory(AuthenticationSettings.GraphBaseUrl), IntuneProxy, InternetProxy,
                new VelverenLogger(nameof(AzureStorageUploader), () => new VelverenLoggerConfiguration()))
            {
                AzureUploaderMaxThreadCount = AzureUploaderMaxThreadCount,
                ChunkSize = ChunkSize
            };
            var intuneServer = new IntuneServer(IntuneProxy, AuthenticationSettings.GraphBaseUrl, azureUploader);

            if (connect) 
                intuneServer.ConnectAndGetRoles(AuthenticationSettings);
            
            return intuneServer;
        }

        public IntuneServer BuildWithoutContentUploadCapability(bool connect = true)
        {
            // Settings only feeds NetUtil.GetProxy. Without settings, InternetProxy stays as
            // WithInternetProxy left it, possibly null, and that value reaches the new
            // IntuneProxy.
            if(Settings != null)
                InternetProxy = GetInternetProxy();
            
            IntuneProxy = GetIntuneProxy();

            if (IntuneProxy == null)
                throw new InvalidOperationException("No IntuneProxy has been provided.");
            
            var intuneServer = new IntuneServer(IntuneProxy, AuthenticationSettings.GraphBaseUrl);
            
            if (connect) 
                intuneServer.ConnectAndGetRoles(AuthenticationSettings);
            
            return intuneServer;
        }

        public static IntuneServerBuilder Create(TenantAuth authenticationSettings)
        {
            return new IntuneServerBuilder(authenticationSettings);
        }

        private IWebProxy GetInternetProxy()
        {
            // An injected proxy takes precedence. Otherwise, one is built from the five proxy
            // fields of Settings.
            return InternetProxy ?? NetUtil.GetProxy(Settings.ProxyMethod, Settings.ProxyUrl, Settings.ProxyPort, Settings.ProxyLogin, Settings.ProxyPassword);
        }

        private IIntuneProxy GetIntuneProxy()
        {
            // Returns the injected or previously built proxy if there is one. Otherwise it creates
            // a proxy from the tenant settings and the current InternetProxy.
            return IntuneProxy ?? new IntuneProxy(AuthenticationSettings, InternetProxy);
        }

        /// <summary>
        /// Each With method returns this for chaining, for example
        /// Create(auth).WithSettings(s).WithChunkSize(n).BuildWithContentUploadCapability().
        /// </summary>
        public IntuneServerBuilder WithAzureUploaderLimitation(int maxThreadCount)
        {
            AzureUploaderMaxThreadCount = maxThreadCount;
            return this;
        }

        public IntuneServerBuilder WithChunkSize(long chunkSize)
        {
            ChunkSize = chunkSize;
            return this;
        }

        public IntuneServerBuilder WithInternetProxy(IWebProxy internetProxy)
        {
            InternetProxy = internetProxy;
            return this;
        }

        public IntuneServerBuilder WithIntuneProxy(IIntuneProxy intuneProxy)
        {
            IntuneProxy = intuneProxy;
            return this;
        }

        public IntuneServerBuilder WithSettings(CoreSettings settings)
        {
            Settings = settings;
            return this;
        }
    }
}
