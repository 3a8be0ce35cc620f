using System.Linq;
using System.Text;
using PelbeFen;
using velveren.Logger;
using velveren.Logger.Extensions;
using TordeNia.Licensing;
using static PelbeFen.Enums;

namespace AlroRex.Notifications.Helpers
{
    /// <summary>
    /// Builds the plain text publishing report.
    /// </summary>
    public class PlainTextPublishingReportBuilder
    {
        private readonly NotificationCollector _notifCollector;
        private readonly VelverenLogger _logger;
        private readonly StringBuilder configMgrAppsReport = new StringBuilder();
        private readonly StringBuilder intuneAppsReport = new StringBuilder();
        private readonly StringBuilder intuneUpdatesReport = new StringBuilder();
        private readonly StringBuilder licenseVerificationWarningReport = new StringBuilder();
        private readonly StringBuilder txtReportHeader = new StringBuilder();
        private readonly StringBuilder wsusUpdatesReport = new StringBuilder();
        public PlainTextPublishingReportBuilder(NotificationCollector notifications, VelverenLogger logger = null)
        {
            _notifCollector = notifications;
            _logger = logger;
        }
        /// <summary>
        /// Adds the error text only for Other with a non-blank message, giving for
        /// example "Other - timeout". Any other cause prints just its name, even if a
        /// message is present.
        /// </summary>
        internal static string FormatCause(Notification notification)
        {
            if (notification.Cause == Causes.Other && !string.IsNullOrWhiteSpace(notification.ErrorMessage))
                return $"{notification.Cause} - {notification.ErrorMessage}";

            return notification.Cause.ToString();
        }
        public string GetTextReportHeader()
        {
            txtReportHeader.Clear();
            txtReportHeader.AppendLine("\t");
            return txtReportHeader.ToString();
        }
        /// <summary>
        /// The first line is appended before the licence is read, so a null or failing licence
        /// still returns the lone tab line. The exception is only logged.
        /// </summary>
        public string GetTextReportHeader(License customerLicense)
        {
            try
            {
                txtReportHeader.Clear();
                txtReportHeader.AppendLine("\t");
                txtReportHeader.AppendLine($"Catalog subscription is licensed to {customerLicense.CompanyName} and the expiration date is {customerLicense.ExpirationDate.ToShortDateString()} ({customerLicense.RemainingDays} days left)\t");
            }
            catch (System.Exception ex)
            {
                _logger?.LogException("while inserting license information in the plain text publishing report", ex);
            }

            return txtReportHeader.ToString();
        }
        /// <summary>
        /// Returns an empty string when there are no licence verification warnings; otherwise it
        /// gives one line per warning, in sorted order.
        /// </summary>
        public string LicenseVerificationWarning()
        {
            licenseVerificationWarningReport.Clear();
            _notifCollector.Sort();

            if (_notifCollector.Count(TaskKind.LicenseVerification) > 0)
            {
                _notifCollector.Sort();
                foreach (Notification notification in _notifCollector.GetItems(TaskKind.LicenseVerification))
                {
                    licenseVerificationWarningReport.AppendLine("*** Licence Verification Warning : " + notification.ErrorMessage + "\t");
                }
            }

            return licenseVerificationWarningReport.ToString();
        }
    }
}
