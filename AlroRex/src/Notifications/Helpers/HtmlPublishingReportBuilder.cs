using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.Notifications.Helpers
{
    /// <summary>
    /// Builds the classic HTML publishing report from the tables of HtmlReportBuilderBase: a
    /// success, a warning and a failure table with one block per task kind, then the paused and
    /// delayed tables. A table without items is left out.
    /// </summary>
    public class HtmlPublishingReportBuilder : HtmlReportBuilderBase
    {
        public string ScheduleContext { get; set; } = string.Empty;
        private readonly NotificationCollector _notifCollector;
        private readonly velveren.Logger.VelverenLogger _logger;
        private readonly StringBuilder _builder = new StringBuilder();
        private readonly string _additionalBodyText;
        private readonly bool _isMissingSccmConsole;

        /// <summary>
        /// Each block: the column headers, the row cells and the task kinds it lists. The same
        /// blocks make up the success and the failure table.
        /// </summary>
        private static readonly (HtmlTableHeaders Headers, Func<Notification, string> Cells, TaskKind[] Kinds)[] _blocks =
        {
            (HtmlTableHeaders.PublishedWithFullContent, FullRow, new[] { TaskKind.UpdateFullPublicationWithOnlineContent }),
            (HtmlTableHeaders.PublishedWithFullContentLocalContent, LocalRow, new[] { TaskKind.UpdateFullPublicationWithLocalContent }),
            (HtmlTableHeaders.PublishedWithMetaDataOnly, LocalRow, new[] { TaskKind.UpdateMetaPublication }),
            (HtmlTableHeaders.RevisedUpdate, ShortRow, new[] { TaskKind.UpdateRevision }),
            (HtmlTableHeaders.ExpiredUpdate, ShortRow, new[] { TaskKind.UpdateExpiration }),
            (HtmlTableHeaders.AutoEnabledUpdates, ShortRow, new[] { TaskKind.AutoEnrolledUpdate, TaskKind.AutoEnrolledIntuneUpdate }),
            (HtmlTableHeaders.ApplicationsCreated, FullRow, new[] { TaskKind.PackageCreationWithOnlineContent }),
            (HtmlTableHeaders.ApplicationRequiresLocalContent, LocalRow, new[] { TaskKind.PackageCreationWithLocalContent }),
            (HtmlTableHeaders.ApplicationsUpdated, FullRow, new[] { TaskKind.PackageUpdateWithOnlineContent, TaskKind.PackageUpdateWithLocalContent }),
            (HtmlTableHeaders.ApplicationsRevised, ShortRow, new[] { TaskKind.PackageRevision }),
            (HtmlTableHeaders.AutoEnabledApplications, ShortRow, new[] { TaskKind.AutoEnrolledConfigMgrApplication, TaskKind.AutoEnrolledIntuneApplication }),
            (HtmlTableHeaders.IntuneApplicationsCreated, FullRow, new[] { TaskKind.IntuneAppCreationWithOnlineContent }),
            (HtmlTableHeaders.IntuneApplicationsCreatedLocalContent, LocalRow, new[] { TaskKind.IntuneAppCreationWithLocalContent }),
            (HtmlTableHeaders.IntuneApplicationsUpdated, FullRow, new[] { TaskKind.IntuneAppUpdateWithOnlineContent }),
            (HtmlTableHeaders.IntuneApplicationsUpdatedLocalContent, LocalRow, new[] { TaskKind.IntuneAppUpdateWithLocalContent }),
            (HtmlTableHeaders.IntuneUpdatesCreated, FullRow, new[] { TaskKind.IntuneUpdateCreationWithOnlineContent }),
            (HtmlTableHeaders.IntuneUpdatesCreatedLocalContent, LocalRow, new[] { TaskKind.IntuneUpdateCreationWithLocalContent }),
            (HtmlTableHeaders.IntuneUpdatesUpdated, FullRow, new[] { TaskKind.IntuneUpdateUpdateWithOnlineContent }),
            (HtmlTableHeaders.IntuneUpdatesUpdatedLocalContent, LocalRow, new[] { TaskKind.IntuneUpdateUpdateWithLocalContent }),
        };

        public HtmlPublishingReportBuilder(NotificationCollector notifications, string additionalBodyText,
            bool isMissingSccmConsole, velveren.Logger.VelverenLogger logger = null)
        {
            _notifCollector = notifications;
            _additionalBodyText = additionalBodyText ?? string.Empty;
            _isMissingSccmConsole = isMissingSccmConsole;
            _logger = logger;
        }

        public string GetHtmlReport() => GetHtmlReport(false, string.Empty);

        public string GetHtmlReport(TordeNia.Licensing.License customerLicense) =>
            GetHtmlReport(customerLicense, false, string.Empty);

        public string GetHtmlReport(bool selectiveSync, string userName)
        {
            CreateReport(selectiveSync, userName);
            _builder.Append(HtmlComponents.TrialCatalogFooter());
            return Finish();
        }

        public string GetHtmlReport(TordeNia.Licensing.License customerLicense, bool selectiveSync, string userName)
        {
            CreateReport(selectiveSync, userName);
            try
            {
                _builder.Append(HtmlComponents.LicenseFooter(customerLicense));
            }
            catch (Exception ex)
            {
                _logger?.LogException("while building the email report", ex);
            }
            return Finish();
        }

        private void CreateReport(bool selectiveSync, string userName)
        {
            _builder.Clear();
            _notifCollector.Sort();
            var machineName = Environment.MachineName;

            _builder.Append(HtmlComponents.DocumentStart());
            _builder.Append(HtmlComponents.HeaderBand(selectiveSync, machineName, userName ?? string.Empty, ScheduleContext));
            if (!string.IsNullOrEmpty(_additionalBodyText))
                _builder.Append(HtmlComponents.AdditionalBodyText(_additionalBodyText));
            if (_isMissingSccmConsole)
                _builder.Append(HtmlComponents.AdditionalBodyText($"The ConfigMgr console is not installed on {machineName}."));

            AppendTable(HtmlTableType.Success, PublishingResult.Success, _blocks);
            AppendTable(HtmlTableType.Warning, PublishingResult.Warning,
                new[] { (HtmlTableHeaders.RevisionNotPossible, (Func<Notification, string>)ShortRow, new[] { TaskKind.UpdateRevision }) });
            AppendTable(HtmlTableType.Failed, PublishingResult.Failed, _blocks);
            AppendTable(HtmlTableType.PausedUpdates, PublishingResult.Warning,
                new[] { (HtmlTableHeaders.PausedUpdates, (Func<Notification, string>)PausedRow, new[] { TaskKind.UpdatePaused }) });
            AppendTable(HtmlTableType.PausedApplications, PublishingResult.Warning,
                new[] { (HtmlTableHeaders.PausedApplications, (Func<Notification, string>)PausedRow, new[] { TaskKind.PackagePaused }) });
            AppendTable(HtmlTableType.DelayedApplications, PublishingResult.Warning,
                new[] { (HtmlTableHeaders.DelayedApplications, (Func<Notification, string>)PausedRow, new[] { TaskKind.PackageDelayed }) });
            AppendTable(HtmlTableType.PausedIntuneApplications, PublishingResult.Warning,
                new[] { (HtmlTableHeaders.PausedApplications, (Func<Notification, string>)PausedRow, new[] { TaskKind.IntuneAppPaused }) });
            AppendTable(HtmlTableType.PausedIntuneUpdates, PublishingResult.Warning,
                new[] { (HtmlTableHeaders.PausedUpdates, (Func<Notification, string>)PausedRow, new[] { TaskKind.IntuneUpdatePaused }) });
        }

        private string Finish()
        {
            _builder.Append(HtmlComponents.SocialFooter());
            _builder.Append(HtmlComponents.DocumentEnd());
            return _builder.ToString();
        }

        /// <summary>
        /// One table for one result; an item's detail rows (Intune assignments, failure cause)
        /// share its shading.
        /// </summary>
        private void AppendTable(HtmlTableType tableType, PublishingResult result,
            IEnumerable<(HtmlTableHeaders Headers, Func<Notification, string> Cells, TaskKind[] Kinds)> blocks)
        {
            var filled = blocks
                .Select(block => (block.Headers, block.Cells, Items: _notifCollector.GetItems(block.Kinds, result).ToList()))
                .Where(block => block.Items.Count > 0)
                .ToList();
            if (filled.Count == 0)
                return;

            _builder.Append(GetTableHeaderStyle(tableType));
            foreach (var block in filled)
            {
                _builder.Append(GetTableColumHeaders(block.Headers, tableType));
                foreach (var n in block.Items)
                {
                    var rowStyle = GetRowStyle();
                    _builder.Append(rowStyle).Append(block.Cells(n)).Append("</tr>");
                    if (n.TestNotificationCategory(TaskCategory.IntuneApp) || n.TestNotificationCategory(TaskCategory.IntuneUpdate))
                        _builder.Append(rowStyle).Append(HtmlComponents.Cell(GetAssignmentRow(n), 6)).Append("</tr>");
                    if (result == PublishingResult.Failed)
                        _builder.Append(rowStyle).Append(HtmlComponents.Cell(HtmlComponents.Escape(
                            PlainTextPublishingReportBuilder.FormatCause(n)), 6)).Append("</tr>");
                }
            }
            // EndOfTable closes a cell row left open before it.
            _builder.Append("<tr><th colspan=\"6\">").Append(GetTableRow(HtmlTableType.EndOfTable));
        }

        private static string Title(Notification n) =>
            HtmlComponents.LinkedTitle(string.IsNullOrEmpty(n.Title) ? n.Product : n.Title, n.MoreInfoURL);

        private static string Time(Notification n) => HtmlComponents.Escape(n.WhenHappened.ToShortTimeString());

        private static string FullRow(Notification n) =>
              HtmlComponents.Cell(Title(n)) + HtmlComponents.Cell(Time(n))
            + HtmlComponents.Cell(HtmlComponents.Escape(CylaTra.FileSystem.GetFormattedFileSize(n.Size)))
            + HtmlComponents.Cell(HtmlComponents.Escape(n.Classification))
            + HtmlComponents.Cell(HtmlComponents.Escape(n.Severity)) + HtmlComponents.Cell(n.GetCveLink());

        private static string LocalRow(Notification n) =>
              HtmlComponents.Cell(Title(n)) + HtmlComponents.Cell(Time(n))
            + HtmlComponents.Cell(HtmlComponents.Escape(n.Classification))
            + HtmlComponents.Cell(HtmlComponents.Escape(n.Severity)) + HtmlComponents.Cell(n.GetCveLink(), 2);

        private static string ShortRow(Notification n) => HtmlComponents.Cell(Title(n), 3) + HtmlComponents.Cell(Time(n), 3);

        private static string PausedRow(Notification n) =>
              HtmlComponents.Cell(Title(n), 2)
            + HtmlComponents.Cell(HtmlComponents.Escape(n.ResumeDate.ToShortDateString()))
            + HtmlComponents.Cell(HtmlComponents.Escape(n.Classification))
            + HtmlComponents.Cell(HtmlComponents.Escape(n.Severity)) + HtmlComponents.Cell(n.GetCveLink());
    }
}
