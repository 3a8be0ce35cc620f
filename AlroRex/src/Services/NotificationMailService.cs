/*
 * Turns licence, certificate and upgrade events into HTML e-mails and sends them, and also
 * provides one-off test sends for mail and webhooks. Each notification method builds its body from
 * a shared header image and inline style, then passes it to SendHtmlMailAsync. On any failure it
 * logs the SMTP troubleshooting link and rethrows. SendHtmlMailAsync gets a mail service from the
 * injected factory, reads recipients and subject from CoreSettings, and runs only the send through
 * a retry policy whose delays RetryDelayProvider can replace. The test methods skip that policy,
 * and the class keeps no per-send state, so calls need no particular order.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Extensions;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Notifications.Helpers;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;

namespace AlroRex.Services
{
    /// <summary>
    /// Builds HTML notification bodies and sends them by SMTP with retries; each notification
    /// method logs and rethrows on failure.
    /// </summary>
    public class NotificationMailService : INotificationMailService
    {
        /// <summary>
        /// Used as the image source in the header of all six notification bodies, so changing it
        /// changes every notification's logo at once.
        /// </summary>
        private const string VELVEREN_LOGO_URL = "https://www.vendor.example/images/logo-header.png";
        /// <summary>
        /// Appended only to failure log messages, never to mail bodies, so an operator reading the
        /// log is pointed to SMTP troubleshooting.
        /// </summary>
        private const string VELVEREN_SMTP_TROUBLESHOOTING_URL = "https://www.vendor.example/ui-doc-troubleshooting-smtp-email-sending";

        /// <summary>
        /// Optional override for the retry delay between attempts. Pass a zero-returning delegate in
        /// tests to eliminate retry sleeps. When <c>null</c> (production) the default backoff is used.
        /// </summary>
        internal Func<int, Exception, TimeSpan> RetryDelayProvider { get; set; }

        /// <summary>
        /// Asked for a new mail service on every send, from either CoreSettings or MailSettings; no
        /// service instance is kept between calls.
        /// </summary>
        private readonly IMailServiceFactory _mailServiceFactory;
        /// <summary>
        /// Only SendTestWebhookAsync uses this factory.
        /// </summary>
        private readonly IFactory<System.Net.IWebProxy> _proxyFactory;
        /// <summary>
        /// Receives both the success entries and the failure entries, and is also handed to the
        /// retry policy so it can log retry attempts.
        /// </summary>
        private readonly VelverenLogger _logger;

        /// <summary>
        /// Both factories are required, and a null one throws ArgumentNullException before any
        /// field is set.
        /// </summary>
        public NotificationMailService(
            IMailServiceFactory mailServiceFactory,
            IFactory<System.Net.IWebProxy> proxyFactory,
            ILoggerFactory loggerFactory)
        {
            _mailServiceFactory = mailServiceFactory ?? throw new ArgumentNullException(nameof(mailServiceFactory));
            _proxyFactory = proxyFactory ?? throw new ArgumentNullException(nameof(proxyFactory));
            // The logger instance is named after this class, so its entries can be told apart from
            // other components' logs.
            _logger = loggerFactory.CreateInstance(nameof(NotificationMailService));
        }
        
        /// <summary>
        /// Reports a licence at risk, with suspendedNote shown under the at-risk reason label. A
        /// null string argument interpolates as empty text, while a null settings object is
        /// rejected later in SendHtmlMailAsync and then logged and rethrown by the catch here.
        /// </summary>
        public async Task SendAtRiskNotificationAsync(CoreSettings settings, string suspendedNote, string subscriptionLevel, CancellationToken cancellationToken = default)
        {
            try
            {
                // Values are inserted into the HTML without encoding; the doubled braces are
                // literal CSS braces inside the interpolated string.
                var body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""{VELVEREN_LOGO_URL}"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p><b>At Risk Reason:</b> {suspendedNote}</p>
                    <p><b>Subscription Level:</b> {subscriptionLevel}</p>
                </body>
                </html>";
                // Any exception from building the mail service, parsing recipients or the final
                // failed retry reaches the catch below.
                await SendHtmlMailAsync(settings, body, cancellationToken).ConfigureAwait(false);
            }
            catch (Exception e)
            {
                // The SMTP troubleshooting link is added to the log entry; the exception is
                // rethrown so the caller still sees the failure.
                _logger.LogException($"Error sending license at risk notification mail, {VELVEREN_SMTP_TROUBLESHOOTING_URL}", e);
                // A bare throw keeps the original exception and its stack trace for the caller.
                throw;
            }
        }
        
        /// <summary>
        /// Alerts that certificate validation failed, putting the caller's identifier and error
        /// text next to fixed advice about packet inspection, firewalls and certificate trust.
        /// </summary>
        public async Task SendCertValidationAlertAsync(CoreSettings settings, string identifier, string error, CancellationToken cancellationToken = default)
        {
            try
            {
                // Apart from identifier and error, the whole body, including the reference link,
                // is fixed text.
                var body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""{VELVEREN_LOGO_URL}"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p>An error has occurred during <b>certificate validation</b></p>
                    <p><b>Identifier:</b> {identifier}</p>
                    <p><b>Error:</b> {error}</p>
                    <hr>
                    <p>Some typical causes for this include packet inspection, firewall rules or root/intermediate certificate trust.</p>
                    <p></p>
                    <p>For more information see this article: <a href=""https://www.vendor.example/ui-doc-certvalidation"">https://www.vendor.example/ui-doc-certvalidation</a></p>
                </body>
                </html>";
                await SendHtmlMailAsync(settings, body, cancellationToken).ConfigureAwait(false);
            }
            catch (Exception e)
            {
                _logger.LogException($"Error sending certificate validation notification mail, {VELVEREN_SMTP_TROUBLESHOOTING_URL}", e);
                throw;
            }
        }
        
        /// <summary>
        /// Reports that synchronisation stopped because the subscription expired, listing the
        /// subscription level and device count.
        /// </summary>
        public async Task SendExpirationNotificationAsync(CoreSettings settings, DateTime expirationDate, string subscriptionLevel, int deviceCount, CancellationToken cancellationToken = default)
        {
            try
            {
                // ToShortDateString follows the current thread culture, so the same expiration
                // date can read day-first or month-first depending on the machine's regional
                // settings.
                var body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""{VELVEREN_LOGO_URL}"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p>We're sorry, the last scheduled synchronization of RallaTix's Publishing Service was aborted because <b>your subscription expired on {expirationDate.ToShortDateString()}.</b></p>
                    <p><b>Subscription Level:</b> {subscriptionLevel}</p>
                    <p><b>Device Count:</b> {deviceCount}</p>
                    <p>To continue to protect your infrastructure, please consider renewing your subscription. You can request a renewal quote here: <a href=""https://www.vendor.example/request-quote"">https://www.vendor.example/request-quote</a></p>
                    <a href=""https://www.vendor.example/faq/#subscription-comparisons"">Learn more about subscription levels</a>
                </body>
                </html>";
                await SendHtmlMailAsync(settings, body, cancellationToken).ConfigureAwait(false);
            }
            catch (Exception e)
            {
                _logger.LogException($"Error sending license expiration notification mail, {VELVEREN_SMTP_TROUBLESHOOTING_URL}", e);
                throw;
            }
        }

        /// <summary>
        /// Reports a failed self-upgrade to the given release, on a red background.
        /// </summary>
        public async Task SendFailedUpgradeNotificationAsync(CoreSettings settings, string releaseNumber, CancellationToken cancellationToken = default)
        {
            try
            {
                // This support address is used only as the anchor target in the body below.
                var url = "https://www.vendor.example/technical-support";
                // Environment.MachineName names the host running this code, so a recipient
                // managing several publishers can tell which one failed.
                var body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""{VELVEREN_LOGO_URL}"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p style=""background:#ff3333"">RallaTix Publisher on {Environment.MachineName} has failed to upgrade to version: <b>{releaseNumber}</b></p>
                    <p>You can contact our <a href=""{url}"">technical support</a></p>
                </body>
                </html>";
                await SendHtmlMailAsync(settings, body, cancellationToken).ConfigureAwait(false);
            }
            catch (Exception e)
            {
                _logger.LogException($"Error sending failed Publisher upgrade notification mail, {VELVEREN_SMTP_TROUBLESHOOTING_URL}", e);
                throw;
            }
        }

        /// <summary>
        /// Reports a completed upgrade on a green background, linking to release notes chosen from
        /// the release string.
        /// </summary>
        public async Task SendSuccessfulUpgradeNotificationAsync(CoreSettings settings, string releaseNumber, CancellationToken cancellationToken = default)
        {
            try
            {
                // Versions whose string ends in "0" link to release history, others to preview
                // release notes; a null releaseNumber throws here and is logged.
                var url = releaseNumber.EndsWith("0") ? "https://www.vendor.example/ui-doc-release-history" : "https://www.vendor.example/ui-doc-preview-release-notes";

                // Only the last character of releaseNumber decides the link. For example, "3.10"
                // and "3.0.20" get the release-history link, while "3.11" gets the preview notes.
                var body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""{VELVEREN_LOGO_URL}"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p style=""background:#80ffaa"">RallaTix Publisher on {Environment.MachineName} has been upgraded to version: <b>{releaseNumber}</b></p>
                    <p>To see what exciting new features have been added, read our <a href=""{url}"">Release notes</a></p>
                </body>
                </html>";
                await SendHtmlMailAsync(settings, body, cancellationToken).ConfigureAwait(false);
            }
            catch (Exception e)
            {
                _logger.LogException($"Error sending successful Publisher upgrade notification mail, {VELVEREN_SMTP_TROUBLESHOOTING_URL}", e);
                throw;
            }
        }
        
        /// <summary>
        /// Reports that synchronisation stopped because the subscription was suspended, with
        /// suspendedNote shown under the suspension reason label.
        /// </summary>
        public async Task SendSuspendedNotificationAsync(CoreSettings settings, string suspendedNote, string subscriptionLevel, CancellationToken cancellationToken = default)
        {
            try
            {
                // The body matches the at-risk notice except for the lead sentence and the reason
                // label.
                var body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""{VELVEREN_LOGO_URL}"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p>We're sorry, the last scheduled synchronization was aborted because your subscription has been <b>suspended.</b></p>
                    <p><b>Suspension Reason:</b> {suspendedNote}</p>
                    <p><b>Subscription Level:</b> {subscriptionLevel}</p>
                </body>
                </html>";
                await SendHtmlMailAsync(settings, body, cancellationToken).ConfigureAwait(false);
            }
            catch (Exception e)
            {
                _logger.LogException($"Error sending license suspended notification mail, {VELVEREN_SMTP_TROUBLESHOOTING_URL}", e);
                throw;
            }
        }

        /// <summary>
        /// Sends to SmtpRecipients and, when set, SmtpCCRecipients; the subject falls back to
        /// "RallaTix Report" when EmailSubject is empty.
        /// </summary>
        public async Task SendHtmlMailAsync(CoreSettings settings, string body, CancellationToken cancellationToken = default)
        {
            // Settings are checked before the factory or any settings property is touched, so a
            // null fails fast and is not retried.
            if (settings == null)
                throw new ArgumentNullException(nameof(settings));

            // The mail service and recipient lists are built once, outside the retry policy, so
            // every attempt reuses them.
            var mailService = _mailServiceFactory.CreateFromSettings(settings);
            // SmtpRecipients is a single settings string that MailHelper splits into the To list,
            // which is also used later for the success log.
            var toRecipients = MailHelper.GetRecipientsFromList(settings.SmtpRecipients);
            // A blank CC setting passes null rather than an empty list to SendMailAsync.
            var ccRecipients = !string.IsNullOrWhiteSpace(settings.SmtpCCRecipients)
                ? MailHelper.GetRecipientsFromList(settings.SmtpCCRecipients)
                : null;
            // This subject check uses IsNullOrEmpty rather than the whitespace check used for CC,
            // so a whitespace-only subject is sent unchanged.
            var subject = !string.IsNullOrEmpty(settings.EmailSubject) ? settings.EmailSubject : "RallaTix Report";

            // Only the send itself is retried; the policy also gets the cancellation token, so
            // cancelling stops further attempts.
            await NotificationRetryPolicy.CreateAsyncPolicy(_logger, "email", cancellationToken, RetryDelayProvider)
                .ExecuteAsync(ct => mailService.SendMailAsync(settings.SmtpSender, toRecipients, ccRecipients, subject, body, isHtml: true, ct), cancellationToken)
                .ConfigureAwait(false);

            // Logged only after a successful send; if every attempt fails, the exception
            // propagates and nothing is logged here.
            var recipients = string.Join(";", toRecipients);
            // With two To entries and no CC, the log line reads "Mail sent to" followed by the two
            // entries joined by a semicolon, with no CC clause.
            var ccRecipientsLog = ccRecipients != null ? string.Join(";", ccRecipients) : string.Empty;
            // The CC clause is added only when the joined CC text is non-empty, covering both the
            // null list and an empty one.
            _logger.LogInformation($"Mail sent to {recipients}" + (string.IsNullOrEmpty(ccRecipientsLog) ? string.Empty : $" and CC to: {ccRecipientsLog}"));
        }

        /// <summary>
        /// Sends one test mail built entirely from MailSettings, which lets mail configuration be
        /// checked apart from CoreSettings.
        /// </summary>
        public async Task SendTestMailAsync(MailSettings mailSettings, CancellationToken cancellationToken = default)
        {
            if (mailSettings == null)
                throw new ArgumentNullException(nameof(mailSettings));

            // The service comes from the MailSettings overload of the factory, not from
            // CoreSettings.
            var mailService = _mailServiceFactory.CreateFromMailSettings(mailSettings);

            // Test mails are sent once with no retry policy, so a failure shows up immediately.
            await mailService.SendMailAsync(mailSettings, cancellationToken).ConfigureAwait(false);
            // The log echoes the raw Recipients and CcRecipients strings instead of parsed lists,
            // and runs only if the send did not throw.
            _logger.LogInformation($"Test email has been sent to {mailSettings.Recipients}" + (string.IsNullOrEmpty(mailSettings.CcRecipients) ? string.Empty : $" and CC to: {mailSettings.CcRecipients}"));
        }

        /// <summary>
        /// Posts a single test message to a webhook URL through the configured proxy.
        /// </summary>
        public async Task SendTestWebhookAsync(string webhookUrl, string message, CancellationToken cancellationToken = default)
        {
            if (string.IsNullOrWhiteSpace(webhookUrl))
                throw new ArgumentException("The webhook URL cannot be empty.", nameof(webhookUrl));

            // Unlike the URL, a whitespace-only message is accepted; only null or empty is
            // rejected.
            if (string.IsNullOrEmpty(message))
                throw new ArgumentException("The message cannot be empty.", nameof(message));

            // A proxy is created per call, so proxy settings changed since the last call apply to
            // each test webhook.
            var proxy = _proxyFactory.CreateInstance();
            // The uploader is built around the newly created proxy, so its requests go through
            // whatever proxy the factory returns.
            var webhookUploader = new Uploader(proxy);

            // The cancellation token is not passed to the uploader, so this send cannot be
            // cancelled through it.
            await webhookUploader.SendMessageAsync(webhookUrl, message).ConfigureAwait(false);
            // Exceptions from the upload are not caught here, so a failure reaches the caller
            // without a log entry from this method, unlike the notification methods.
            _logger.LogInformation("Test webhook message sent successfully.");
        }
    }
}
