using System;
using System.Management;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Repositories
{
    /// <summary>
    /// WMI access to one namespace under root on the SMS Provider named in the core settings. The
    /// scope is built on first use and dropped when the settings are saved, so the next call
    /// connects with the new provider name and credentials.
    /// </summary>
    public abstract class BaseWmiRepository
    {
        private readonly string _wmiNamespace;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly VelverenLogger _baseLogger;
        private readonly object _scopeLock = new object();
        private ManagementScope _scope;

        protected BaseWmiRepository(string wmiNamespace, ICoreSettingsService coreSettingsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory)
        {
            _wmiNamespace = wmiNamespace;
            _coreSettingsService = coreSettingsService;
            _baseLogger = loggerFactory?.CreateInstance(nameof(BaseWmiRepository));
            eventAggregator?.Subscribe<CoreSettingsSavedEvent>(e => { lock (_scopeLock) _scope = null; });
        }

        /// <summary>
        /// False when no provider is configured, a login is given without a password, or the
        /// connection fails (logged).
        /// </summary>
        protected bool TryGetConnectedScope(out ManagementScope scope)
        {
            lock (_scopeLock)
            {
                if (_scope == null || !_scope.IsConnected)
                    _scope = Connect();
                scope = _scope;
                return scope != null;
            }
        }

        private ManagementScope Connect()
        {
            var settings = _coreSettingsService.GetCoreSettings();
            string provider = settings.SmsProviderName;
            if (string.IsNullOrWhiteSpace(provider) || (!string.IsNullOrWhiteSpace(settings.SmsLogin) && string.IsNullOrWhiteSpace(settings.SmsPassword)))
                return null;

            var options = new ConnectionOptions { Authentication = AuthenticationLevel.PacketPrivacy };
            // WMI refuses explicit credentials on a local connection.
            if (!string.Equals(provider, Environment.MachineName, StringComparison.OrdinalIgnoreCase) && !string.IsNullOrEmpty(settings.SmsLogin))
            {
                options.Username = settings.SmsLogin;
                options.Password = settings.SmsPassword;
            }

            try
            {
                var scope = new ManagementScope("\\\\" + provider + "\\root\\" + _wmiNamespace, options);
                scope.Connect();
                return scope;
            }
            catch (Exception ex)
            {
                _baseLogger?.LogException($"while connecting to \\\\{provider}\\root\\{_wmiNamespace}", ex);
                return null;
            }
        }
    }
}
