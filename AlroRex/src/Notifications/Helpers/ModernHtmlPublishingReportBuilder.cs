/*
 * Builds one HTML publishing-report email from a NotificationCollector by appending HtmlComponents
 * fragments to a single StringBuilder. Every GetHtmlReport overload runs CreateReport, which
 * clears the builder, sorts the collector and writes the header and all sections in a fixed order.
 * It then adds either the trial catalog footer or the licence footer, and Finish closes the
 * document. The static category and status tables decide which notifications appear in the short
 * and extended reports and in what order. The instance keeps mutable state between calls: the
 * builder, the row shading and the user name.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using velveren.Logger.Extensions;

namespace AlroRex.Notifications.Helpers
{
    public partial class ModernHtmlPublishingReportBuilder
    {
        /// <summary>
        /// Passed to the header band on every build, so set it before calling GetHtmlReport.
        /// </summary>
        public string ScheduleContext { get; set; } = string.Empty;
        private readonly NotificationCollector _notifCollector;
        private readonly velveren.Logger.VelverenLogger _logger;
        private readonly StringBuilder _builder = new StringBuilder();
        /// <summary>
        /// Only the overloads taking a userName overwrite this. The other overloads reuse whatever
        /// an earlier call left here, starting from empty.
        /// </summary>
        private string _reportUserName = string.Empty;
        /// <summary>
        /// Alternating row shading, shared by all sections of a report, so the stripes continue
        /// across table boundaries. It is not reset when a new report is built.
        /// </summary>
        private bool _rowIsOdd = true;

        /// <summary>
        /// This order sets the order within each category in the short report and the order of the
        /// per-status tables in the extended report.
        /// </summary>
        private static readonly PelbeFen.Enums.PublishingResult[] _reportStatuses =
            {
            PelbeFen.Enums.PublishingResult.Success,
            PelbeFen.Enums.PublishingResult.Warning,
            PelbeFen.Enums.PublishingResult.Failed
            };

        /// <summary>
        /// Each entry holds a display name, whether it is split per Intune tenant in the extended
        /// report, whether an assignments detail row is shown, and the task kinds it covers. Array
        /// order is report order.
        /// </summary>
        private static readonly ReportCategory[] _reportCategories =
        {
            new ReportCategory("WSUS", false, false,
                PelbeFen.Enums.TaskKind.AutoEnrolledUpdate,
                PelbeFen.Enums.TaskKind.UniquePublishing_Wsus),
            new ReportCategory("ConfigMgr", false, true,
                PelbeFen.Enums.TaskKind.AutoEnrolledConfigMgrApplication,
                PelbeFen.Enums.TaskKind.UniquePublishing_ConfigMgr),
            new ReportCategory("Intune Apps", true, true,
                PelbeFen.Enums.TaskKind.AutoEnrolledIntuneApplication,
                PelbeFen.Enums.TaskKind.UniquePublishing_IntuneApp),
            new ReportCategory("Intune Updates", true, true,
                PelbeFen.Enums.TaskKind.AutoEnrolledIntuneUpdate,
                PelbeFen.Enums.TaskKind.UniquePublishing_IntuneUpdate),
        };

        /// <summary>
        /// Name spans three columns. Detail rows elsewhere are written as a single cell spanning 6.
        /// </summary>
        private static readonly IReadOnlyList<ReportColumn> ShortColumns = new[]
        {
            new ReportColumn("Name", 3), new ReportColumn("Type"),
            new ReportColumn("Version"), new ReportColumn("Status"),
        };

        private static readonly IReadOnlyList<ReportColumn> ExtendedColumns = new[]
        {
            new ReportColumn("Name", 2), new ReportColumn("Classification"),
            new ReportColumn("Severity"), new ReportColumn("Size"), new ReportColumn("Status"),
        };

        public ModernHtmlPublishingReportBuilder(NotificationCollector notifications,
            string additionalBodyText, bool isMissingSccmConsole,
            velveren.Logger.VelverenLogger logger = null)
        {
            _notifCollector = notifications;
            // A null body text becomes empty, and CreateReport skips that block when the text is
            // empty.
            AdditionalBodyText = additionalBodyText ?? string.Empty;
            IsMissingSccmConsole = isMissingSccmConsole;
            _logger = logger;
        }

        private string AdditionalBodyText { get; }
        private bool IsMissingSccmConsole { get; }

        /// <summary>
        /// The overloads differ in two ways: with a licence they end with the licence footer,
        /// otherwise with the trial catalog footer. Those with a userName also set the user name
        /// and the selective-sync flag for the header.
        /// </summary>
        public string GetHtmlReport()
        {
            CreateReport(false);
            _builder.Append(HtmlComponents.TrialCatalogFooter());
            return Finish();
        }

        public string GetHtmlReport(TordeNia.Licensing.License customerLicense)
        {
            CreateReport(false);
            AppendLicenseFooter(customerLicense);
            return Finish();
        }

        public string GetHtmlReport(bool selectiveSync, string userName)
        {
            _reportUserName = userName ?? string.Empty;
            CreateReport(selectiveSync);
            _builder.Append(HtmlComponents.TrialCatalogFooter());
            return Finish();
        }

        public string GetHtmlReport(TordeNia.Licensing.License customerLicense,
            bool selectiveSync, string userName)
        {
            _reportUserName = userName ?? string.Empty;
            CreateReport(selectiveSync);
            AppendLicenseFooter(customerLicense);
            return Finish();
        }

        private void CreateReport(bool selectiveSync)
        {
            // Clearing lets one instance build several reports. Sorting happens before any section
            // reads items, so each table lists items in the collector's sorted order.
            _builder.Clear();
            _notifCollector.Sort();
            var machineName = Environment.MachineName;

            _builder.Append(HtmlComponents.DocumentStart("RallaTix Publishing Report"));
            _builder.Append(HtmlComponents.HeaderBand(selectiveSync, machineName,
                _reportUserName, ScheduleContext));

            if (!string.IsNullOrEmpty(AdditionalBodyText))
                _builder.Append(HtmlComponents.AdditionalBodyText(AdditionalBodyText));

            // The section order here is the order in the email. Errors come first and the
            // per-tenant Intune paused tables come last.
            BuildEnvironmentErrorsSection(machineName);
            BuildEnvironmentWarningsSection();
            BuildNetworkReachabilitySection();
            BuildShortReport();
            BuildExtendedReport();
            BuildPausedAndDelayedSection();
            BuildIntunePausedSections();
        }

        private string Finish()
        {
            // Appended after the trial or licence footer, so the social footer is the last content
            // before the document end.
            _builder.Append(HtmlComponents.SocialFooter());
            _builder.Append(HtmlComponents.DocumentEnd());
            return _builder.ToString();
        }

        private void AppendLicenseFooter(TordeNia.Licensing.License customerLicense)
        {
            // If building the licence footer throws, the exception is logged, or ignored without a
            // logger, and the report is still returned without that footer.
            try
            {
                _builder.Append(HtmlComponents.LicenseFooter(customerLicense));
            }
            catch (Exception ex)
            {
                _logger?.LogException("while building the email report", ex);
            }
        }

        /// <summary>
        /// Renders the paused Intune tables once for every tenant that has such items.
        /// </summary>
        private void BuildIntunePausedSections()
        {
            var intuneKinds = new[]
            {
                PelbeFen.Enums.TaskKind.UniquePublishing_IntuneApp,
                PelbeFen.Enums.TaskKind.UniquePublishing_IntuneUpdate,
            };

            // Tenants are id/name pairs. A tenant is skipped unless it has at least one paused
            // Intune app or update. The divider shows the tenant name.
            foreach (var tenant in _notifCollector.GetTenants())
            {
                if (_notifCollector.Count(intuneKinds,
                        PelbeFen.Enums.PublishingResult.Warning, tenant) == 0)
                    continue;

                _builder.Append(HtmlComponents.IntuneTenantDivider(tenant.Value));

                // Either of these two tables may be empty; RenderTableSection then writes nothing
                // for it.
                RenderTableSection(
                    "Paused Intune Applications", "#FFC700",
                    ColumnsPaused("Applications Paused", "Publishing Will Resume After"),
                    _notifCollector.GetItems(PelbeFen.Enums.TaskKind.UniquePublishing_IntuneApp,
                            PelbeFen.Enums.PublishingResult.Warning, tenant)
                        .ToList(),
                    RowPaused, PausedDetailRows, darkHeaderText: true);

                RenderTableSection(
                    "Paused Intune Updates", "#FFC700",
                    ColumnsPaused("Updates Paused", "Publishing Will Resume After"),
                    _notifCollector.GetItems(PelbeFen.Enums.TaskKind.UniquePublishing_IntuneUpdate,
                            PelbeFen.Enums.PublishingResult.Warning, tenant)
                        .ToList(),
                    RowPaused, PausedDetailRows, darkHeaderText: true);
            }
        }

        /// <summary>
        /// Renders one report section; the row shading carries on across sections.
        /// </summary>
        private void RenderTableSection(string title, string accentColor,
            IReadOnlyList<ReportColumn> columns, IReadOnlyList<Notification> notifications,
            Func<Notification, string> rowCells,
            Func<Notification, IEnumerable<string>> detailRows = null,
            bool darkHeaderText = false,
            Func<Notification, string> groupKey = null)
        {
            // An empty list produces nothing at all, not even the title or the header row.
            if (notifications == null || notifications.Count == 0)
                return;

            _builder.Append(HtmlComponents.SectionStart(title, accentColor, darkHeaderText));
            _builder.Append(HtmlComponents.HeaderRow(columns));

            // A separator row is written each time the group key changes.
            string currentGroup = null;

            foreach (var n in notifications)
            {
                if (groupKey != null)
                {
                    var key = groupKey(n);
                    if (!string.IsNullOrEmpty(key) &&
                        !string.Equals(key, currentGroup, StringComparison.Ordinal))
                    {
                        _builder.Append(HtmlComponents.GroupSeparatorRow(key, columns.Sum(c => c.ColSpan)));
                        currentGroup = key;
                    }
                }

                _builder.Append(HtmlComponents.RowStart(_rowIsOdd));
                _builder.Append(rowCells(n));
                _builder.Append(HtmlComponents.RowEnd());

                // Detail rows reuse the parent row's shading because the toggle happens only after
                // them. Empty details are skipped, and each detail is one cell spanning 6.
                if (detailRows != null)
                {
                    foreach (var detail in detailRows(n))
                    {
                        if (string.IsNullOrEmpty(detail))
                            continue;
                        _builder.Append(HtmlComponents.RowStart(_rowIsOdd));
                        _builder.Append(HtmlComponents.Cell(detail, 6));
                        _builder.Append(HtmlComponents.RowEnd());
                    }
                }

                _rowIsOdd = !_rowIsOdd;
            }

            _builder.Append(HtmlComponents.SectionEnd());
        }

        /// <summary>
        /// Used for free-text sections: each non-empty message gets its own full-width row and
        /// flips the shading, while empty messages change nothing.
        /// </summary>
        private void RenderMessageRows(IEnumerable<string> messages)
        {
            foreach (var message in messages)
            {
                if (string.IsNullOrEmpty(message))
                    continue;
                _builder.Append(HtmlComponents.RowStart(_rowIsOdd));
                _builder.Append(HtmlComponents.Cell(message, 6));
                _builder.Append(HtmlComponents.RowEnd());
                _rowIsOdd = !_rowIsOdd;
            }
        }

        // ---------------- Mappers for the shared HTML components ----------------

        /// <summary>
        /// The column layout of the paused tables.
        /// </summary>
        private static IReadOnlyList<ReportColumn> ColumnsPaused(string firstHeader,
            string dateHeader = "Publishing Will Resume After") => new[]
        {
            new ReportColumn(firstHeader, 3),
            new ReportColumn(dateHeader),
            new ReportColumn("Classification"),
            new ReportColumn("Severity"),
        };

        /// <summary>
        /// Cell order and spans match ColumnsPaused: title over three columns, then date,
        /// classification and severity.
        /// </summary>
        private static string RowPaused(Notification n) =>
              HtmlComponents.Cell(MapTitle(n), 3)
            + HtmlComponents.Cell(MapResumeDate(n))
            + HtmlComponents.Cell(MapClassification(n))
            + HtmlComponents.Cell(MapSeverity(n));

        /// <summary>
        /// Yields only the CVE line. It is empty when there is no CVE link, and RenderTableSection
        /// then drops it.
        /// </summary>
        private static IEnumerable<string> PausedDetailRows(Notification n)
        {
            yield return MapCve(n);
        }

        private static string MapTitle(Notification n) =>
            HtmlComponents.LinkedTitle(n.Title, n.MoreInfoURL);

        /// <summary>
        /// Formatted with the current culture's short date pattern.
        /// </summary>
        private static string MapResumeDate(Notification n) =>
            HtmlComponents.Escape(n.ResumeDate.ToShortDateString());

        private static string MapSize(Notification n) =>
            HtmlComponents.Escape(CylaTra.FileSystem.GetFormattedFileSize(n.Size));

        private static string MapClassification(Notification n) =>
            HtmlComponents.Escape(n.Classification);

        private static string MapSeverity(Notification n) =>
            HtmlComponents.SeveritySpan(n.Severity);

        private static string MapCve(Notification n)
        {
            var link = n.GetCveLink();
            return string.IsNullOrEmpty(link) ? string.Empty : "<b>CVEs:</b> " + link;
        }

        private static string MapError(Notification n) =>
            HtmlComponents.Escape(n.ErrorMessage);

        /// <summary>
        /// Sort key that puts required, available, available without enrollment and
        /// uninstall intents first, in that order, followed by any other intent.
        /// </summary>
        internal static string IntentSortKey(string intent)
        {
            // Trims and lower-cases first, so "Required " maps to "0". Unknown intents get "4"
            // plus their original text, so "Custom" becomes "4Custom" and sorts after the four
            // known intents. A null intent becomes "4".
            switch ((intent ?? string.Empty).Trim().ToLowerInvariant())
            {
                case "required":    return "0";
                case "available":   return "1";
                case "availablewithoutenrollment": return "2";
                case "uninstall":   return "3";
                default:            return "4" + intent;
            }
        }

        /// <summary>
        /// Groups the Intune assignments by intent and lists the group names under each intent.
        /// </summary>
        private static string MapAssignments(Notification n)
        {
            // Failure is checked first, so a failed item shows this message even if it has
            // assignments.
            if (n.Status == PelbeFen.Enums.PublishingResult.Failed)
                return "No assignments added as deployment failed";

            if (n.IntuneAssignments == null || n.IntuneAssignments.Count == 0)
                return "Published without assignments";

            // Drops assignments without a group name. It groups by trimmed intent
            // case-insensitively, so "required" and "Required " merge into one group. It then
            // orders groups with IntentSortKey and gives each a readable intent label.
            var groups = n.IntuneAssignments
                .Where(a => !string.IsNullOrWhiteSpace(a.GroupName))
                .GroupBy(a => (a.Intent ?? string.Empty).Trim(), StringComparer.OrdinalIgnoreCase)
                .OrderBy(g => IntentSortKey(g.Key))
                .Select(g => new HtmlComponents.AssignmentGroup(
                    FormatIntent(g.Key),
                    g.Select(a => a.GroupName).ToList()))
                    .ToList<HtmlComponents.AssignmentGroup>();

            // Reached when every assignment had a blank group name, which gives the same text as
            // having none.
            if (groups.Count == 0)
                return "Published without assignments";

            return HtmlComponents.AssignmentGroups(groups);
        }

        private static string FormatIntent(string intent)
        {
            // Blank intents are all grouped under "Other".
            if (string.IsNullOrWhiteSpace(intent))
                return "Other";

            switch (intent.Trim().ToLowerInvariant())
            {
                case "required":
                    return "Required";
                case "available":
                    return "Available";
                case "availablewithoutenrollment":
                    return "Available Without Enrollment";
                case "uninstall":
                    return "Uninstall";
                default:
                    // Unknown intents are title-cased in the current culture, so "someintent"
                    // becomes "Someintent".
                    return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(intent.Trim());
            }
        }

        /// <summary>
        /// One combined table: for each category in order, its successes, then warnings, then
        /// failures, across all tenants.
        /// </summary>
        private void BuildShortReport()
        {
            var allItems = new List<Notification>();

            foreach (var category in _reportCategories)
            {
                foreach (var status in _reportStatuses)
                {
                    allItems.AddRange(
                        _notifCollector.GetItems(category.Kinds, status));
                }
            }

            // MapType as group key writes a type separator whenever consecutive rows change type.
            RenderTableSection("Short Report", "#2EB6FF", ShortColumns, allItems,
                RowShort, darkHeaderText: true, groupKey: MapType);
        }

        private void BuildExtendedReport()
        {
            // The "Extended Report" band is written once, before the first category that has
            // items. Nothing is written when every category is empty.
            var bandHeaderWritten = false;

            foreach (var category in _reportCategories)
            {
                if (CategoryItemCount(category) == 0)
                    continue;

                if (!bandHeaderWritten)
                {
                    _builder.Append(HtmlComponents.ReportBandHeader("Extended Report"));
                    bandHeaderWritten = true;
                }

                _builder.Append(HtmlComponents.CategoryHeader(category.DisplayName));

                // Intune categories get one block per tenant, skipping tenants with no items in
                // this category. Other categories are rendered once with no tenant filter.
                if (category.IsIntune)
                {
                    foreach (var tenant in _notifCollector.GetTenants())
                    {
                        if (TenantCategoryItemCount(category, tenant) == 0)
                            continue;

                        _builder.Append(HtmlComponents.IntuneTenantDivider(tenant.Value));
                        RenderExtendedStatusSections(category, tenant);
                    }
                }
                else
                {
                    RenderExtendedStatusSections(category, null);
                }
            }
        }

        private void RenderExtendedStatusSections(ReportCategory category,
            KeyValuePair<Guid, string>? tenant)
        {
            // Up to three tables per category or tenant, one per status, each omitted when empty.
            // Warning tables use dark header text.
            foreach (var status in _reportStatuses)
            {
                var items = GetCategoryItems(category, status, tenant);

                RenderTableSection(ExtendedStatusTitle(status), HtmlComponents.StatusColor(status),
                    ExtendedColumns, items, RowExtended,
                    n => ExtendedDetailRows(n, category.ShowAssignments),
                    darkHeaderText: status == PelbeFen.Enums.PublishingResult.Warning);
            }
        }

        private List<Notification> GetCategoryItems(ReportCategory category,
            PelbeFen.Enums.PublishingResult status, KeyValuePair<Guid, string>? tenant)
        {
            // With a tenant, each kind is queried separately and the results joined, so items are
            // grouped by kind in Kinds order. Without one, a single query covers all kinds.
            if (tenant.HasValue)
            {
                return category.Kinds
                    .SelectMany(kind => _notifCollector.GetItems(kind, status, tenant.Value))
                    .ToList();
            }

            return _notifCollector.GetItems(category.Kinds, status).ToList();
        }

        /// <summary>
        /// Counts across the three report statuses. Zero means the category header is skipped in
        /// the extended report.
        /// </summary>
        private int CategoryItemCount(ReportCategory category)
        {
            var count = 0;
            foreach (var status in _reportStatuses)
                count += _notifCollector.Count(category.Kinds, status);
            return count;
        }

        private int TenantCategoryItemCount(ReportCategory category, KeyValuePair<Guid, string> tenant)
        {
            var count = 0;
            foreach (var kind in category.Kinds)
                foreach (var status in _reportStatuses)
                    count += _notifCollector.Count(kind, status, tenant);
            return count;
        }

        /// <summary>
        /// Any status other than Success or Warning gets the "Failed" title.
        /// </summary>
        private static string ExtendedStatusTitle(PelbeFen.Enums.PublishingResult status)
        {
            switch (status)
            {
                case PelbeFen.Enums.PublishingResult.Success:
                    return "Success";
                case PelbeFen.Enums.PublishingResult.Warning:
                    return "Warnings";
                default:
                    return "Failed";
            }
        }

        // ---------------- Row mappers ----------------

        private static string RowShort(Notification n) =>
              HtmlComponents.Cell(MapName(n), 3)
            + HtmlComponents.Cell(MapType(n))
            + HtmlComponents.Cell(MapVersion(n))
            + HtmlComponents.Cell(MapStatus(n));

        /// <summary>
        /// Cell order and spans follow ExtendedColumns.
        /// </summary>
        private static string RowExtended(Notification n) =>
              HtmlComponents.Cell(MapName(n), 2)
            + HtmlComponents.Cell(MapClassification(n))
            + HtmlComponents.Cell(MapSeverity(n))
            + HtmlComponents.Cell(MapSize(n), 1)
            + HtmlComponents.Cell(MapStatus(n));

        /// <summary>
        /// Detail rows are yielded in this order: assignments (only for categories that show them),
        /// CVE, release notes, error. Empty strings are dropped by RenderTableSection.
        /// </summary>
        private static IEnumerable<string> ExtendedDetailRows(Notification n, bool showAssignments)
        {
            if (showAssignments)
                yield return MapAssignments(n);
            yield return MapCve(n);
            yield return MapReleaseNotes(n);
            yield return MapError(n);
        }

        private static string MapName(Notification n)
        {
            // Auto-enrolled items show Product when it is set. Other items show Title, falling
            // back to Product when Title is empty.
            var displayName = IsAutoEnrolled(n.TaskType) && !string.IsNullOrEmpty(n.Product)
                ? n.Product
                : (string.IsNullOrEmpty(n.Title) ? n.Product : n.Title);

            var linked = HtmlComponents.LinkedTitle(displayName, n.MoreInfoURL);
            if (n.IsLocalContent)
                linked += " " + HtmlComponents.LocalContentPill();

            return HtmlComponents.IconTitle(n.IconUrl, linked);
        }

        /// <summary>
        /// Checks are made in this order and the first match wins. No match gives an empty string,
        /// which adds no separator in the short report.
        /// </summary>
        private static string MapType(Notification n)
        {
            if (n.TestNotificationCategory(PelbeFen.Enums.TaskCategory.WsusUpdate))
                return "WSUS";
            if (n.TestNotificationCategory(PelbeFen.Enums.TaskCategory.ConfigMgrApp))
                return "ConfigMgr";
            if (n.TestNotificationCategory(PelbeFen.Enums.TaskCategory.IntuneApp))
                return "Intune App";
            if (n.TestNotificationCategory(PelbeFen.Enums.TaskCategory.IntuneUpdate))
                return "Intune Update";
            return string.Empty;
        }

        private static bool IsAutoEnrolled(PelbeFen.Enums.TaskKind kind) =>
               kind == PelbeFen.Enums.TaskKind.AutoEnrolledIntuneApplication
            || kind == PelbeFen.Enums.TaskKind.AutoEnrolledConfigMgrApplication
            || kind == PelbeFen.Enums.TaskKind.AutoEnrolledUpdate
            || kind == PelbeFen.Enums.TaskKind.AutoEnrolledIntuneUpdate;

        private static string MapVersion(Notification n) => HtmlComponents.Escape(n.Version);

        private static string MapStatus(Notification n) =>
            HtmlComponents.StatusPill(n.Status);

        private static string MapReleaseNotes(Notification n) =>
            string.IsNullOrEmpty(n.ReleaseNotes)
                ? string.Empty
                : "<b>Release Notes:</b> " + HtmlComponents.Escape(n.ReleaseNotes);

        /// <summary>
        /// Only EnvironmentWarning items with a Warning result. Each message is escaped and shown
        /// on its own row.
        /// </summary>
        private void BuildEnvironmentWarningsSection()
        {
            var warnings = _notifCollector
                .GetItems(PelbeFen.Enums.TaskKind.EnvironmentWarning,
                    PelbeFen.Enums.PublishingResult.Warning)
                .ToList();

            if (warnings.Count == 0)
                return;

            _builder.Append(HtmlComponents.SectionStart(
                "Environment Warnings", "#FFC700", darkText: true));
            RenderMessageRows(warnings.Select(warning => HtmlComponents.Escape(warning.ErrorMessage)));
            _builder.Append(HtmlComponents.SectionEnd());
        }

        /// <summary>
        /// Failed alerts (disk space, certificates, licence, ...) and a missing ConfigMgr console on
        /// this server; nothing is written when there are neither.
        /// </summary>
        private void BuildEnvironmentErrorsSection(string machineName)
        {
            // Failed alerts come first. The missing-console message is added last, and the section
            // is skipped only when both sources are empty.
            var errors = _notifCollector
                .GetItems(new[] { PelbeFen.Enums.TaskCategory.Alert },
                    PelbeFen.Enums.PublishingResult.Failed)
                .Select(error => HtmlComponents.Escape(error.ErrorMessage))
                .ToList();

            if (IsMissingSccmConsole)
                errors.Add(HtmlComponents.Escape($"The ConfigMgr console is not installed on {machineName}."));

            if (errors.Count == 0)
                return;

            _builder.Append(HtmlComponents.SectionStart("Environment Errors", "#FE7182"));
            RenderMessageRows(errors);
            _builder.Append(HtmlComponents.SectionEnd());
        }

        /// <summary>
        /// Paused WSUS updates, paused and delayed ConfigMgr applications; the Intune ones follow
        /// per tenant in BuildIntunePausedSections.
        /// </summary>
        private void BuildPausedAndDelayedSection()
        {
            // The delayed table uses the same layout, but its date column is titled as an expiry
            // date.
            RenderTableSection("Paused Updates", "#FFC700", ColumnsPaused("Updates Paused"),
                _notifCollector.GetItems(PelbeFen.Enums.TaskKind.UpdatePaused,
                    PelbeFen.Enums.PublishingResult.Warning).ToList(),
                RowPaused, PausedDetailRows, darkHeaderText: true);

            RenderTableSection("Paused ConfigMgr Applications", "#FFC700",
                ColumnsPaused("Applications Paused"),
                _notifCollector.GetItems(PelbeFen.Enums.TaskKind.PackagePaused,
                    PelbeFen.Enums.PublishingResult.Warning).ToList(),
                RowPaused, PausedDetailRows, darkHeaderText: true);

            RenderTableSection("Delayed ConfigMgr Applications", "#FFC700",
                ColumnsPaused("Applications Delayed", "Delay Expiration Date"),
                _notifCollector.GetItems(PelbeFen.Enums.TaskKind.PackageDelayed,
                    PelbeFen.Enums.PublishingResult.Warning).ToList(),
                RowPaused, PausedDetailRows, darkHeaderText: true);
        }

        private void BuildNetworkReachabilitySection()
        {
            var report = _notifCollector.NetworkReachability;
            // With no reachability data the section is omitted entirely.
            if (report == null)
                return;

            // Without failures the section is only written when healthy results were requested.
            if (!report.HasFailures && !_notifCollector.ReportNetworkReachabilityWhenHealthy)
                return;

            // Critical failures give a red section and other failures a yellow one. A fully
            // healthy report is shown only when requested and gets a green section.
            if (report.HasCriticalFailures)
                _builder.Append(HtmlComponents.SectionStart("Required Network Endpoints Unreachable", "#FE7182", darkText: false));
            else if (report.HasFailures)
                _builder.Append(HtmlComponents.SectionStart("Network Endpoints Unreachable", "#FFC700", darkText: true));
            else
                _builder.Append(HtmlComponents.SectionStart("Network Endpoints Reachable", "#50CD89", darkText: false));

            _builder.Append(HtmlComponents.HeaderRow(new[]
            {
                new ReportColumn("Endpoint", 2, "30%"),
                new ReportColumn("Status", 1, "14%"),
                new ReportColumn("Used for", 1, "22%"),
                new ReportColumn("Detail", 2, "34%")
            }));

            // When anything failed, only the failures are listed; otherwise all results are.
            foreach (var result in report.HasFailures ? (IEnumerable<AlroRex.ConfigApi.DTOs.EndpointReachabilityResult>)report.Failures : report.Results)
            {
                // The "(required)" tag marks critical endpoints that failed.
                var requiredTag = result.IsCritical && result.IsFailure ? " (required)" : string.Empty;

                _builder.Append(HtmlComponents.RowStart(_rowIsOdd));
                _builder.Append(HtmlComponents.Cell(HtmlComponents.Escape(result.Scheme + "://" + result.Address), 2));
                _builder.Append(HtmlComponents.Cell(HtmlComponents.Escape(result.StatusDisplay + requiredTag)));
                _builder.Append(HtmlComponents.Cell(HtmlComponents.Escape(result.Reason)));
                _builder.Append(HtmlComponents.Cell(HtmlComponents.Escape(result.Detail), 2));
                _builder.Append(HtmlComponents.RowEnd());
                _rowIsOdd = !_rowIsOdd;
            }

            // A closing full-width row says where and when the check ran, whether a proxy was
            // used, and a one-line conclusion.
            var transport = report.ProxyUsed ? "through the configured proxy" : "direct connection";
            var summary = report.HasFailures
                ? "Allow these addresses through your firewall or proxy."
                : "Every required network endpoint was reachable.";
            RenderMessageRows(new[]
            {
                HtmlComponents.Escape($"Checked from {report.ServerName} at {report.CheckedAtUtc.ToLocalTime()} ({transport}). {summary}")
            });

            _builder.Append(HtmlComponents.SectionEnd());
        }

        /// <summary>
        /// Immutable description of one report category, used by both the short and the extended
        /// report.
        /// </summary>
        private sealed class ReportCategory
        {
            public ReportCategory(string displayName, bool isIntune, bool showAssignments,
                params PelbeFen.Enums.TaskKind[] kinds)
            {
                DisplayName = displayName;
                IsIntune = isIntune;
                ShowAssignments = showAssignments;
                Kinds = kinds;
            }

            public string DisplayName { get; }
            public bool IsIntune { get; }
            public bool ShowAssignments { get; }
            public PelbeFen.Enums.TaskKind[] Kinds { get; }
        }
    }
}
