/*
 * Builds notification emails and sends them over SMTP with System.Net.Mail. Each notification
 * method assembles an HTML body and hands it, with CoreSettings, to SendHtmlMail. SendHtmlMail
 * builds the message through GetMail, creates a client through GetSmtpClient, sends, and logs the
 * addresses that were used. The notification methods catch and log their own failures instead of
 * throwing. SendTestMail takes a MailSettings object instead and sends plain text through
 * SendSinglePlainTextMail, where errors are logged and then rethrown to the caller.
 */
using AlroRex.Settings;
using VellaRix;
using System;
using System.Net;
using System.Net.Mail;
using PelbeFen;

namespace PelreLix
{
    /// <summary>
    /// Holds no mutable state: every send builds a new MailMessage and a new SmtpClient from the
    /// settings passed in, so calls do not depend on each other or on call order.
    /// </summary>
    public static class MailClient
    {
        /// <summary>
        /// Only the expiration body interpolates this constant; the other bodies write the same
        /// image address inline, so changing the logo means editing each body.
        /// </summary>
        private const string VELVEREN_LOGO_URL = "https://rallatix.com/wp-content/uploads/2022/01/RallaTix-Logo-Horizontal-150ppi.png";
        private const string VELVEREN_SMTP_TROUBLESHOOTING_URL = "https://rallatix.com/troubleshooting-smtp-email-sending";

