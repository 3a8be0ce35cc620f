/*
 * Builds the HTML for a dark-themed report as strings that callers join in order. DocumentStart
 * opens the page shell and DocumentEnd closes it. In between, each band (header, sections,
 * dividers, footers) is wrapped in its own OuterTableOpen/OuterTableClose pair. SectionStart
 * leaves an inner grid table open, so HeaderRow, RowStart/Cell/RowEnd and GroupSeparatorRow output
 * must be appended before SectionEnd closes it. Plain text passes through Escape, while Cell,
 * IconTitle and FooterMessage take ready-made HTML. Pills get their background and border shades
 * from TintBackground and TintBorder, which switch on the color constants.
 */
using static PelbeFen.Enums;
using TordeNia.Licensing;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace AlroRex.Notifications.Helpers
{
    /// <summary>
    /// Describes one header cell for HeaderRow. ColSpan is written into the colspan attribute
    /// unchanged. A null or empty Width adds no width style, so the column is sized by the table's
    /// fixed layout.
    /// </summary>
    internal readonly struct ReportColumn
    {
        public ReportColumn(string header, int colSpan = 1, string width = null)
        {
            Header = header;
            ColSpan = colSpan;
            Width = width;
        }

        public string Header { get; }
        public int ColSpan { get; }
        public string Width { get; }
    }

    /// <summary>
    /// Shared generator of the report HTML components: document shell, header band, outer-wrapper
    /// sections, grid rows, status pills and the social footer. All visuals are driven by the
    /// inline design tokens defined below.
    /// </summary>
    internal static class HtmlComponents
    {
        // Design tokens (dark theme only).
        internal const string ColorPageBackground = "#151521";
        internal const string ColorSurface = "#1E1E2D";
        internal const string ColorBorder = "#3A3A50";
        internal const string ColorRowStripe = "#2A2A3C";
        internal const string ColorTextPrimary = "#FFFFFF";
        internal const string ColorTextMuted = "#ABADCF";
        internal const string ColorTextFaint = "#ABADCF";
        internal const string ColorTextFooter = "#858D97";
        /// <summary>
        /// The tinted tokens (accent, success, warning, failed, info, high, manual) are used as
        /// case labels in TintBackground and TintBorder. Their values must therefore stay distinct
        /// from one another, and a new tinted token needs a case in both switches.
        /// </summary>
        internal const string ColorAccent = "#1BBC9B";
        internal const string ColorSuccess = "#50CD89";
        internal const string ColorFailed = "#FE7182";
        internal const string ColorWarning = "#FFC700";
        /// <summary>
        /// Private, so outside callers cannot pass it to Pill; inside this class it is chosen only
        /// for the "important" severity and has its own tint entries.
        /// </summary>
        private const string ColorHigh = "#FF8A6E";
        internal const string ColorManual = "#A091FE";
        internal const string ColorInfo = "#2EB6FF";
        /// <summary>
        /// Neutral pill background used by TintBackground for any color without its own tint, for
        /// example the muted intent color.
        /// </summary>
        internal const string ColorPillFill = "#2A2A3C";
        internal const string FontStack = "Poppins,'Segoe UI',Arial,sans-serif";

        // Logo shown in the header band.
        internal const string LogoUrl = "https://cdn.example/images/logo-286x63.png";

        /// <summary>
        /// Fixed pixel width for the conditional mso wrapper table; other clients get 100% width
        /// capped by a max-width of the same value.
        /// </summary>
        private const int ReportWidth = 640;

        /// <summary>Opens the document: DOCTYPE, head (conditional comments, meta values and inline styles), outer wrapper, page shell table and inner container.</summary>
        internal static string DocumentStart(string title = "RallaTix Publishing Report")
        {
            // Inside this interpolated verbatim string, doubled braces emit literal CSS braces and
            // doubled quotes emit one quote. The markup ends with a container table, row and cell
            // still open, and DocumentEnd closes them.
            return $@"<!DOCTYPE html>
<html lang=""en"" xmlns=""http://www.w3.org/1999/xhtml"" xmlns:v=""urn:schemas-microsoft-com:vml"" xmlns:o=""urn:schemas-microsoft-com:office:office"">
<head>
    <meta charset=""utf-8"" />
    <meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />
    <meta name=""viewport"" content=""width=device-width, initial-scale=1"" />
    <meta name=""x-apple-disable-message-reformatting"" />
    <meta name=""color-scheme"" content=""dark only"" />
    <meta name=""supported-color-schemes"" content=""dark only"" />
    <!--[if !mso]><!-->
    <meta http-equiv=""X-UA-Compatible"" content=""IE=edge"" />
    <!--<![endif]-->
    <title>{Escape(title)}</title>
    <style type=""text/css"">
        :root {{ color-scheme: dark only; supported-color-schemes: dark only; }}
        #outlook a {{ padding: 0; }}
        body {{ margin: 0; padding: 0; -webkit-text-size-adjust: 100%; -ms-text-size-adjust: 100%; }}
        table, td {{ border-collapse: collapse; mso-table-lspace: 0pt; mso-table-rspace: 0pt; }}
        img {{ border: 0; height: auto; line-height: 100%; outline: none; text-decoration: none; -ms-interpolation-mode: bicubic; }}
        p {{ display: block; margin: 0; }}
        a {{ color: {ColorAccent}; text-decoration: underline; }}
    </style>
    <!--[if mso]>
    <noscript><xml><o:OfficeDocumentSettings><o:AllowPNG/><o:PixelsPerInch>96</o:PixelsPerInch></o:OfficeDocumentSettings></xml></noscript>
    <style type=""text/css"">body, table, td, th, div, span, a {{ font-family: 'Segoe UI', Arial, sans-serif !important; }}</style>
    <![endif]-->
</head>
<body style=""margin: 0; padding: 0; word-spacing: normal; background-color: {ColorPageBackground};"">
<table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" width=""100%"" style=""width: 100%; background-color: {ColorPageBackground};"">
<tr><td align=""center"" style=""padding: 24px 16px;"">
<!--[if mso]><table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" width=""{ReportWidth}""><tr><td><![endif]-->
<table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" width=""{ReportWidth}"" style=""width: 100%; max-width: {ReportWidth}px; background-color: {ColorSurface}; border: 1px solid {ColorBorder};"">
<tr><td style=""padding: 0;"">
";
        }

        /// <summary>Closes the document opened by <see cref="DocumentStart"/>.</summary>
        internal static string DocumentEnd()
        {
            // Closes, innermost first, the container cell and table, the conditional mso wrapper,
            // the centering cell, the page table, body and html. Adding an element to
            // DocumentStart needs a matching close here.
            return @"</td></tr>
</table>
<!--[if mso]></td></tr></table><![endif]-->
</td></tr>
</table>
</body>
</html>";
        }

        /// <summary>Report summary band: mark, PUBLISHING REPORT label, title, timestamp line and optional triggering-schedule context.</summary>
        internal static string HeaderBand(bool selectiveSync, string serverName, string userName, string scheduleContext = null)
        {
            // DateTime.Now is the local time, formatted by the current culture's default pattern.
            // The initiating user is shown only for a selective sync.
            string summary = selectiveSync
                ? $"<b>Selective Sync</b> - Report as of <b>{System.DateTime.Now}</b> from <b>{Escape(serverName)}</b>, initiated by <b>{Escape(userName)}</b>"
                : $"Report as of <b>{System.DateTime.Now}</b> from <b>{Escape(serverName)}</b>";

            // A null, empty or whitespace-only schedule context adds nothing; any other value is
            // escaped and placed on its own line.
            if (!string.IsNullOrWhiteSpace(scheduleContext))
            {
                summary += $"<br/>Triggered by schedule(s): <b>{Escape(scheduleContext)}</b>";
            }

            // The summary holds markup built above, so it is inserted without escaping; the
            // server, user and schedule parts inside it were already escaped.
            return OuterTableOpen() + $@"
    <tr><td style=""padding: 24px 24px 16px 24px; border-bottom: 1px solid {ColorBorder};"">
        <img src=""{LogoUrl}"" alt=""RallaTix"" width=""143"" height=""32"" style=""display: block; border: 0; outline: none; text-decoration: none; width: 143px; height: auto;"" />
        <div style=""padding-top: 16px; font-family: {FontStack}; font-size: 12px; line-height: 16px; font-weight: 500; letter-spacing: 1px; text-transform: uppercase; color: {ColorAccent};"">PUBLISHING REPORT</div>
        <h1 style=""margin: 0; padding-top: 4px; font-family: {FontStack}; font-size: 24px; line-height: 32px; font-weight: 700; color: {ColorTextPrimary};"">RallaTix Publishing Report</h1>
        <div style=""padding-top: 8px; font-family: {FontStack}; font-size: 12px; line-height: 18px; color: {ColorTextFooter};"">{summary}</div>
    </td></tr>
" + OuterTableClose();
        }

        /// <summary>Optional body text block wrapped in an outer-wrapper table.</summary>
        internal static string AdditionalBodyText(string text)
        {
            // The text is escaped, so markup in it shows literally; for example "a<b" appears as
            // a<b, not as a tag.
            return OuterTableOpen() + $@"
    <tr><td style=""padding: 16px 24px 0 24px;"">
        <table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" width=""100%"" style=""width: 100%;"">
            <tr><td style=""padding: 12px 16px; background-color: {ColorRowStripe}; border-left: 4px solid {ColorAccent}; font-family: {FontStack}; font-size: 14px; line-height: 22px; color: {ColorTextPrimary};"">{Escape(text)}</td></tr>
        </table>
    </td></tr>
" + OuterTableClose();
        }

        /// <summary>
        /// Opens a report band: an accent-ruled section title followed by a bordered
        /// inner-grid table, both inside an outer-wrapper table.
        /// </summary>
        internal static string SectionStart(string title, string accentColor, bool darkText = false)
        {
            // Returns with the inner grid table still open, so rows can be appended next;
            // accentColor goes into the border style unescaped. Each call must be followed by
            // exactly one SectionEnd.
            return OuterTableOpen() + $@"
    <tr><td style=""padding: 24px 24px 0 24px;"">
        <table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" width=""100%"" style=""width: 100%;"">
            <tr><td style=""padding: 0 0 0 12px; border-left: 4px solid {accentColor}; font-family: {FontStack}; font-size: 16px; line-height: 22px; font-weight: 700; color: {ColorTextPrimary};"">{Escape(title)}</td></tr>
            <tr><td style=""padding: 12px 0 0 0;"">
                <table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""table"" width=""100%"" style=""width: 100%; border: 1px solid {ColorBorder}; font-family: {FontStack}; font-size: 12px; color: {ColorTextPrimary}; table-layout: fixed;"">
";
        }

        /// <summary>Closes the band started by <see cref="SectionStart"/>.</summary>
        internal static string SectionEnd()
        {
            // Closes the grid table, its cell, the titled layout table and the band cell, then the
            // outer wrapper opened by SectionStart.
            return @"                </table>
            </td></tr>
        </table>
    </td></tr>
" + OuterTableClose();
        }

        /// <summary>Divider announcing an Intune tenant.</summary>
        internal static string IntuneTenantDivider(string tenantName)
        {
            // Uses the info color and its tints, so the divider shares the blue-tinted look of
            // pills colored with ColorInfo.
            return OuterTableOpen() + $@"
    <tr><td style=""padding: 24px 24px 0 24px;"">
        <table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" width=""100%"" style=""width: 100%;"">
            <tr><td style=""padding: 12px 16px; background-color: {TintBackground(ColorInfo)}; border: 1px solid {TintBorder(ColorInfo)}; border-left: 4px solid {ColorInfo}; font-family: {FontStack}; font-size: 16px; line-height: 22px; font-weight: 700; color: {ColorTextPrimary};"">Intune Tenant: {Escape(tenantName)}</td></tr>
        </table>
    </td></tr>
" + OuterTableClose();
        }

        /// <summary>
        /// Report band header: an uppercase label with a faint under-rule, inside an
        /// outer-wrapper table.
        /// </summary>
        internal static string ReportBandHeader(string title)
        {
            return OuterTableOpen() + $@"
    <tr><td style=""padding: 24px 24px 0 24px;"">
        <div style=""padding-bottom: 8px; border-bottom: 1px solid {ColorBorder}; font-family: {FontStack}; font-size: 12px; line-height: 16px; font-weight: 600; letter-spacing: 1px; text-transform: uppercase; color: {ColorTextMuted};"">{Escape(title)}</div>
    </td></tr>
" + OuterTableClose();
        }

        /// <summary>Category divider announcing the next product/category group.</summary>
        internal static string CategoryHeader(string title)
        {
            // Same layout as the tenant divider but with the stripe fill and accent rule, which
            // marks the start of a group of sections.
            return OuterTableOpen() + $@"
    <tr><td style=""padding: 24px 24px 0 24px;"">
        <table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" width=""100%"" style=""width: 100%;"">
            <tr><td style=""padding: 10px 16px; background-color: {ColorRowStripe}; border: 1px solid {ColorBorder}; border-left: 4px solid {ColorAccent}; font-family: {FontStack}; font-size: 16px; line-height: 22px; font-weight: 700; color: {ColorTextPrimary};"">{Escape(title)}</td></tr>
        </table>
    </td></tr>
" + OuterTableClose();
        }

        /// <summary>
        /// Builds one header row inside the open grid; the header texts are escaped, and the
        /// columns' spans together set how many cells later rows should fill.
        /// </summary>
        internal static string HeaderRow(IEnumerable<ReportColumn> columns)
        {
            StringBuilder row = new StringBuilder();
            row.Append($"                    <tr style=\"background-color: {ColorRowStripe};\">");

            foreach (ReportColumn column in columns)
            {
                // A Width of "30%" yields " width: 30%;" appended after the other styles, and null
                // or empty yields nothing; the value itself is not escaped.
                string widthStyle = string.IsNullOrEmpty(column.Width) ? string.Empty : $" width: {column.Width};";
                row.Append($"<th scope=\"col\" colspan=\"{column.ColSpan}\" align=\"left\" style=\"padding: 8px 12px; background-color: {ColorRowStripe}; border-bottom: 1px solid {ColorBorder}; font-family: {FontStack}; font-size: 12px; line-height: 16px; font-weight: 600; letter-spacing: 1px; text-transform: uppercase; color: {ColorTextMuted}; text-align: left; word-break: keep-all;{widthStyle}\">{Escape(column.Header)}</th>");
            }

            row.AppendLine("</tr>");
            return row.ToString();
        }

        /// <summary>
        /// Opens a data row with the surface background; cells follow, and RowEnd closes the row.
        /// </summary>
        internal static string RowStart(bool isOdd)
        {
            return $"                    <tr style=\"background-color: {ColorSurface};\">";
        }

        internal static string RowEnd()
        {
            // The newline only separates rows in the markup; it has no effect on layout.
            return "</tr>" + System.Environment.NewLine;
        }

        internal static string Cell(string content, int colSpan = 1)
        {
            // Content is inserted as given, so callers must pass escaped text or prebuilt HTML
            // such as LinkedTitle, IconTitle or Pill output.
            return $"<td colspan=\"{colSpan}\" style=\"padding: 8px 12px; font-family: {FontStack}; font-size: 12px; line-height: 18px; color: {ColorTextPrimary}; border-bottom: 1px solid {ColorBorder}; vertical-align: top; word-break: break-word;\">{content}</td>";
        }

        internal static string GroupSeparatorRow(string label, int colSpan = 6)
        {
            // colSpan should equal the total span of the section's header columns so the label
            // spans the full row; the default of 6 fits a six-column grid.
            return $"                    <tr><td colspan=\"{colSpan}\" style=\"padding: 6px 12px; font-family: {FontStack}; font-size: 12px; line-height: 16px; font-weight: 600; letter-spacing: 1px; text-transform: uppercase; color: {ColorTextMuted}; background-color: {ColorRowStripe}; border-bottom: 1px solid {ColorBorder};\">{Escape(label)}</td></tr>" + System.Environment.NewLine;
        }

        internal static string LinkedTitle(string title, string moreInfoUrl)
        {
            // With a URL, both the URL and the title are escaped; "p?a=1&b=2" becomes
            // "p?a=1&amp;b=2" in the href. With a null or empty URL only the escaped title is
            // returned.
            if (!string.IsNullOrEmpty(moreInfoUrl))
            {
                return $"<a href=\"{Escape(moreInfoUrl)}\" style=\"color: {ColorAccent}; text-decoration: underline;\">{Escape(title)}</a>";
            }

            return Escape(title);
        }

        /// <summary>
        /// Prepends an app-icon image to the product-name cell content when <paramref name="iconUrl"/>
        /// is non-empty; with a null/empty URL, returns <paramref name="titleHtml"/> unchanged.
        /// </summary>
        internal static string IconTitle(string iconUrl, string titleHtml)
        {
            // titleHtml is treated as markup and never escaped here, so it must already be safe
            // HTML.
            if (string.IsNullOrEmpty(iconUrl))
            {
                return titleHtml;
            }

            // A two-cell table keeps the 20px icon vertically centered beside the title even in
            // clients that ignore inline-block layout.
            return "<table border=\"0\" cellpadding=\"0\" cellspacing=\"0\" role=\"presentation\" style=\"border-collapse: collapse;\"><tr>\r\n"
                + $"<td style=\"width: 20px; padding: 0 8px 0 0; vertical-align: middle;\"><img src=\"{Escape(iconUrl)}\" alt=\"\" width=\"20\" height=\"20\" style=\"display: block; border: 0; outline: none; text-decoration: none; width: 20px; height: auto;\" /></td>\r\n"
                + $"<td style=\"vertical-align: middle;\">{titleHtml}</td>\r\n"
                + "</tr></table>";
        }

        /// <summary>
        /// Colored status pill: tinted background, matching border, 2px 10px padding
        /// and a leading dot bullet.
        /// </summary>
        internal static string Pill(string text, string color)
        {
            // For a color with no tint entry, such as ColorTextMuted, the pill falls back to
            // ColorPillFill and ColorBorder, while the text and dot keep the given color.
            string background = TintBackground(color);
            string border = TintBorder(color);

            return $"<span style=\"display: inline-block; padding: 2px 10px; border: 1px solid {border}; border-radius: 12px; background-color: {background}; font-family: {FontStack}; font-size: 12px; line-height: 16px; font-weight: 600; white-space: nowrap; color: {color};\"><span aria-hidden=\"true\">&#9679;</span> {Escape(text)}</span>";
        }

        /// <summary>
        /// Fixed label with the manual color, distinct from the success and failure pills.
        /// </summary>
        internal static string LocalContentPill()
        {
            return Pill("Local Content", ColorManual);
        }

        internal static string StatusPill(bool success)
        {
            // Two-state form: true gives a green "Success" pill and false a red "Failed" pill.
            return Pill(success ? "Success" : "Failed", success ? ColorSuccess : ColorFailed);
        }

        /// <summary>Status pill for the three-state result: Success (green), Warning (amber) or Failed (red).</summary>
        internal static string StatusPill(PublishingResult status)
        {
            // Any value other than Success or Warning, including Failed, renders as the red
            // "Failed" pill.
            switch (status)
            {
                case PublishingResult.Success:
                    return Pill("Success", ColorSuccess);
                case PublishingResult.Warning:
                    return Pill("Warning", ColorWarning);
                default:
                    return Pill("Failed", ColorFailed);
            }
        }

        /// <summary>
        /// Mirrors StatusPill's mapping so a standalone color always matches the pill for the same
        /// result.
        /// </summary>
        internal static string StatusColor(PublishingResult status)
        {
            switch (status)
            {
                case PublishingResult.Success:
                    return ColorSuccess;
                case PublishingResult.Warning:
                    return ColorWarning;
                default:
                    return ColorFailed;
            }
        }

        /// <summary>Inline colored severity keyword; empty severities yield nothing, unrecognized ones fall back to muted text.</summary>
        internal static string SeveritySpan(string severity)
        {
            // Null or empty returns nothing, but a whitespace-only string continues and renders in
            // the muted color.
            if (string.IsNullOrEmpty(severity))
            {
                return string.Empty;
            }

            string color;
            // Matching ignores case and surrounding spaces, so " Critical " picks ColorFailed.
            switch (severity.Trim().ToLowerInvariant())
            {
                case "critical":
                    color = ColorFailed;
                    break;
                case "important":
                    color = ColorHigh;
                    break;
                case "moderate":
                    color = ColorWarning;
                    break;
                case "low":
                    color = ColorInfo;
                    break;
                default:
                    color = ColorTextMuted;
                    break;
            }

            // The original, untrimmed severity text is what gets shown, escaped.
            return $"<span style=\"color: {color}; font-weight: 600;\">{Escape(severity)}</span>";
        }

        /// <summary>
        /// Assignments block: each intent label as a pill next to its assigned group names,
        /// rendered as a small table. Returns the empty string for no groups.
        /// </summary>
        internal static string AssignmentGroups(IReadOnlyList<AssignmentGroup> groups)
        {
            // A null or empty list yields the empty string, so no "Assignments" heading appears.
            if (groups == null || groups.Count == 0)
            {
                return string.Empty;
            }

            StringBuilder block = new StringBuilder();
            block.Append($"<div style=\"padding-bottom: 6px; font-family: {FontStack}; font-size: 12px; color: {ColorTextPrimary}; font-weight: 600;\">Assignments</div>");
            block.Append("<table border=\"0\" cellpadding=\"0\" cellspacing=\"0\" role=\"presentation\" style=\"border-collapse: collapse;\">");
            foreach (AssignmentGroup group in groups)
            {
                // Each name is escaped, then the names are joined with a comma and a space;
                // ["A&B", "C"] becomes "A&amp;B, C".
                string groupNames = string.Join(", ", group.GroupNames.Select(Escape));
                block.Append("<tr>");
                // Pill escapes the label itself, and IntentColor picks its color from the same
                // label.
                block.Append($"<td style=\"padding: 2px 10px 2px 0; vertical-align: top; white-space: nowrap;\">{Pill(group.IntentLabel, IntentColor(group.IntentLabel))}</td>");
                block.Append($"<td style=\"padding: 4px 0; vertical-align: top; font-family: {FontStack}; font-size: 12px; color: {ColorTextPrimary};\">{groupNames}</td>");
                block.Append("</tr>");
            }
            block.Append("</table>");

            return block.ToString();
        }

        private static string IntentColor(string intentLabel)
        {
            // A null label is treated as empty and falls to the default. Matching ignores case and
            // surrounding spaces, so "Required " maps to ColorInfo.
            switch ((intentLabel ?? string.Empty).Trim().ToLowerInvariant())
            {
                case "required":
                    return ColorInfo;
                case "available":
                    return ColorSuccess;
                case "available without enrollment":
                    return ColorAccent;
                case "uninstall":
                    return ColorFailed;
                default:
                    return ColorTextMuted;
            }
        }

        /// <summary>Footer naming the catalog licensee and the license expiration.</summary>
        internal static string LicenseFooter(License customerLicense)
        {
            // The license must be non-null. The company name is escaped, the date is formatted by
            // the current culture's short date pattern, and the day count is written as-is.
            string footerMessage = $"Catalog subscription is licensed to: <i>{Escape(customerLicense.CompanyName)}</i> and the expiration date is {customerLicense.ExpirationDate.ToShortDateString()} ({customerLicense.RemainingDays} days left)";
            return FooterMessage(footerMessage);
        }

        internal static string TrialCatalogFooter()
        {
            return FooterMessage("Publisher is using Trial Catalog");
        }

        /// <summary>Social footer: five icon links, then copyright.</summary>
        internal static string SocialFooter()
        {
            // Builds one icon link cell; href, src and label are inserted unescaped, so only fixed
            // values are passed.
            string Icon(string href, string src, string label) =>
                $"<td style=\"padding: 0 8px 0 0; vertical-align: middle;\"><a href=\"{href}\" target=\"_blank\"><img alt=\"{label}\" height=\"20\" width=\"20\" src=\"{src}\" style=\"display: block; border: 0;\" /></a></td>";

            return OuterTableOpen() + $@"
    <tr><td style=""padding: 16px 24px 24px 24px;"">
        <table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation""><tr>
            {Icon("https://twitter.com/RallaTix", "https://cdn.example/images/x-24x24.png", "X")}
            {Icon("https://www.linkedin.com/company/rallatix/", "https://cdn.example/images/linkedin-24x24.png", "LinkedIn")}
            {Icon("https://www.facebook.com/RallaTix", "https://cdn.example/images/facebook-24x24.png", "Facebook")}
            {Icon("https://www.youtube.com/@RallaTix", "https://cdn.example/images/youtube-24x24.png", "YouTube")}
            {Icon("https://www.reddit.com/r/RallaTix/", "https://cdn.example/images/reddit-24x24.png", "Reddit")}
        </tr></table>
        <div style=""padding-top: 12px; font-family: {FontStack}; font-size: 12px; line-height: 18px; color: {ColorTextFooter};"">&#169;{System.DateTime.Now.Year} RallaTix, LLC</div>
    </td></tr>
" + OuterTableClose();
        }

        /// <summary>Plain message footer below a top rule.</summary>
        private static string FooterMessage(string innerHtml)
        {
            // innerHtml is inserted as markup, so callers escape any data in it first, as
            // LicenseFooter does.
            return OuterTableOpen() + $@"
    <tr><td style=""padding: 24px 24px 0 24px;"">
        <div style=""padding-top: 16px; border-top: 1px solid {ColorBorder}; font-family: {FontStack}; font-size: 12px; line-height: 18px; color: {ColorTextFooter};"">{innerHtml}</div>
    </td></tr>
" + OuterTableClose();
        }

        // Pill tint per color: background and border shades.
        // Any unmapped color falls back to the neutral pill fill/border.
        private static string TintBackground(string color)
        {
            // Matches the exact constant string, so a hand-typed value in other casing, such as
            // "#1bbc9b", gets the neutral fill instead of the accent tint.
            switch (color)
            {
                case ColorAccent: return "#1E373F";
                case ColorSuccess: return "#263A3C";
                case ColorWarning: return "#423926";
                case ColorFailed: return "#422B3B";
                case ColorInfo: return "#21364F";
                case ColorHigh: return "#422F37";
                case ColorManual: return "#33304E";
                default: return ColorPillFill;
            }
        }

        /// <summary>
        /// Keeps the same keys as TintBackground; a color added to one switch should be added to
        /// the other so the background and border stay paired.
        /// </summary>
        private static string TintBorder(string color)
        {
            switch (color)
            {
                case ColorAccent: return "#1D655E";
                case ColorSuccess: return "#346D56";
                case ColorWarning: return "#836A19";
                case ColorFailed: return "#834353";
                case ColorInfo: return "#25628C";
                case ColorHigh: return "#834F4A";
                case ColorManual: return "#58528B";
                default: return ColorBorder;
            }
        }

        /// <summary>Opens the full-width outer-wrapper table every report element is wrapped in.</summary>
        internal static string OuterTableOpen()
        {
            // Every band begins with this; the tbody is closed by OuterTableClose, so the two
            // calls must always be paired.
            return "<table border=\"0\" cellpadding=\"0\" cellspacing=\"0\" role=\"presentation\" width=\"100%\" style=\"width: 100%;\"><tbody>";
        }

        internal static string OuterTableClose()
        {
            return "</tbody></table>";
        }

        internal static string Escape(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return string.Empty;
            }

            // The ampersand must be replaced first; if it were replaced later, the "&" inside
            // "&lt;" would be turned into "&amp;lt;". Null or empty input yields the empty string.
            return value
                .Replace("&", "&amp;")
                .Replace("<", "&lt;")
                .Replace(">", "&gt;")
                .Replace("\"", "&quot;");
        }

        /// <summary>
        /// One assignment intent and its group names for AssignmentGroups; a default instance has
        /// null label and names.
        /// </summary>
        internal readonly struct AssignmentGroup
        {
            public AssignmentGroup(string intentLabel, IReadOnlyList<string> groupNames)
            {
                IntentLabel = intentLabel;
                GroupNames = groupNames;
            }

            public string IntentLabel { get; }
            public IReadOnlyList<string> GroupNames { get; }
        }
    }
}
