/*
 * Carries the settings for sending a notification mail over SMTP, covering the server, port and
 * TLS, a username and password, or OAuth through a client secret or a certificate looked up by
 * thumbprint and store name. It also carries the message's sender, recipients, subject and body.
 * MailHelper turns the recipient string into separate entries.
 */
using PelbeFen;

namespace AlroRex.Notifications
{
    public class MailSettings
    {
        public Enums.SmtpAuthenticationMethod AuthMethod { get; set; }
        public string Body { get; set; }
        public string CcRecipients { get; set; }
        public bool IsHtml { get; set; }
        public string OAuthCertificateThumbprint { get; set; }
        /// <summary>
        /// The certificate store name defaults to "My" unless the settings supply another one.
        /// </summary>
        public string OAuthCertificateStoreName { get; set; } = "My";
        public string OAuthClientId { get; set; }
        public string OAuthClientSecret { get; set; }
        public string OAuthTenantId { get; set; }
        public string Password { get; set; }
        public string Recipients { get; set; }
        public string Sender { get; set; }
        public int SmtpPort { get; set; }
        public string SmtpServer { get; set; }
        public string Subject { get; set; }
        public bool UseOAuthCertificateAuth { get; set; }
        public string Username { get; set; }
        public bool UseTls { get; set; }
    }

    public static class MailHelper
    {
        public static string[] GetRecipientsFromList(string recipients)
        {
            // Splits on both commas and semicolons and drops empty pieces, but does not trim:
            // "one;two,,three" gives three entries, while "one; two" keeps a leading space on "
            // two".
            return recipients.Split([',', ';'], System.StringSplitOptions.RemoveEmptyEntries);
        }
    }
}
