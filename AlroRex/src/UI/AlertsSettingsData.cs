/*
 * Holds the SMTP options for email reports; SmtpRecipients is a single string, not a list.
 */
namespace AlroRex.UI
{
    public class AlertsSettingsData
    {
        public string SmtpSender { get; set; }
        public string SmtpRecipients { get; set; }
        public string SmtpServerName { get; set; }
        public string SmtpLogin { get; set; }
        public string SmtpPassword { get; set; }
        public bool SendEmailReport { get; set; }
        public bool SMTPUserAuth { get; set; }
    }
}
