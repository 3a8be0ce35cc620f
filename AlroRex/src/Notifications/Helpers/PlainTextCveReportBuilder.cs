using PelbeFen;
using TordeNia.Licensing;
using AlroRex.Notifications.Helpers;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using static PelbeFen.Enums;

namespace AlroRex.Notifications.Helpers
{
    /// <summary>
    /// Holds one builder that both report methods rebuild from empty, so a returned string never
    /// carries text from an earlier call.
    /// </summary>
    public class PlainTextCveReportBuilder
    {
        private readonly NotificationCollector _notifCollector;
        private readonly VelverenLogger _logger;
        private readonly StringBuilder strBuilder = new StringBuilder();
        public PlainTextCveReportBuilder(NotificationCollector notifications, VelverenLogger logger = null)
        {
            _notifCollector = notifications;
            _logger = logger;
        }

        /// <summary>
        /// Creates the text report that accompany a WSUS CVE publication and ends the report with a signature containing the license information.
        /// </summary>
        /// <param name="customerLicense">The CVE catalog customer license</param>
        /// <param name="cveFilePath">The path to the CVE file.</param>
        /// <param name="totalCVECount">The total number of CVEs.</param>
        /// <param name="totalCatalogCVECount">The total number of CVEs that matched products in the catalog.</param>
        /// <param name="totalWsusCVECount">The total number of products already present in WSUS.</param>
        /// <param name="unknownCVEs">The unknown CVEs.</param>
        /// <returns>string</returns>
        public string GetCveTextReport(License customerLicense, string cveFilePath, int totalCVECount, int totalCatalogCVECount, int totalWsusCVECount, List<string> unknownCVEs)
        {
            CreateBaseCveTextReport(cveFilePath, totalCVECount, totalCatalogCVECount,totalWsusCVECount, unknownCVEs);            
            // A null licence or a failing property read is only logged, when a logger was given.
            // The report still ends with the end marker, keeping the tab line but not the licence
            // line.
            try
            {
                strBuilder.AppendLine("\t");
                // The trailing "\t\r\n" plus AppendLine's own newline leaves a blank line before
                // the end marker. The date is formatted in the current culture.
                strBuilder.AppendLine($"Catalog subscription is licensed to {customerLicense.CompanyName} and the expiration date is {customerLicense.ExpirationDate.ToShortDateString()} ({customerLicense.RemainingDays} days left)\t\r\n");
            }
            catch (Exception ex)
            {
                _logger?.LogException("while inserting license information in the plain text CVE report", ex);
            }

            strBuilder.AppendLine("*** End of report");
            return strBuilder.ToString();
        }

        /// <summary>
        /// Creates the text report that accompany a WSUS CVE publication, without license information.
        /// </summary>
        /// <param name="cveFilePath">The path to the CVE file.</param>
        /// <param name="totalCVECount">The total number of CVEs.</param>
        /// <param name="totalCatalogCVECount">The total number of CVEs that matched products in the catalog.</param>
        /// <param name="totalWsusCVECount">The total number of products already present in WSUS.</param>
        /// <param name="unknownCVEs">The unknown CVEs.</param>
        /// <returns>string</returns>
        public string GetCveTextReport(string cveFilePath, int totalCVECount, int totalCatalogCVECount, int totalWsusCVECount, List<string> unknownCVEs)
        {
            CreateBaseCveTextReport(cveFilePath, totalCVECount, totalCatalogCVECount, totalWsusCVECount, unknownCVEs);
            strBuilder.AppendLine("*** End of report");
            return strBuilder.ToString();
        }

        /// <summary>
        /// Writes the summary counts, then a Success section and a Failure section, each only when
        /// it has entries. The collector must not be null, and nothing here catches failures.
        /// </summary>
        private void CreateBaseCveTextReport(string cveFilePath, int totalCVECount, int totalCatalogCVECount, int totalWsusCVECount, List<string> unknownCVEs)
        {
            // Clearing first is what lets both public methods reuse the same builder.
            strBuilder.Clear();
            _notifCollector.Sort();
            // Counts only online-content successes, while the Failure section below also lists
            // local-content failures.
            int publishedCount = _notifCollector.Count(TaskKind.UpdateFullPublicationWithOnlineContent, PelbeFen.Enums.PublishingResult.Success);
            strBuilder.AppendLine("*** Report : \t\t");
            strBuilder.AppendLine("CVEs were imported from: " + cveFilePath + "\t");
            strBuilder.AppendLine($"A total of {totalCVECount} CVEs were imported\t");
            strBuilder.AppendLine($"A total of {totalCatalogCVECount} CVEs were matched with products in the catalog\t");
            strBuilder.AppendLine($"A total of {totalWsusCVECount} products were already present in WSUS\t");
            strBuilder.AppendLine($"A total of {publishedCount} updates were published, \t");
            // Not guarded by any try, so a null unknownCVEs list throws out of the report.
            strBuilder.AppendLine($"A total of {unknownCVEs.Count} CVEs were not found in the catalog\t");

            // Success
            if (_notifCollector.Count(TaskKind.UpdateFullPublicationWithOnlineContent, PelbeFen.Enums.PublishingResult.Success) > 0)
            {
                strBuilder.AppendLine("*** Success:\t");

                if (_notifCollector.Count(TaskKind.UpdateFullPublicationWithOnlineContent, PelbeFen.Enums.PublishingResult.Success) > 0)
                {
                    strBuilder.AppendLine("****** Published:\t");
                    foreach (Notification notification in _notifCollector.GetItems(TaskKind.UpdateFullPublicationWithOnlineContent, PelbeFen.Enums.PublishingResult.Success))
                    {
                        strBuilder.AppendLine($"{notification.Title} was published with full content\t");
                    }
                }
                else
                {
                    strBuilder.AppendLine("No update was published.\t");
                }
            }

            // Failure
            if (_notifCollector.Count(new[] { TaskKind.UpdateFullPublicationWithOnlineContent, TaskKind.UpdateFullPublicationWithLocalContent }, PelbeFen.Enums.PublishingResult.Failed) > 0)
            {
                strBuilder.AppendLine("*** Failed : \t");
                foreach (Notification notification in _notifCollector.GetItems(TaskKind.UpdateFullPublicationWithOnlineContent, PelbeFen.Enums.PublishingResult.Failed))
                {
                    strBuilder.AppendLine($"{notification.Title} has failed to be published with full content: {notification.Cause} : {notification.ErrorMessage}\t");
                }
                foreach (Notification notification in _notifCollector.GetItems(TaskKind.UpdateFullPublicationWithLocalContent, PelbeFen.Enums.PublishingResult.Failed))
                {
                    strBuilder.AppendLine($"{notification.Title} has failed to be published with full content: {notification.Cause} : {notification.ErrorMessage}\t");
                }
            }
        }
    }
}
