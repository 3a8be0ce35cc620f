/*
 * Picks a mail sender from the configured authentication method: OAuth2 returns the injected Graph
 * mail service, and every other method gets a newly built SMTP service. Both entry points apply
 * this rule. One reads the SMTP fields of CoreSettings; the other passes a MailSettings object
 * whole. The Graph service and logger factory are optional, so the factory can be built without
 * them and fails only when OAuth2 is requested.
 */
using AlroRex.Factories.Interfaces;
using AlroRex.Notifications;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using static PelbeFen.Enums;
using System;

namespace AlroRex.Factories
{
    /// <summary>
    /// Factory for creating mail service instances based on authentication method.
    /// </summary>
    public class MailServiceFactory : IMailServiceFactory
    {
        private readonly IGraphMailService? _graphMailService;
        private readonly ILoggerFactory? _loggerFactory;

        public MailServiceFactory(
            IGraphMailService? graphMailService = null,
            ILoggerFactory? loggerFactory = null)
        {
            _graphMailService = graphMailService;
            _loggerFactory = loggerFactory;
        }

        /// <summary>
        /// Returns null when no logger factory was given, and the SMTP service is then constructed
        /// with a null logger. Otherwise a new logger is requested for each service created.
        /// </summary>
        private velveren.Logger.VelverenLogger? CreateSmtpLogger() => _loggerFactory?.CreateInstance(nameof(SmtpMailService));

        /// <summary>
        /// Creates a mail service instance based on CoreSettings.
        /// </summary>
        public IMailService CreateFromSettings(CoreSettings settings)
        {
            // A null settings object fails with ArgumentNullException before any branch is chosen.
            if (settings is null)
                throw new ArgumentNullException(nameof(settings));

            // OAuth2 uses Graph API
            if (settings.SmtpAuthMethod == SmtpAuthenticationMethod.OAuth2)
            {
                if (_graphMailService is null)
                {
                    throw new InvalidOperationException(
                        "OAuth2 authentication is configured but GraphMailService is not available. " +
                        "Ensure GraphMailService is properly initialized.");
                }

                // The same injected instance comes back on every OAuth2 call, whereas the SMTP
                // branch below builds a new service per call.
                return _graphMailService;
            }

            // Other methods use SMTP
            return new SmtpMailService(
                settings.SmtpServer,
                settings.SmtpPort,
                settings.SmtpUseTLS,
                settings.SmtpAuthMethod,
                settings.SmtpLogin,
                settings.SmtpPassword,
                CreateSmtpLogger());
        }

        /// <summary>
        /// Creates a mail service instance based on MailSettings.
        /// </summary>
        public IMailService CreateFromMailSettings(MailSettings mailSettings)
        {
            if (mailSettings is null)
                throw new ArgumentNullException(nameof(mailSettings));

            // OAuth2 uses Graph API
            if (mailSettings.AuthMethod == SmtpAuthenticationMethod.OAuth2)
            {
                // Same check as in CreateFromSettings: the missing Graph service matters only when
                // MailSettings selects OAuth2.
                if (_graphMailService is null)
                {
                    throw new InvalidOperationException(
                        "OAuth2 authentication is configured but GraphMailService is not available. " +
                        "Ensure GraphMailService is properly initialized.");
                }

                return _graphMailService;
            }

            // Other methods use SMTP
            return new SmtpMailService(mailSettings, CreateSmtpLogger());
        }
    }
}
