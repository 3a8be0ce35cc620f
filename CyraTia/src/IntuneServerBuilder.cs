/*
 * Builds an IntuneServer from tenant authentication settings, with fluent With* setters that store
 * optional overrides and must be called before one of the two Build methods. Both build methods
 * resolve the web proxy and the Intune proxy lazily: a value supplied through a setter wins,
 * otherwise one is created from CoreSettings or from the authentication settings. The
 * upload-capable build also creates an AzureStorageUploader that shares the same proxies and Graph
 * base URL. The web proxy is resolved before the Intune proxy because a newly created Intune proxy
 * is constructed with it.
 */
using System;
using System.Net;
using QualaRex;
using LanviNor;
using TordeNia.Intune;
using TorvaVel;

namespace CyraTia
{
    public class IntuneServerBuilder : IIntuneServerBuilder
    {
        private TenantAuth AuthenticationSettings { get; set; }

        private int AzureUploaderMaxThreadCount { get; set; } = 10;
        private long ChunkSize { get; set; } = 12582912L; //Default of 12MiB

        private IWebProxy InternetProxy { get; set; }

        private IIntuneProxy IntuneProxy { get; set; }

        private CoreSettings Settings { get; set; }

        private IntuneServerBuilder(TenantAuth authenticationSettings)
        {
            this.AuthenticationSettings = authenticationSettings;
        }

        public IntuneServer BuildWithContentUploadCapability()
        {
            // With no proxy supplied, GetInternetProxy reads Settings, so this path needs
            // WithSettings or WithInternetProxy to have been called first.
            this.InternetProxy = this.GetInternetProxy();
            // Runs after the web proxy is resolved so that a newly created IntuneProxy routes
            // through it.
            this.IntuneProxy = this.GetIntuneProxy();

            var azureStorageUploader = new AzureStorageUploader(new UrlFactory(this.AuthenticationSettings.GraphBaseUrl), this.IntuneProxy, this.InternetProxy)
            {
                AzureUploaderMaxThreadCount = this.AzureUploaderMaxThreadCount,
                ChunkSize = this.ChunkSize
            };
            return new IntuneServer(this.IntuneProxy, this.AuthenticationSettings.GraphBaseUrl, azureStorageUploader);
        }

        public IntuneServer BuildWithoutContentUploadCapability()
        {
            // Without settings the web proxy stays whatever WithInternetProxy set, possibly null,
            // which keeps GetInternetProxy from dereferencing a null Settings.
            if (this.Settings != null)
            {
                this.InternetProxy = this.GetInternetProxy();
            }

            this.IntuneProxy = this.GetIntuneProxy();

            if(this.IntuneProxy == null)
            {
                throw new InvalidOperationException("No IntuneProxy has been provided.");
            }            

            return new IntuneServer(this.IntuneProxy, this.AuthenticationSettings.GraphBaseUrl);
        }

        public static IntuneServerBuilder Create(TenantAuth authenticationSettings)
        {
            return new IntuneServerBuilder(authenticationSettings);
        }

        /// <summary>
        /// Returns the supplied proxy if there is one; otherwise builds one from the five proxy
        /// values in Settings, which must then be non-null.
        /// </summary>
        private IWebProxy GetInternetProxy() => this.InternetProxy ?? NetUtil.GetProxy(this.Settings.ProxyMethod, this.Settings.ProxyUrl, this.Settings.ProxyPort, this.Settings.ProxyLogin, this.Settings.ProxyPassword);

        /// <summary>
        /// Reuses a supplied Intune proxy; otherwise creates one from the authentication settings
        /// and the InternetProxy value current at the time of the call.
        /// </summary>
        private IIntuneProxy GetIntuneProxy() => this.IntuneProxy ?? new IntuneProxy(this.AuthenticationSettings, this.InternetProxy);

        /// <summary>
        /// The value is not range-checked and only takes effect in
        /// BuildWithContentUploadCapability, where it is copied onto the uploader.
        /// </summary>
        public IntuneServerBuilder WithAzureUploaderLimitation(int maxThreadCount)
        {
            this.AzureUploaderMaxThreadCount = maxThreadCount;
            return this;
        }

        public IntuneServerBuilder WithChunkSize(long chunkSize)
        {
            this.ChunkSize = chunkSize;
            return this;
        }

        public IntuneServerBuilder WithInternetProxy(IWebProxy internetProxy)
        {
            this.InternetProxy = internetProxy;
            return this;   
        }

        public IntuneServerBuilder WithIntuneProxy(IIntuneProxy intuneProxy)
        {
            this.IntuneProxy = intuneProxy;
            return this;
        }

        public IntuneServerBuilder WithSettings(CoreSettings settings)
        {
            this.Settings = settings;
            return this;
        }
    }
}
