/*
 * Builds a download manager from services looked up in the container at creation time, calling
 * ConfigureLocalContentManager on the local content manager before each DownloadManager is built.
 */
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using System;
using System.Net;

namespace AlroRex.Factories
{
    public class DownloaderFactory : Factory<IDownloader>
    {
        /// <summary>
        /// Each of these properties calls GetRequiredService on every read, which throws when the
        /// service is not registered. The configure call and the constructor argument below are one
        /// object only when the container returns the same instance for both lookups.
        /// </summary>
        private ILocalContentManager _localContentManager => _serviceProvider.GetRequiredService<ILocalContentManager>();
        private IFileCacheManager _fileCacheManager => _serviceProvider.GetRequiredService<IFileCacheManager>();
        private IFactory<IWebProxy> _webProxyFactory => _serviceProvider.GetRequiredService<IFactory<IWebProxy>>();
        private ILoggerFactory _loggerFactory => _serviceProvider.GetRequiredService<ILoggerFactory>();

        public DownloaderFactory(IServiceProvider serviceProvider) : base(serviceProvider)
        {
        }

        public override IDownloader CreateInstance()
        {
            _localContentManager.ConfigureLocalContentManager();
            return new DownloadManager(_localContentManager, _fileCacheManager, _webProxyFactory, _loggerFactory);
        }
    }
}
