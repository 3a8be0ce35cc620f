using AlroRex.Services.Interfaces;
using Newtonsoft.Json;
using AlroRex.Notifications;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Mail;
using System.Threading;
using System.Threading.Tasks;
using static PelbeFen.Enums;

namespace AlroRex.Services
{
    /// <summary>
    /// SMTP server based implementation of the mail service using System.Net.Mail.SmtpClient
    /// Supports anonymous, basic and Windows integrated authentication
    /// </summary>
    public class SmtpMailService : IMailService
    {
        private readonly string _smtpServer;
        private readonly int _smtpPort;
        private readonly bool _useTls;
        private readonly SmtpAuthenticationMethod _authMethod;
        private readonly string _username;
        private readonly string _password;
        private readonly VelverenLogger _logger;

        /// <summary>
        /// Initializes a new instance of the SmtpMailService class with direct parameters
        /// </summary>
        /// <param name="smtpServer">SMTP server hostname or IP address</param>
        /// <param name="smtpPort">SMTP server port (typically 25, 587 for TLS, or 465 for SSL)</param>
        /// <param name="useTls">Whether to use TLS/SSL encryption</param>
        /// <param name="authMethod">Authentication method to use</param>
        /// <param name="username">Username for basic authentication (required for Basic auth method)</param>
        /// <param name="password">Password for basic authentication (required for Basic auth method)</param>
        /// <param name="logger">Optional logger for diagnostics</param>
        public SmtpMailService(string smtpServer, int smtpPort, bool useTls, SmtpAuthenticationMethod authMethod, string username = null, string password = null, VelverenLogger logger = null)
        {
            _smtpServer = smtpServer;
            _smtpPort = smtpPort;
            _useTls = useTls;
            _authMethod = authMethod;
            _username = username;
            _password = password;
            _logger = logger;
        }

        /// <summary>
        /// Initializes a new instance of the SmtpMailService class using MailSettings
        /// </summary>
        /// <param name="mailSettings">Mail settings containing SMTP configuration</param>
        /// <param name="logger">Optional logger for diagnostics</param>
        public SmtpMailService(MailSettings mailSettings, VelverenLogger logger = null)
        {
            if (mailSettings == null)
            {
                throw new ArgumentNullException(nameof(mailSettings));
            }

            _smtpServer = mailSettings.SmtpServer;
            _smtpPort = mailSettings.SmtpPort;
            _useTls = mailSettings.UseTls;
            _authMethod = mailSettings.AuthMethod;
            _username = mailSettings.Username;
            _password = mailSettings.Password;
            _logger = logger;
        }

        /// <summary>
        /// Checks if the mail service is configured and ready to send mail
        /// </summary>
        public bool IsConfigured => !string.IsNullOrWhiteSpace(_smtpServer) && _smtpPort > 0;

        /// <summary>
        /// Sends a mail via the SMTP server
        /// </summary>
        public async Task SendMailAsync(string from, string[] to, string[] cc, string subject, string body, bool isHtml, CancellationToken cancellationToken = default)
        {
            if (string.IsNullOrWhiteSpace(from))
            {
                throw new ArgumentException("Sender email address is required", nameof(from));
            }

            // Blank entries inside the array are skipped below, so an array holding only blanks
            // passes this check and leaves the message with no To address.
            if (to == null || to.Length == 0)
            {
                throw new ArgumentException("At least one recipient is required", nameof(to));
            }

            // Disposing the message also releases any attachment streams it holds; it must outlive
            // the send, hence the nested using.
            using (var mail = new MailMessage())
            {
                // MailAddress throws FormatException for a malformed sender before any network
                // work starts.
                mail.From = new MailAddress(from);
                mail.Subject = subject;
                mail.Body = body;
                mail.IsBodyHtml = isHtml;

                // Add recipients
                foreach (var recipient in to)
                {
                    if (!string.IsNullOrWhiteSpace(recipient))
                    {
                        // Entries are trimmed because list splitting can leave surrounding spaces;
                        // a malformed address still throws here, outside the logging try block.
                        mail.To.Add(recipient.Trim());
                    }
                }

                // Add CC recipients
                if (cc != null)
                {
                    foreach (var ccRecipient in cc)
                    {
                        if (!string.IsNullOrWhiteSpace(ccRecipient))
                        {
                            mail.CC.Add(ccRecipient.Trim());
                        }
                    }
                }

                using (var smtpClient = CreateSmtpClient())
                {
                    try
                    {
                        // The cancellation token is never passed on, so a send in progress cannot
                        // be cancelled through it.
                        await smtpClient.SendMailAsync(mail).ConfigureAwait(false);
                        _logger?.LogInformation("Email sent successfully via SMTP");
                    }
                    catch (SmtpException ex)
                    {
                        // Both handlers log and rethrow, so callers still see the original
                        // failure; the SMTP branch only separates server-side errors in the log.
                        _logger?.LogException("SMTP error occurred while sending the mail", ex, "");
                        throw;
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("Unexpected error occurred while sending the mail via SMTP", ex, "");
                        throw;
                    }
                }
            }
        }

        /// <summary>
        /// Convenience method to send mail using MailSettings
        /// </summary>
        public async Task SendMailAsync(MailSettings mailSettings, CancellationToken cancellationToken = default)
        {
            if (mailSettings == null)
            {
                throw new ArgumentNullException(nameof(mailSettings));
            }

            // A blank CC setting becomes null rather than an empty array, which the overload above
            // already accepts.
            var recipients = MailHelper.GetRecipientsFromList(mailSettings.Recipients);
            var ccRecipients = !string.IsNullOrWhiteSpace(mailSettings.CcRecipients)
                ? MailHelper.GetRecipientsFromList(mailSettings.CcRecipients)
                : null;

            await SendMailAsync(
                mailSettings.Sender,
                recipients,
                ccRecipients,
                mailSettings.Subject,
                mailSettings.Body,
                mailSettings.IsHtml,
                cancellationToken
            ).ConfigureAwait(false);
        }

        /// <summary>
        /// Creates and configures the SMTP client based on settings
        /// </summary>
        private SmtpClient CreateSmtpClient()
        {
            // Windows sign-in is expressed only through UseDefaultCredentials, which sends the
            // process identity; Anonymous leaves both it off and Credentials unset.
            var smtpClient = new SmtpClient
            {
                Host            = _smtpServer,
                Port            = _smtpPort,
                EnableSsl       = _useTls,
                DeliveryMethod  = SmtpDeliveryMethod.Network,
                UseDefaultCredentials = _authMethod == SmtpAuthenticationMethod.System
            };

            // Configure authentication
            if (_authMethod == SmtpAuthenticationMethod.UserCredentials)
            {
                // Set after the initializer because assigning Credentials last keeps
                // UseDefaultCredentials (false for Basic) from discarding it.
                smtpClient.Credentials = new NetworkCredential(_username, _password);
            }

            // The password is deliberately absent from this diagnostic line.
            _logger?.LogDebug($"SmtpClient created: [Server: {_smtpServer}] [Port: {_smtpPort}] [EnableSsl: {_useTls}] [AuthMethod: {_authMethod}] [UseDefaultCredentials: {_authMethod == SmtpAuthenticationMethod.System}]");

            return smtpClient;
        }
    }
}