        public static string[] GetRecipientsFromList(string recipients)
        {
            char[] splitChars = new char[] { ',', ';' };
            return recipients.Split(splitChars, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// Places the note and the level into the HTML as they are, with no encoding. Any
        /// exception, including those that SendHtmlMail lets escape, is logged here and not
        /// rethrown.
        /// </summary>
        public static void SendAtRiskNotification(CoreSettings settings, string suspendedNote, string subscriptionLevel)
        {
            try
            {
                // The literal is both verbatim and interpolated, so the CSS braces are written
                // doubled to come out as single braces; the values are joined with + instead of
                // holes, which also works because no brace pair surrounds them.
                string body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""https://rallatix.com/wp-content/uploads/2022/01/RallaTix-Logo-Horizontal-150ppi.png"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p><b>At Risk Reason:</b> " + suspendedNote + @"</p>
                    <p><b>Subscription Level:</b> " + subscriptionLevel + @"</p>
                </body>
                </html>";
                // Exceptions from GetMail inside SendHtmlMail, such as a null recipient list or a
                // malformed sender, reach the catch below; SMTP send errors are already logged
                // inside SendHtmlMail and do not.
                SendHtmlMail(settings, body);
            }
            catch (Exception ex)
            {
                Logger.WriteException("while sending the license at risk notification mail, https://rallatix.com/troubleshooting-smtp-email-sending", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Sends an alert with the failing identifier and the error text, followed by fixed
        /// guidance on typical causes such as packet inspection or certificate trust.
        /// </summary>
        public static void SendCertValidationAlert(CoreSettings settings, string identifier, string error)
        {
            try
            {
                string body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""https://rallatix.com/wp-content/uploads/2022/01/RallaTix-Logo-Horizontal-150ppi.png"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p>An error has occurred during <b>certificate validation</b></p>
                    <p><b>Identifier:</b> " + identifier + @"</p>
                    <p><b>Error:</b> " + error + @"</p>
                    <hr>
                    <p>Some typical causes for this include packet inspection, firewall rules or root/intermediate certificate trust.</p>
                    <p></p>
                    <p>For more information see this article: <a href=""https://rallatix.com/ui-doc-certvalidation"">https://rallatix.com/ui-doc-certvalidation</a></p>
                </body>
                </html>";
                SendHtmlMail(settings, body);
            }
            catch (Exception ex)
            {
                Logger.WriteException("Error occurred while sending the certificate validation notification mail, https://rallatix.com/troubleshooting-smtp-email-sending", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Unlike the other bodies, this one uses interpolation holes for its values, so
        /// expirationDate, subscriptionLevel and deviceCount are formatted by the string
        /// interpolation itself.
        /// </summary>
        public static void SendExpirationNotification(CoreSettings settings, DateTime expirationDate, string subscriptionLevel, int deviceCount)
        {
            try
            {
                // ToShortDateString follows the current culture, so the same date can read
                // 03/04/2024 on one machine and 04/03/2024 on another.
                string body = $@"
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
                    <p>To continue to protect your infrastructure, please consider renewing your subscription. You can request a renewal quote here: <a href=""https://rallatix.com/request-quote"">https://rallatix.com/request-quote</a></p>
                    <a href=""https://rallatix.com/faq-scup-catalog#subscription-comparisons"">Learn more about subscription levels</a>
                </body>
                </html>";
                SendHtmlMail(settings, body);
            }
            catch (Exception ex)
            {
                Logger.WriteException("Error occurred while sending the license expiration notification mail, https://rallatix.com/troubleshooting-smtp-email-sending", ex, Logger.Severity.Errors);
            }
        }
		
		/// <summary>
		/// Reports a failed upgrade, naming the host through Environment.MachineName so that a
		/// recipient who gets mail from several machines can tell which one failed.
		/// </summary>
		public static void SendFailedUpgradeNotification(CoreSettings settings, string releaseNumber)
        {
            try
            {
                string propLink = "https://rallatix.com/technical-support";
                string body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""https://rallatix.com/wp-content/uploads/2022/01/RallaTix-Logo-Horizontal-150ppi.png"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p style=""background:#ff3333"">RallaTix Publisher on " + Environment.MachineName + @" has failed to upgrade to version: <b>" + releaseNumber + @"</b></p>
                    <p>You can contact our <a href=""" + propLink + @""">technical support</a></p>
                </body>
                </html>";
                SendHtmlMail(settings, body);
            }
            catch (Exception ex)
            {
                Logger.WriteException("Error occurred while sending the failed Publisher upgrade notification mail, https://rallatix.com/troubleshooting-smtp-email-sending", ex, Logger.Severity.Errors);
            }
        }

        public static void SendHtmlMail(CoreSettings settings, string body)
        {
            // GetMail runs outside the try below, so a null recipient list or a sender that
            // MailAddress rejects throws out of this method; the callers' own catch blocks log it.
            // An empty or null EmailSubject falls back to "RallaTix Report".
            MailMessage mail = GetMail(settings.SmtpSender, settings.SmtpRecipients, settings.SmtpCCRecipients, !string.IsNullOrEmpty(settings.EmailSubject) ? settings.EmailSubject : "RallaTix Report", body);
            // Marks the body as HTML so that mail clients render the markup instead of showing the
            // tags.
            mail.IsBodyHtml = true;
            try
            {                
                // Send is synchronous: it returns once the server has accepted the message or
                // throws. The logging below runs only on success.
                GetSmtpClient(settings.SmtpServer, settings.SmtpPort, settings.SmtpUseTLS, settings.SmtpAuthMethod, settings.SmtpLogin, settings.SmtpPassword).Send(mail);
                // Reads the addresses back from the built message instead of from the settings
                // string, so entries that GetMail rejected and skipped do not appear in the log.
                string recipientList = GetListOfRecipient(mail.To);
                string ccRecipientList = GetListOfRecipient(mail.CC);
                Logger.Write($"Mail sent to {recipientList}" + (!string.IsNullOrEmpty(ccRecipientList) ? $" and CC to: {ccRecipientList}" : string.Empty), Logger.Severity.Information);
            }
            catch (SmtpException exSmtp)
            {
                // SMTP failures get the troubleshooting text, while anything else falls to the
                // generic catch. Neither catch rethrows, so a send failure never reaches the
                // notification methods.
                Logger.WriteException("Error occurred while sending notification mail, https://rallatix.com/troubleshooting-smtp-email-sending", exSmtp, Logger.Severity.Errors);
            }
            catch (Exception ex)
            {
                Logger.WriteException("Unexpected error occurred while sending the mail", ex, Logger.Severity.Errors);
            }
        }
		
        /// <summary>
        /// Chooses the release-notes page from the last character of releaseNumber: "2.4.10" ends
        /// in "0" and links to the production-release page, while "2.4.3" links to the preview
        /// page. A null releaseNumber throws, and that is logged by the catch below.
        /// </summary>
        public static void SendSuccessfullUpgradeNotification(CoreSettings settings, string releaseNumber)
        {
            try
            {
                string releaseNotesLink = releaseNumber.EndsWith("0") ? "https://docs.rallatix.com/release-history/production-releases" : "https://docs.rallatix.com/release-history/preview-releases";
                string body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""https://rallatix.com/wp-content/uploads/2022/01/RallaTix-Logo-Horizontal-150ppi.png"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p style=""background:#80ffaa"">RallaTix Publisher on " + Environment.MachineName + @" has been upgraded to version: <b>" + releaseNumber + @"</b></p>
                    <p>To see what exciting new features have been added, read our <a href=""" + releaseNotesLink + @""">Release notes</a></p>
                </body>
                </html>";
                SendHtmlMail(settings, body);
            }
            catch (Exception ex)
            {
                Logger.WriteException("Error occurred while sending the successfull Publisher upgrade notification mail, https://rallatix.com/troubleshooting-smtp-email-sending", ex, Logger.Severity.Errors);
            }
        }

        public static void SendSuspendedNotification(CoreSettings settings, string suspendedNote, string subscriptionLevel)
        {
            try
            {
                string body = $@"
                <!DOCTYPE html>
                <html lang=""en"">
                <head>
                    <meta charset=""utf-8"">
                    <style>body{{background-color:#FFFFFF;color:#000000;font-family:Arial;}}</style>
                </head>
                <body>
                    <h1 style=""text-align:center""><img src=""https://rallatix.com/wp-content/uploads/2022/01/RallaTix-Logo-Horizontal-150ppi.png"" width=""220"" alt=""RallaTix-Logo-Header""></h1>
                    <p>We're sorry, the last scheduled synchronization was aborted because your subscription has been <b>suspended.</b></p>
                    <p><b>Suspension Reason:</b> " + suspendedNote + @"</p>
                    <p><b>Subscription Level:</b> " + subscriptionLevel + @"</p>
                </body>
                </html>";
                SendHtmlMail(settings, body);
            }
            catch (Exception ex)
            {
                Logger.WriteException("Error occurred while sending the license suspended notification mail, https://rallatix.com/troubleshooting-smtp-email-sending", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// The bare catch with throw rethrows the original exception with its stack trace, so
        /// errors from SendSinglePlainTextMail reach the caller after that method has logged them.
        /// </summary>
        public static void SendTestMail(MailSettings mailSettings)
        {
            try
            {
                SendSinglePlainTextMail(mailSettings);
                // Runs only when no exception was thrown, and logs the raw configured strings
                // instead of the parsed addresses.
                Logger.Write($"Test email has been sent to {mailSettings.Recipients}" + (!string.IsNullOrEmpty(mailSettings.CcRecipients) ? $" and CC to: {mailSettings.CcRecipients}" : string.Empty), Logger.Severity.Information);
            }
            catch
            {
                throw;                
            }
        }

        private static string GetListOfRecipient(MailAddressCollection recipients)
        {
            string result = string.Empty;
            try
            {
                foreach (MailAddress recipient in recipients)
                {
                    result += $"{recipient.Address};";
                }
            }
            catch
            {
                // On a failure partway through, the addresses gathered so far are still returned,
                // after the trimming below.
                Logger.Write("Error while getting the list of recipients", Logger.Severity.Errors);               
            }
            if (!string.IsNullOrEmpty(result) && result.EndsWith(";"))
            {
                result = result.TrimEnd(';');
            }
            return result;
        }

        /// <summary>
        /// Each To address is added in its own try, so a malformed entry is logged and skipped
        /// while the others stay. If every entry is rejected and there is no CC, SmtpClient.Send
        /// later throws for a message that has no recipients.
        /// </summary>
        private static MailMessage GetMail(string sender, string recipients, string ccRecipients, string subject, string body)
        {
            var mail = new MailMessage();
            foreach (string recipient in GetRecipientsFromList(recipients))
            {
                try
                {
                    mail.To.Add(recipient);
                }
                catch (Exception ex)
                {
                    Logger.Write($"Error passing recipients list: {ex.Message}", Logger.Severity.Errors);
                }
            }
            // Not guarded: a null, empty or malformed sender throws from here to the caller,
            // before any SMTP client is created.
            mail.From = new MailAddress(sender);
            mail.Subject = subject;
            mail.Body = body;

            // A null or empty CC string skips the splitting entirely, so a missing CC setting does
            // not throw the way a missing To list does.
            if (!string.IsNullOrEmpty(ccRecipients))
            {
                // One try surrounds the whole CC loop, so the first bad CC address stops the loop.
                // Addresses added before it stay, and those after it are dropped.
                try
                {
                    foreach (string recipient in GetRecipientsFromList(ccRecipients))
                    {
                        mail.CC.Add(recipient);
                    }
                }
                catch (Exception ex)
                {
                    Logger.Write($"Error passing recipients list: {ex.Message}", Logger.Severity.Errors);                        
                }
            }

            return mail;
        }

        /// <summary>
        /// Host is assigned after the initializer, but this changes nothing, because the client is
        /// only used after it is returned.
        /// </summary>
        private static SmtpClient GetSmtpClient(string smtpServer, int smtpPort, bool useTls, Enums.SmtpAuthenticationMethod authMethod, string login, string password)
        {
            var smtpClient = new SmtpClient()
            {
                Port = smtpPort,
                EnableSsl = useTls,
                DeliveryMethod = SmtpDeliveryMethod.Network,
                UseDefaultCredentials = authMethod == Enums.SmtpAuthenticationMethod.System
            };
            // Credentials are set only for UserCredentials, and UseDefaultCredentials above is true
            // only for System.
            if (authMethod == Enums.SmtpAuthenticationMethod.UserCredentials)
            {
                // The login and password are passed through unchecked; any validation of them
                // happens at the server when Send authenticates.
                smtpClient.Credentials = new NetworkCredential(login, password);
            }
            smtpClient.Host = smtpServer;
            // The debug line records the server, port, TLS flag and auth method, but not the login
            // or the password.
            Logger.Write($"SmtpClient created: [Server: {smtpServer}] [Port: {smtpPort}] [EnableSsl: {useTls}] [AuthMethod: {authMethod}] [UseDefaultCredentials: {authMethod == Enums.SmtpAuthenticationMethod.System}]", Logger.Severity.Debug);
            return smtpClient;
        }

        /// <summary>
        /// Mirrors SendHtmlMail but sends a plain-text body and rethrows every failure after
        /// logging it, so a test send can report its failure. Errors from GetMail at the first step
        /// are not logged here and propagate directly.
        /// </summary>
        private static void SendSinglePlainTextMail(MailSettings mailSettings)
        {
            MailMessage mail = GetMail(mailSettings.Sender, mailSettings.Recipients, mailSettings.CcRecipients, mailSettings.Subject, mailSettings.Body);
            // Set explicitly because the test body is shown as written, so any markup in it
            // appears as text.
            mail.IsBodyHtml = false;
            try
            {                
                GetSmtpClient(mailSettings.SmtpServer, mailSettings.SmtpPort, mailSettings.UseTls, mailSettings.AuthMethod, mailSettings.Username, mailSettings.Password).Send(mail);
                string recipientList = GetListOfRecipient(mail.To);
                string ccRecipientList = GetListOfRecipient(mail.CC);
                Logger.Write($"Mail sent to {recipientList}" + (!string.IsNullOrEmpty(ccRecipientList) ? $" and CC to: {ccRecipientList}" : string.Empty), Logger.Severity.Information);
            }
            catch (SmtpException exSmtp)
            {
                Logger.WriteException("SMTP error occurred while sending the mail. Please check the SMTP settings", exSmtp, Logger.Severity.Errors);
                // The rethrow after logging is what lets SendTestMail, and its caller, see that
                // the test failed.
                throw;
            }
            catch (Exception ex)
            {
                Logger.WriteException("Unexpected error occurred while sending the mail", ex, Logger.Severity.Errors);
                throw;
            }
        }
    }

    /// <summary>
    /// Bundles the connection and message values for a single test send. Recipients and
    /// CcRecipients use the same comma- or semicolon-separated format as the CoreSettings lists.
    /// Username and Password are only applied when AuthMethod is UserCredentials.
    /// </summary>
    public class MailSettings
    {
        public Enums.SmtpAuthenticationMethod AuthMethod { get; set; }
        public string Body { get; set; }
        public string CcRecipients { get; set; }
        public string Password { get; set; }
        public string Recipients { get; set; }
        public string Sender { get; set; }
        public int SmtpPort { get; set; }
        public string SmtpServer { get; set; }
        public string Subject { get; set; }
        public string Username { get; set; }
        public bool UseTls { get; set; }
    }
}
