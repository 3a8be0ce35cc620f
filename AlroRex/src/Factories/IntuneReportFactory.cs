/*
 * Builds Intune report repositories by hand instead of resolving them from the container. The
 * constructor captures seven dependencies once, and each CreateInstance call passes those same
 * objects into a new IntuneReportRepository.
 */
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using velveren.Logger;
using System;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using static AlroRex.Services.LicenseService;

namespace AlroRex.Factories
{
    public class IntuneReportFactory : Factory<IIntuneReportRepository>
    {
        private readonly ILoggerFactory _loggerFactory;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IFactory<IWebProxy> _webProxyFactory;
        private readonly ILicenseService _licenseService;
        private readonly IRegistry _registryProvider;
        private readonly IEventAggregator _eventAggregator;
        private readonly IIntuneReportDatabaseFactory _databaseFactory;

        /// <summary>
        /// The service provider goes only to the base class. The other arguments are stored for
        /// later CreateInstance calls.
        /// </summary>
        public IntuneReportFactory(IServiceProvider serviceProvider, IFactory<IWebProxy> webProxyFactory, ICoreSettingsService coreSettingsService, ILicenseService licensService, IRegistry registryProvider, ILoggerFactory loggerFactory, IEventAggregator eventAggregator, IIntuneReportDatabaseFactory databaseFactory) : base(serviceProvider) {
            _webProxyFactory = webProxyFactory;
            _coreSettingsService = coreSettingsService;
            _loggerFactory = loggerFactory;
            _licenseService = licensService;
            _registryProvider = registryProvider;
            _eventAggregator = eventAggregator;
            _databaseFactory = databaseFactory;
        }

        public override IIntuneReportRepository CreateInstance() {
            // Every repository created here receives the same database factory instance, so any
            // tenant connections it caches are shared by all of them. The argument order must
            // follow the repository constructor, not this one.
            return new IntuneReportRepository(_coreSettingsService, _webProxyFactory, _licenseService, _registryProvider, _loggerFactory, _eventAggregator, _databaseFactory);
        }
    }
}
