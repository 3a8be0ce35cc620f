/*
 * Chooses which certificate validation manager to build from a machine-wide registry flag. Both
 * manager types get the same collaborators that the constructor took in. The flag is read inside
 * CreateInstance and not cached, so each call sees the current registry value and a change applies
 * to the next manager built.
 */
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using System;
using System.Net;

namespace AlroRex.Factories
{
    public class CertificateValidatorFactory : Factory<ICertificateValidationManager>
    {
        private const string AdvancedCertificateValidationKey = "AdvancedCertificateValidationEnabled";
        private readonly IRegistry _registry;
        private readonly ICertificateValidationService _certificateValidator;
        private readonly ICoreSettingsRepository _coreSettingsRepository;
        private readonly IFactory<IWebProxy> _proxyFactory;
        private readonly IEventAggregator _eventAggregator;
        private readonly IUsageService _usageService;
        private readonly velveren.Logger.VelverenLogger _logger;
        public CertificateValidatorFactory(IServiceProvider serviceProvider, IRegistry registry, ICertificateValidationService certificateValidator, ICoreSettingsRepository coreSettingsRepository, IFactory<IWebProxy> proxyFactory, IEventAggregator eventAggregator, IUsageService usageService, ILoggerFactory loggerFactory) : base(serviceProvider)
        {
            _registry = registry;
            _certificateValidator = certificateValidator;
            _coreSettingsRepository = coreSettingsRepository;
            _proxyFactory = proxyFactory;
            _eventAggregator = eventAggregator;
            _usageService = usageService;
            // One logger is created per factory, named after CertificateValidationManager, and
            // passed to both manager types. The legacy manager therefore also writes under that
            // name, which LogCategoryMap files under Certificate.
            _logger = loggerFactory.CreateInstance(nameof(CertificateValidationManager));
        }

        public override ICertificateValidationManager CreateInstance()
        {
            var advancedCertificateValidationEnabled = _registry.GetRegistryValueOrDefault(AdvancedCertificateValidationKey, string.Empty, RegistryBaseKey.LocalMachine);

            // The comparison is ordinal and exact: only the string "1" selects the new manager,
            // while "true", " 1" or any other value selects the legacy one.
            if (advancedCertificateValidationEnabled == "1")
                return new CertificateValidationManager(_registry, _certificateValidator, _coreSettingsRepository, _proxyFactory, _eventAggregator, _usageService, _logger);

            return new LegacyCertificateValidationManager(_registry, _certificateValidator, _coreSettingsRepository, _proxyFactory, _eventAggregator, _usageService, _logger);
        }
    }
}
