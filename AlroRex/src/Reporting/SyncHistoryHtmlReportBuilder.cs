/*
 * Turns a list of sync results into one complete HTML page, returned as a string. Build drops null
 * input and null entries and sorts the rest newest first. It then concatenates the header,
 * summary, per-sync details and footer in that fixed order, and Period and Header rely on that
 * ordering. Text taken from sync records passes through HtmlComponents.Escape, while fixed markup
 * and numbers formatted by Number go in directly. The stylesheet, font and logo come from embedded
 * resources, read once per process through Lazy fields and inlined as text or base64 data URIs.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using AlroRex.Notifications.Helpers;

namespace AlroRex.Reporting;

/// <summary>
/// Builds the self-contained HTML report for sync history: a masthead with a status
/// headline, a strip of key metrics, a plain-English summary, collapsible per-sync details with
/// figure-captioned data tables, footnotes, and the stylesheet embedded in the page so the
/// document carries no external dependencies.
/// </summary>
internal static class SyncHistoryHtmlReportBuilder
{
	/// <summary>
	/// Shared by the meta block, the footer and each sync's summary line; the invariant culture
	/// keeps the output the same whatever the server's locale.
	/// </summary>
	private const string DateFormat = "yyyy-MM-dd HH:mm:ss";
	private const string ReportTitle = "Sync History Report";
	private const string StylesheetResource = "AlroRex.Reporting.SyncHistoryReport.css";
	private const string FontResource = "AlroRex.Reporting.SyncHistoryReportPoppins.ttf";
	private const string LogoResource = "AlroRex.Reporting.SyncHistoryReportLogo.png";

	/// <summary>
	/// Lazy defers reading the embedded resources until the first report and reuses the result for
	/// every later one; in its default mode, concurrent first calls still load only once.
	/// </summary>
	private static readonly Lazy<string> Stylesheet = new(LoadStylesheet);
	/// <summary>
	/// Becomes an empty string if the PNG resource is absent (see DataUri).
	/// </summary>
	private static readonly Lazy<string> LogoDataUri = new(() => DataUri(LogoResource, "image/png"));

	/// <summary>
	/// generatedLocal is printed exactly as given, with no time-zone conversion.
	/// </summary>
	internal static string Build(IReadOnlyList<SyncResult> syncs, string serverName, DateTime generatedLocal)
	{
		// Index 0 holds the latest start and the last index the earliest; Period reads both ends.
		List<SyncResult> ordered = (syncs ?? new List<SyncResult>()).Where(s => s != null).OrderByDescending(s => s.StartUtc).ToList();
		string period = Period(ordered);

		StringBuilder report = new StringBuilder();
		report.AppendLine("<!DOCTYPE html>");
		report.AppendLine("<html lang=\"en\">");
		report.AppendLine("<head>");
		report.AppendLine("<meta charset=\"utf-8\">");
		report.AppendLine("<meta name=\"viewport\" content=\"width=device-width, initial-scale=1\">");
		report.AppendLine("<meta name=\"color-scheme\" content=\"light dark\">");
		report.AppendLine("<title>" + HtmlComponents.Escape(ReportTitle) + " - " + HtmlComponents.Escape(period) + "</title>");
		report.AppendLine("<style>");
		report.AppendLine(Stylesheet.Value);
		report.AppendLine("</style>");
		report.AppendLine("</head>");
		report.AppendLine("<body class=\"rpt\">");
		report.Append(Header(ordered, serverName, generatedLocal, period));
		report.Append(SummarySection(ordered));
		report.Append(SyncsSection(ordered));
		report.Append(Footer(generatedLocal));
		// Opens every collapsed details element before printing, so a printed copy shows all
		// per-sync tables, not just the failed ones that start open.
		report.AppendLine("<script>addEventListener('beforeprint', function () { document.querySelectorAll('details').forEach(function (d) { d.open = true; }); });</script>");
		report.AppendLine("</body>");
		report.AppendLine("</html>");
		return report.ToString();
	}

	private static string Header(IReadOnlyList<SyncResult> syncs, string serverName, DateTime generatedLocal, string period)
	{
		// The badge has three outcomes: an empty list, zero failures, or a count such as "3 failed
		// syncs". Plural turns a count of one into "1 failed sync".
		int failed = syncs.Count(s => !s.Succeeded);
		string badge = syncs.Count == 0
			? "<span class=\"badge\">No syncs</span>"
			: failed == 0
				? "<span class=\"badge success\">All syncs succeeded</span>"
				: "<span class=\"badge error\">" + Number(failed) + " failed " + Plural(failed, "sync", "syncs") + "</span>";

		return "<header class=\"rpt-header\">\r\n"
			+ "  <div class=\"title\">\r\n"
			+ "    <img src=\"" + LogoDataUri.Value + "\" alt=\"RallaTix\" height=\"40\" style=\"height: 40px; width: auto; align-self: flex-start;\">\r\n"
			+ "    <span class=\"eyebrow\">Sync history</span>\r\n"
			+ "    <h1>" + HtmlComponents.Escape(ReportTitle) + "</h1>\r\n"
			+ "  </div>\r\n  " + badge + "\r\n</header>\r\n"
			+ "<dl class=\"meta\">\r\n"
			+ "  <div><dt>Generated</dt><dd>" + HtmlComponents.Escape(generatedLocal.ToString(DateFormat, CultureInfo.InvariantCulture)) + "</dd></div>\r\n"
			+ "  <div><dt>Server</dt><dd>" + HtmlComponents.Escape(Dash(serverName)) + "</dd></div>\r\n"
			+ "  <div><dt>Period</dt><dd>" + HtmlComponents.Escape(period) + "</dd></div>\r\n"
			+ "  <div><dt>Syncs</dt><dd>" + Number(syncs.Count) + "</dd></div>\r\n"
			+ "</dl>\r\n";
	}

	private static string SummarySection(IReadOnlyList<SyncResult> syncs)
	{
		// Null Targets lists count as empty, so the sums below never meet null. Totals span every
		// target of every sync: two syncs with one target each, publishing 4 and 6, give a
		// Published figure of 10.
		List<SyncResultTargetSummary> targets = syncs.SelectMany(s => s.Targets ?? new List<SyncResultTargetSummary>()).ToList();
		int succeeded = syncs.Count(s => s.Succeeded);
		int failed = syncs.Count - succeeded;
		int published = targets.Sum(t => t.Published);
		int updated = targets.Sum(t => t.Updated);
		int failedItems = targets.Sum(t => t.Failed);

		// The "bad" and "good" classes only choose the colouring of the line under each KPI value.
		string failedSyncsDelta = failed > 0
			? "<span class=\"kpi-delta bad\">" + Number(failed) + " failed</span>"
			: "<span class=\"kpi-delta good\">None failed</span>";
		string failedItemsDelta = failedItems > 0
			? "<span class=\"kpi-delta bad\">Needs attention</span>"
			: "<span class=\"kpi-delta good\">No failures</span>";

		// Published and updated share one KPI tile whose value is their sum, and the line under it
		// shows the split.
		return "<section class=\"rpt-section\">\r\n"
			+ "  <h2><span class=\"sec-num\">01</span> Summary</h2>\r\n"
			+ "  <div class=\"stack\">\r\n"
			+ "    <div class=\"kpis\">\r\n"
			+ "      " + Kpi("Syncs", syncs.Count, "<span class=\"kpi-delta\">In this report</span>") + "\r\n"
			+ "      " + Kpi("Succeeded", succeeded, failedSyncsDelta) + "\r\n"
			+ "      " + Kpi("Published and updated", published + updated, "<span class=\"kpi-delta\">" + Number(published) + " published, " + Number(updated) + " updated</span>") + "\r\n"
			+ "      " + Kpi("Failed items", failedItems, failedItemsDelta) + "\r\n"
			+ "    </div>\r\n"
			+ "    <div class=\"summary\"><p>" + SummarySentence(syncs, succeeded, published, updated, failedItems) + "</p></div>\r\n"
			+ "  </div>\r\n"
			+ "</section>\r\n";
	}

	private static string Kpi(string label, int value, string deltaHtml)
	{
		return "<div class=\"kpi\"><span class=\"kpi-label\">" + HtmlComponents.Escape(label) + "</span><span class=\"kpi-value\">" + Number(value) + "</span>" + deltaHtml + "</div>";
	}

	private static string SummarySentence(IReadOnlyList<SyncResult> syncs, int succeeded, int published, int updated, int failedItems)
	{
		// Same wording as the empty message in SyncsSection.
		if (syncs.Count == 0)
		{
			return "No sync history matched the selected range.";
		}

		// Example: 3 of 4 syncs succeeding, with 5 published and 0 updated, reads "3 of 4 syncs
		// succeeded. They published 5 and updated 0 items, with no item failures."
		return "<strong>" + Number(succeeded) + " of " + Number(syncs.Count) + "</strong> " + Plural(syncs.Count, "sync", "syncs")
			+ " succeeded. They published " + Number(published) + " and updated " + Number(updated) + " " + Plural(published + updated, "item", "items")
			+ ", " + (failedItems == 0 ? "with no item failures." : "and <strong>" + Number(failedItems) + " " + Plural(failedItems, "item", "items") + " failed</strong>.");
	}

	private static string SyncsSection(IReadOnlyList<SyncResult> syncs)
	{
		StringBuilder section = new StringBuilder();
		section.AppendLine("<section class=\"rpt-section\">");
		section.AppendLine("  <h2><span class=\"sec-num\">02</span> Syncs</h2>");
		section.AppendLine("  <div class=\"stack\">");
		// There is no early return, so the heading and wrapper still surround the empty message
		// and the loop below does nothing.
		if (syncs.Count == 0)
		{
			section.AppendLine("    <div class=\"summary\"><p>No sync history matched the selected range.</p></div>");
		}

		foreach (SyncResult sync in syncs)
		{
			section.Append(SyncDetails(sync));
		}

		section.AppendLine("  </div>");
		section.AppendLine("</section>");
		return section.ToString();
	}

	private static string SyncDetails(SyncResult sync)
	{
		// Failed syncs open by default so the problem is not one expansion away.
		string duration = FormatDuration(sync);
		// A blank trigger type shows as "Unknown" in the info badge.
		string trigger = string.IsNullOrWhiteSpace(sync.TriggerType) ? "Unknown" : sync.TriggerType;
		string status = sync.Succeeded ? "<span class=\"badge success\">Succeeded</span>" : "<span class=\"badge error\">Failed</span>";

		StringBuilder html = new StringBuilder();
		html.AppendLine("<details" + (sync.Succeeded ? string.Empty : " open") + ">");
		// The duration caption is left out when FormatDuration returns empty, that is, when the
		// end is not after the start.
		html.AppendLine("  <summary><span>" + FormatLocal(sync.StartUtc, DateFormat) + "</span>" + (duration.Length > 0 ? "<span class=\"caption\">" + HtmlComponents.Escape(duration) + "</span>" : string.Empty) + "<span style=\"margin-left: auto; display: inline-flex; gap: 8px;\"><span class=\"badge info\">" + HtmlComponents.Escape(trigger) + "</span>" + status + "</span></summary>");
		html.AppendLine("  <div class=\"body\"><div class=\"stack\">");
		html.Append(SyncMeta(sync));
		// Only a non-blank sync-level error produces the callout; per-item errors appear in the
		// Items table instead.
		if (!string.IsNullOrWhiteSpace(sync.ErrorMessage))
		{
			html.AppendLine("<div class=\"callout error\"><span class=\"ico\" aria-hidden=\"true\">&#9888;</span><strong>Sync failed</strong><p>" + HtmlComponents.Escape(sync.ErrorMessage) + "</p></div>");
		}

		// TargetsTable may return nothing, while ItemsTable always renders and uses a placeholder
		// row when empty.
		html.Append(TargetsTable(sync.Targets));
		html.Append(ItemsTable(sync.Items));
		html.AppendLine("  </div></div>");
		html.AppendLine("</details>");
		return html.ToString();
	}

	private static string SyncMeta(SyncResult sync)
	{
		// A null Scope shows "No" here, and the null-conditional accesses below render as "-"
		// through Dash.
		string priorityOnly = sync.Scope != null && sync.Scope.PriorityOnly ? "Yes" : "No";
		return "<dl class=\"meta\" style=\"margin-top: 0;\">\r\n"
			+ "  <div><dt>Sync ID</dt><dd><code>" + HtmlComponents.Escape(sync.Id.ToString()) + "</code></dd></div>\r\n"
			+ "  <div><dt>Schedules</dt><dd>" + HtmlComponents.Escape(JoinOrDash(sync.TriggeringSchedules?.Select(s => s.Name))) + "</dd></div>\r\n"
			+ "  <div><dt>Targets</dt><dd>" + HtmlComponents.Escape(Dash(sync.Scope?.Targets)) + "</dd></div>\r\n"
			+ "  <div><dt>Sources</dt><dd>" + HtmlComponents.Escape(Dash(sync.Scope?.Sources)) + "</dd></div>\r\n"
			+ "  <div><dt>Tenants</dt><dd>" + HtmlComponents.Escape(Dash(sync.Scope?.Tenants)) + "</dd></div>\r\n"
			+ "  <div><dt>Priority only</dt><dd>" + priorityOnly + "</dd></div>\r\n"
			+ "</dl>\r\n";
	}

	private static string TargetsTable(IReadOnlyList<SyncResultTargetSummary> targets)
	{
		// Returning empty omits the whole figure rather than showing an empty table.
		if (targets == null || targets.Count == 0)
		{
			return string.Empty;
		}

		StringBuilder table = new StringBuilder();
		table.AppendLine("<figure>");
		table.AppendLine("<figcaption><h3 class=\"block-title\">Targets</h3><span class=\"caption\">Package counts per publishing target</span></figcaption>");
		table.AppendLine("<div class=\"table-wrap\"><table>");
		table.AppendLine("<thead><tr><th>Target</th><th class=\"num\">Candidates</th><th class=\"num\">Processed</th><th class=\"num\">Published</th><th class=\"num\">Updated</th><th class=\"num\">Failed</th><th class=\"num\">Filtered</th><th class=\"num\">Skipped</th></tr></thead>");
		table.AppendLine("<tbody>");
		foreach (SyncResultTargetSummary target in targets)
		{
			table.AppendLine("<tr><td class=\"main\">" + HtmlComponents.Escape(Dash(target.Target)) + "</td>" + NumCell(target.CandidatePackages) + NumCell(target.ProcessedPackages) + NumCell(target.Published) + NumCell(target.Updated) + NumCell(target.Failed) + NumCell(target.FilteredPackages) + NumCell(target.SkippedPackages) + "</tr>");
		}

		table.AppendLine("</tbody>");
		// The totals row appears only with two or more targets; with a single target it would
		// repeat that row.
		if (targets.Count > 1)
		{
			table.AppendLine("<tfoot><tr><td>Total</td>" + NumCell(targets.Sum(t => t.CandidatePackages)) + NumCell(targets.Sum(t => t.ProcessedPackages)) + NumCell(targets.Sum(t => t.Published)) + NumCell(targets.Sum(t => t.Updated)) + NumCell(targets.Sum(t => t.Failed)) + NumCell(targets.Sum(t => t.FilteredPackages)) + NumCell(targets.Sum(t => t.SkippedPackages)) + "</tr></tfoot>");
		}

		table.AppendLine("</table></div>");
		table.AppendLine("</figure>");
		return table.ToString();
	}

	private static string ItemsTable(IReadOnlyList<SyncResultItem> items)
	{
		// A null list and an empty list both give 0, so the caption reads "0 items recorded".
		int count = items?.Count ?? 0;
		StringBuilder table = new StringBuilder();
		table.AppendLine("<figure>");
		table.AppendLine("<figcaption><h3 class=\"block-title\">Items</h3><span class=\"caption\">" + Number(count) + " " + Plural(count, "item", "items") + " recorded, times are local</span></figcaption>");
		table.AppendLine("<div class=\"table-wrap\"><table class=\"compact\">");
		table.AppendLine("<thead><tr><th>Time</th><th>Target</th><th>Action</th><th>Update</th><th>Severity</th><th>Tenant</th><th>Status</th></tr></thead>");
		table.AppendLine("<tbody>");
		if (count == 0)
		{
			// The colspan matches the seven header columns above.
			table.AppendLine("<tr><td class=\"empty\" colspan=\"7\">No items were recorded for this sync.</td></tr>");
		}
		else
		{
			// Items run oldest to newest within a sync, the reverse of the sync order. Only the
			// local clock time is shown, since the date is already on the sync's summary line.
			foreach (SyncResultItem item in items.OrderBy(i => i.TimestampUtc))
			{
				table.AppendLine("<tr><td>" + HtmlComponents.Escape(EnsureUtc(item.TimestampUtc).ToLocalTime().ToString("HH:mm:ss", CultureInfo.InvariantCulture)) + "</td><td>" + HtmlComponents.Escape(Dash(item.Target)) + "</td><td>" + HtmlComponents.Escape(Dash(item.Action)) + "</td><td class=\"main\">" + UpdateCell(item) + "</td>" + SeverityCell(item) + (string.IsNullOrWhiteSpace(item.TenantName) ? "<td class=\"na\">-</td>" : "<td>" + HtmlComponents.Escape(item.TenantName) + "</td>") + "<td>" + StatusCell(item) + "</td></tr>");
			}
		}

		table.AppendLine("</tbody>");
		table.AppendLine("</table></div>");
		table.AppendLine("</figure>");
		return table.ToString();
	}

	private static string UpdateCell(SyncResultItem item)
	{
		// Title is used first, then ProductName, then "-" if both are blank. The name is escaped
		// once here, so it must not be escaped again when wrapped in the link.
		string name = HtmlComponents.Escape(Dash(string.IsNullOrWhiteSpace(item.Title) ? item.ProductName : item.Title));
		// Only absolute http or https URLs become links; relative values, other schemes or
		// unparsable text leave the plain name.
		string cell = IsHttpUrl(item.MoreInfoUrl) ? "<a href=\"" + HtmlComponents.Escape(item.MoreInfoUrl) + "\">" + name + "</a>" : name;

		// Blank parts are skipped before joining: a vendor of V and a version of 2.1 give "V -
		// 2.1", and a missing vendor leaves just "2.1".
		List<string> detail = new[] { item.Vendor, item.Version }.Where(v => !string.IsNullOrWhiteSpace(v)).ToList();
		if (detail.Count > 0)
		{
			cell += "<br><span class=\"caption\">" + HtmlComponents.Escape(string.Join(" - ", detail)) + "</span>";
		}

		if (item.IsLocalContent)
		{
			cell += "<br><span class=\"badge approved\">Local content</span>";
		}

		return cell;
	}

	private static string SeverityCell(SyncResultItem item)
	{
		bool hasSeverity = !string.IsNullOrWhiteSpace(item.Severity);
		bool hasCves = item.CveIds != null && item.CveIds.Count > 0;
		// Unlike UpdateCell and StatusCell, this returns the whole td. When there is neither a
		// severity nor any CVE ID, it is a dash cell with the "na" class.
		if (!hasSeverity && !hasCves)
		{
			return "<td class=\"na\">-</td>";
		}

		// The severity text is shown as given; only its CSS class is normalised.
		string content = hasSeverity ? "<span class=\"badge " + SeverityClass(item.Severity) + "\">" + HtmlComponents.Escape(item.Severity) + "</span>" : string.Empty;
		if (hasCves)
		{
			// Each CVE ID is escaped and wrapped in its own code element, then the IDs are
			// comma-joined.
			content += (content.Length > 0 ? "<br>" : string.Empty) + "<span class=\"caption\">" + string.Join(", ", item.CveIds.Select(c => "<code>" + HtmlComponents.Escape(c) + "</code>")) + "</span>";
		}

		return "<td>" + content + "</td>";
	}

	private static string SeverityClass(string severity)
	{
		// Matching ignores case and surrounding spaces, so " High " maps to "high" and "moderate"
		// folds into "medium". Null or unrecognised values give an empty class, leaving a plain
		// badge.
		switch ((severity ?? string.Empty).Trim().ToLowerInvariant())
		{
			case "critical":
				return "critical";
			case "high":
				return "high";
			case "medium":
			case "moderate":
				return "medium";
			case "low":
				return "low";
			default:
				return string.Empty;
		}
	}

	private static string StatusCell(SyncResultItem item)
	{
		string badge;
		// Only "Success" and "Warning", in any case, get their own colours. Every other status,
		// including a blank one, becomes an error badge, and a blank status is labelled "Unknown".
		if (string.Equals(item.Status, "Success", StringComparison.OrdinalIgnoreCase))
		{
			badge = "<span class=\"badge success\">Success</span>";
		}
		else if (string.Equals(item.Status, "Warning", StringComparison.OrdinalIgnoreCase))
		{
			badge = "<span class=\"badge warning\">Warning</span>";
		}
		else
		{
			badge = "<span class=\"badge error\">" + HtmlComponents.Escape(string.IsNullOrWhiteSpace(item.Status) ? "Unknown" : item.Status) + "</span>";
		}

		// Item error text goes under the badge whatever the status.
		if (!string.IsNullOrWhiteSpace(item.ErrorMessage))
		{
			badge += "<br><span class=\"caption\">" + HtmlComponents.Escape(item.ErrorMessage) + "</span>";
		}

		return badge;
	}

	private static string Footer(DateTime generatedLocal)
	{
		return "<footer class=\"footnotes\">\r\n"
			+ "  <ol>\r\n"
			+ "    <li>Generated by RallaTix Publisher on " + HtmlComponents.Escape(generatedLocal.ToString(DateFormat, CultureInfo.InvariantCulture)) + ". All times are local to the server.</li>\r\n"
			+ "    <li>Sync history is retained for 60 days. Item counts reflect what the service recorded for each sync.</li>\r\n"
			+ "  </ol>\r\n"
			+ "</footer>\r\n";
	}

	private static string Period(IReadOnlyList<SyncResult> syncs)
	{
		if (syncs.Count == 0)
		{
			// This text also ends up in the page title.
			return "No syncs";
		}

		// Depends on the descending order from Build. Syncs started at 08:00 and 10:00 local on
		// one day give "<date> 08:00 to <date> 10:00".
		return FormatLocal(syncs[syncs.Count - 1].StartUtc, "yyyy-MM-dd HH:mm") + " to " + FormatLocal(syncs[0].StartUtc, "yyyy-MM-dd HH:mm");
	}

	private static string NumCell(int value)
	{
		return "<td class=\"num\">" + Number(value) + "</td>";
	}

	private static string Number(int value)
	{
		// N0 with the invariant culture adds comma group separators and no decimals, so 12345
		// becomes "12,345".
		return value.ToString("N0", CultureInfo.InvariantCulture);
	}

	private static string Plural(int count, string singular, string plural)
	{
		// Only exactly 1 is singular; 0 takes the plural, as in "0 items".
		return count == 1 ? singular : plural;
	}

	private static string Dash(string value)
	{
		return string.IsNullOrWhiteSpace(value) ? "-" : value;
	}

	private static string JoinOrDash(IEnumerable<string> values)
	{
		// Blank entries are removed before joining, so a list of only blanks yields "-".
		List<string> items = values == null ? new List<string>() : values.Where(v => !string.IsNullOrWhiteSpace(v)).ToList();
		return items.Count == 0 ? "-" : string.Join(", ", items);
	}

	private static bool IsHttpUrl(string value)
	{
		return Uri.TryCreate(value, UriKind.Absolute, out Uri uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
	}

	/// <summary>
	/// The default format equals DateFormat.
	/// </summary>
	private static string FormatLocal(DateTime utc, string format = "yyyy-MM-dd HH:mm:ss")
	{
		return EnsureUtc(utc).ToLocalTime().ToString(format, CultureInfo.InvariantCulture);
	}

	private static string FormatDuration(SyncResult sync)
	{
		// A zero or negative span produces no caption; this includes an EndUtc left at its default
		// value.
		if (sync.EndUtc <= sync.StartUtc)
		{
			return string.Empty;
		}

		TimeSpan duration = sync.EndUtc - sync.StartUtc;
		// 1h 5m 30s gives "1h 5m", with the seconds dropped. Two days give "48h 0m" because
		// TotalHours is used. 90s gives "1m 30s", 45.7s gives "45s", and anything under a second
		// gives "0s".
		if (duration.TotalHours >= 1)
		{
			return string.Format("{0}h {1}m", (int)duration.TotalHours, duration.Minutes);
		}

		if (duration.TotalMinutes >= 1)
		{
			return string.Format("{0}m {1}s", duration.Minutes, duration.Seconds);
		}

		return string.Format("{0}s", duration.Seconds);
	}

	private static DateTime EnsureUtc(DateTime value)
	{
		// An Unspecified kind is assumed to hold UTC already and is only relabelled, while a Local
		// value is converted.
		if (value.Kind == DateTimeKind.Utc)
		{
			return value;
		}

		return value.Kind == DateTimeKind.Local ? value.ToUniversalTime() : DateTime.SpecifyKind(value, DateTimeKind.Utc);
	}

	private static string LoadStylesheet()
	{
		string fontFace = string.Empty;
		string fontData = DataUri(FontResource, "font/ttf");
		// If the font resource is missing, fontFace stays empty and the @font-face rule is simply
		// omitted.
		if (fontData.Length > 0)
		{
			fontFace = "@font-face { font-family: \"Poppins\"; src: url(" + fontData + ") format(\"truetype\"); font-weight: 100 900; font-style: normal; }\n";
		}

		using (Stream stream = typeof(SyncHistoryHtmlReportBuilder).Assembly.GetManifestResourceStream(StylesheetResource))
		{
			// Without the stylesheet resource, the page still renders with only the optional font
			// rule.
			if (stream == null)
			{
				return fontFace;
			}

			using (StreamReader reader = new StreamReader(stream))
			{
				return fontFace + reader.ReadToEnd();
			}
		}
	}

	private static string DataUri(string resourceName, string mimeType)
	{
		// A missing resource yields an empty string instead of an exception; callers either check
		// its Length or embed it as is.
		using (Stream stream = typeof(SyncHistoryHtmlReportBuilder).Assembly.GetManifestResourceStream(resourceName))
		{
			if (stream == null)
			{
				return string.Empty;
			}

			using (MemoryStream buffer = new MemoryStream())
			{
				stream.CopyTo(buffer);
				// The whole resource is base64-encoded in memory, so each embedded file adds about
				// four thirds of its size to the page.
				return "data:" + mimeType + ";base64," + Convert.ToBase64String(buffer.ToArray());
			}
		}
	}
}
