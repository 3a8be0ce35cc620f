using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.Notifications.Helpers
{
    /// <summary>
    /// Builds the HTML report of a CVE import, the same sections as PlainTextCveReportBuilder:
    /// the summary counts, the published updates, the failed ones and the CVEs not found.
    /// </summary>
    public class HtmlCveReportBuilder : HtmlReportBuilderBase
    {
        private readonly NotificationCollector _notifCollector;
        private readonly velveren.Logger.VelverenLogger _logger;
        private readonly StringBuilder _builder = new StringBuilder();

        public HtmlCveReportBuilder(NotificationCollector notifications, velveren.Logger.VelverenLogger logger = null)
        {
            _notifCollector = notifications;
            _logger = logger;
        }

        public string GetCveHtmlReport(TordeNia.Licensing.License customerLicense, string cveFilePath, int totalCVECount,
            int totalCatalogCVECount, int totalWsusCVECount, List<string> unknownCVEs)
        {
            CreateReport(cveFilePath, totalCVECount, totalCatalogCVECount, totalWsusCVECount, unknownCVEs);
            try
            {
                _builder.Append(HtmlComponents.LicenseFooter(customerLicense));
            }
            catch (Exception ex)
            {
                _logger?.LogException("while inserting license information in the HTML CVE report", ex);
            }
            return Finish();
        }

        public string GetCveHtmlReport(string cveFilePath, int totalCVECount, int totalCatalogCVECount,
            int totalWsusCVECount, List<string> unknownCVEs)
        {
            CreateReport(cveFilePath, totalCVECount, totalCatalogCVECount, totalWsusCVECount, unknownCVEs);
            return Finish();
        }

        private void CreateReport(string cveFilePath, int totalCVECount, int totalCatalogCVECount,
            int totalWsusCVECount, List<string> unknownCVEs)
        {
            _builder.Clear();
            _notifCollector.Sort();
            var published = _notifCollector.GetItems(TaskKind.UpdateFullPublicationWithOnlineContent, PublishingResult.Success).ToList();
            var failed = _notifCollector.GetItems(new[] { TaskKind.UpdateFullPublicationWithOnlineContent,
                TaskKind.UpdateFullPublicationWithLocalContent }, PublishingResult.Failed).ToList();

            _builder.Append(HtmlComponents.DocumentStart("RallaTix CVE Report"));
            AppendTable(HtmlTableType.CVEPublishingSummary, HtmlTableHeaders.SummaryOfCVEs, new[]
            {
                "CVEs were imported from: " + cveFilePath,
                $"A total of {totalCVECount} CVEs were imported",
                $"A total of {totalCatalogCVECount} CVEs were matched with products in the catalog",
                $"A total of {totalWsusCVECount} products were already present in WSUS",
                $"A total of {published.Count} updates were published",
                $"A total of {unknownCVEs.Count} CVEs were not found in the catalog",
            }.Select(line => new[] { HtmlComponents.Cell(HtmlComponents.Escape(line), 6) }));
            AppendTable(HtmlTableType.CVESuccess, HtmlTableHeaders.SucessfullyPublishedCVEs,
                published.Select(n => new[] { UpdateRow(n) }));
            AppendTable(HtmlTableType.CVEFailed, HtmlTableHeaders.FailedToPublishCVEs, failed.Select(n => new[]
                { UpdateRow(n), HtmlComponents.Cell(HtmlComponents.Escape($"{n.Cause} : {n.ErrorMessage}"), 6) }));
            AppendTable(HtmlTableType.CVENotFound, HtmlTableHeaders.CVEsNotFound,
                unknownCVEs.Select(cve => new[] { HtmlComponents.Cell(Notification.GetCveLink(cve), 6) }));
        }

        private string Finish()
        {
            _builder.Append(HtmlComponents.SocialFooter());
            _builder.Append(HtmlComponents.DocumentEnd());
            return _builder.ToString();
        }

        /// <summary>
        /// Writes nothing when there are no items; the rows of one item share its shading.
        /// </summary>
        private void AppendTable(HtmlTableType tableType, HtmlTableHeaders headers, IEnumerable<string[]> items)
        {
            var first = true;
            foreach (var rows in items)
            {
                if (first)
                {
                    _builder.Append(GetTableHeaderStyle(tableType)).Append(GetTableColumHeaders(headers, tableType));
                    first = false;
                }
                var rowStyle = GetRowStyle();
                foreach (var cells in rows)
                    _builder.Append(rowStyle).Append(cells).Append("</tr>");
            }
            // EndOfTable closes a cell row left open before it.
            if (!first)
                _builder.Append("<tr><th colspan=\"6\">").Append(GetTableRow(HtmlTableType.EndOfTable));
        }

        private static string UpdateRow(Notification n) =>
              HtmlComponents.Cell(HtmlComponents.LinkedTitle(n.Title, n.MoreInfoURL), 2)
            + HtmlComponents.Cell(HtmlComponents.Escape(n.WhenHappened.ToShortTimeString()))
            + HtmlComponents.Cell(HtmlComponents.Escape(CylaTra.FileSystem.GetFormattedFileSize(n.Size)))
            + HtmlComponents.Cell(n.GetCveLink(), 2);
    }
}
