/*
 * Builds the HTML fragments of a publishing report as strings: boxed sections with a colored
 * caption bar, column-header rows, alternating data rows, Intune tenant divider bars and
 * assignment summaries. GetTableHeaderStyle opens a section's nested wrapper tables and leaves its
 * innermost table open after the caption row. The caller then appends header cells from
 * GetTableColumHeaders, data rows opened by GetRowStyle or GetTableRow, and finishes with
 * GetTableRow(HtmlTableType.EndOfTable) to close every wrapper the header opened. Each column
 * layout spans six columns in total, matching the six-column caption row. Row shading alternates
 * through one instance-wide flag, so the calls made on one instance share a single striping
 * sequence.
 */
using static PelbeFen.Enums;
using System;
using System.Linq;
using System.Text;
using System.ComponentModel;

namespace AlroRex.Notifications.Helpers
{
    /// <summary>
    /// The only state is the IsOddLine striping flag; every other method returns a string computed
    /// from its arguments alone, so call order matters only for GetRowStyle.
    /// </summary>
    public class HtmlReportBuilderBase
    {
        /// <summary>
        /// Selects which column layout GetTableColumHeaders writes into a section's header row;
        /// each member maps to a fixed list of TableHeaderType cells with their column spans.
        /// </summary>
        public enum HtmlTableHeaders
        {
            /// <summary>
            /// GetTableColumHeader supplies the column labels, not these descriptions, so editing a
            /// description here does not change the header row that a layout renders.
            /// </summary>
            [Description("Published With Full Content")]
            PublishedWithFullContent,
            [Description("Published With Full Content Requires Local Content")]
            PublishedWithFullContentLocalContent,
            [Description("Published With Meta-Data Only")]
            PublishedWithMetaDataOnly,
            [Description("Revised Updated")]
            RevisedUpdate,
            [Description("Expired Update")]
            ExpiredUpdate,
            [Description("Application Created")]
            ApplicationsCreated,
            [Description("Application Requires Local Content")]
            ApplicationRequiresLocalContent,
            [Description("Application Updated")]
            ApplicationsUpdated,
            [Description("Application Revised")]
            ApplicationsRevised,
            [Description("Revision Not Possible")]
            RevisionNotPossible,
            [Description("Intune Application Created")]
            IntuneApplicationsCreated,
            [Description("Intune Application Updated")]
            IntuneApplicationsUpdated,
            /// <summary>
            /// Shares its description text with the next member, and the two Intune update members
            /// below also share one, so these pairs differ only by name and value.
            /// </summary>
            [Description("Intune Application Require Local Content")]
            IntuneApplicationsCreatedLocalContent,
            [Description("Intune Application Require Local Content")]
            IntuneApplicationsUpdatedLocalContent,
            [Description("Intune Updates Require Local Content")]
            IntuneUpdatesCreatedLocalContent,
            [Description("Intune Updates Require Local Content")]
            IntuneUpdatesUpdatedLocalContent,
            [Description("Intune Update Created")]
            IntuneUpdatesCreated,
            [Description("Intune Update Updated")]
            IntuneUpdatesUpdated,
            /// <summary>
            /// GetTableColumHeaders has no case for this member, so it returns only the row tags
            /// with no header cells between them.
            /// </summary>
            [Description("Warning")]
            Warning,
            [Description("New Products Automatically Enabled for Application Publishing")]
            AutoEnabledApplications,
            [Description("New Products Automatically Enabled For Update Publishing")]
            AutoEnabledUpdates,
            [Description("Paused Updates")]
            PausedUpdates,
            [Description("Paused Applications")]
            PausedApplications,
            [Description("Delayed Applications")]
            DelayedApplications,
            [Description("Summary of CVE Import")]
            SummaryOfCVEs,
            [Description("CVEs Successfully Published")]
            SucessfullyPublishedCVEs,
            [Description("CVEs Failed to Publish")]
            FailedToPublishCVEs,
            [Description("CVEs Not Found in the Catalog")]
            CVEsNotFound
        }

        /// <summary>
        /// Kind of report section. It sets the caption text through its Description, the caption
        /// color and CSS class, the text color, and, for some members, the opening row tag that
        /// GetTableRow returns.
        /// </summary>
        public enum HtmlTableType
        {
            /// <summary>
            /// GetTableHeaderDescription reads these Description values at run time and uses them
            /// as the caption shown above the section, so changing one changes the visible report
            /// heading.
            /// </summary>
            [Description("Success")]
            Success,
            [Description("Failed")]
            Failed,
            [Description("Warning")]
            Warning,
            [Description("Paused Updates")]
            PausedUpdates,
            [Description("Paused ConfigMgr Applications")]
            PausedApplications,
            [Description("Delayed ConfigMgr Applications")]
            DelayedApplications,
            [Description("Paused Intune Applications")]
            PausedIntuneApplications,
            [Description("Paused Intune Updates")]
            PausedIntuneUpdates,
            [Description("Manual Download Required to Publish")]
            Manual,
            [Description("CVE Publishing Summary")]
            CVEPublishingSummary,
            [Description("Successfully Published CVEs")]
            CVESuccess,
            [Description("CVEs Failed to Publish")]
            CVEFailed,
            [Description("CVEs not found in the catalog")]
            CVENotFound,
            /// <summary>
            /// These two members are not sections: GetTableRow turns them into closing markup, a
            /// bare row end or the full close of the wrappers GetTableHeaderStyle opened.
            /// </summary>
            [Description("End of Table Row")]
            EndOfTableRow,
            [Description("End of Table")]
            EndOfTable,
        }

        /// <summary>
        /// Names a single header cell; GetTableColumHeader maps each member to a fixed label,
        /// except TableData, which carries text passed in by the caller.
        /// </summary>
        public enum TableHeaderType
        {
            FullContent,
            MetaDataOnly,
            Time,
            Size,
            Classification,
            Severity,
            Cve,
            Revised,
            Expired,
            AppsCreated,
            AppsUpdated,
            AppsRevised,
            RevisionNotPossible,
            IntuneAppsCreated,
            IntuneAppsUpdated,
            IntuneUpdatesCreated,
            IntuneUpdatesUpdated,
            AutoEnabledApplications,
            AutoEnabledUpdates,
            PublishingWillResume,
            PausedApplication,
            DelayedApplication,
            DelayExpiration,
            PausedUpdate,
            /// <summary>
            /// The only member whose label comes from the caller: GetTableColumHeader returns its
            /// tableDataContent argument, which lets the same cell markup hold ordinary data.
            /// </summary>
            TableData,
            SummaryOfCVEs,
            SuccessfullyPublishedCVEs,
            FailedToPublishCVEs,
            CVEsNotFound
        }

        /// <summary>
        /// Returns a complete, self-closing caption bar naming an Intune tenant, laid out like a
        /// section header but with every wrapper closed, so it needs no EndOfTable call after it.
        /// The tenant name is concatenated into the header cell unchanged, and the bar uses the
        /// same blue as the default caption color in GetTableHeaderColor.
        /// </summary>
        public string GetIntuneTenantDivider(string tenantName)
        {
            // The "[if mso | IE]" conditional comments open and close fixed 1000-pixel tables
            // around the div layout; each conditional opening has a matching conditional closing
            // at the end of the string, and removing one half would unbalance the markup in
            // clients that read them.
            return @"<!--[if mso | IE]><table align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"" class="""" style=""width:1000px;"" width=""1000"" ><tr><td style=""line-height:0px;font-size:0px;mso-line-height-rule:exactly;""><![endif]-->
            <div style=""margin: 0px auto; max-width: 1000px"">
            <table align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" style=""width: 100%"">
            <tbody><tr><td style="" direction: ltr; font-size: 0px; padding: 20px 0; text-align: center; vertical-align: top;"">
            <!--[if mso | IE]><table role=""presentation"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr><td class="""" style=""vertical-align:top;width:1000px;"" ><![endif]-->
            <div class=""mj-column-per-100 outlook-group-fix"" style=""font-size: 13px;text-align: left;direction: ltr;display: inline-block;vertical-align: top;width: 100%;"">
            <table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" style=""vertical-align: top"" width=""100%"">
            <tr><td align=""left"" style=""font-size: 0px;padding: 10px 25px;word-break: break-word;"">
            <table cellpadding=""0"" cellspacing=""0"" width=""100%"" border=""0"" style=""cellspacing: 0;color: #000000;font-family: Verdana;font-size: 13px;line-height: 22px;table-layout: auto;width: 100%;"">
            <tr><th colspan=""6"" class=""IntuneTenantDivider"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;background-color: #2868ad;color: white;"" bgcolor=""#2868ad"">Intune Tenant: " + tenantName + @"</th>
            </tr></table></td></tr></table></div><!--[if mso | IE]></td></tr></table><![endif]--></td></tr></tbody></table></div><!--[if mso | IE]></td></tr></table><![endif]-->";
        }


        /// <summary>
        /// Returns the opening tag for a striped data row and flips IsOddLine, so consecutive calls
        /// alternate between the white contentOdd style and the light grey contentEven style.
        /// </summary>
        public string GetRowStyle()
        {
            var rowStyle = "";

            // The flag is read before it is toggled: on a fresh instance the first call returns
            // contentOdd, the second contentEven and the third contentOdd again.
            if (IsOddLine)
            {
                rowStyle = @"<tr class=""contentOdd"" style="" font-size: 10px;background-color: #fff;color: black;table-layout: fixed;overflow-wrap: normal;"" bgcolor=""#fff"">";
            }
            else
            {
                rowStyle = @"<tr class=""contentEven"" style=""font-size: 10px;font-weight: normal;background-color: lightgrey;color: black;table-layout: fixed;overflow-wrap: normal;"" bgcolor=""lightgrey"">";
            }

            // Toggling here rather than in the caller ties the striping to call count, so a row
            // tag requested but never written still shifts the shade of every later row.
            IsOddLine = !IsOddLine;

            return rowStyle;
        }


        /// <summary>
        /// Opens a report section: the outer centering div and tables, a column div, the inner
        /// table with fixed layout, and a six-column caption row colored and labeled for tableType.
        /// The inner table and its wrappers stay open; GetTableRow(HtmlTableType.EndOfTable) emits
        /// the matching closing tags.
        /// </summary>
        public string GetTableHeaderStyle(HtmlTableType tableType)
        {
            // Black text is the default; the two failure section types switch to white below, as
            // their caption color is the same dark red used for failed rows.
            var tableTextColor = "black";
            var tableHeaderColor = GetTableHeaderColor(tableType);
            var tableHeaderDescription = GetTableHeaderDescription(tableType);
            var tableHeaderCssClass = GetTableHeaderCssClass(tableType);

            // Only Failed and CVEFailed get white text; every other section type, including
            // EndOfTableRow and EndOfTable, keeps black.
            if (tableType == HtmlTableType.Failed || tableType == HtmlTableType.CVEFailed)
            {
                tableTextColor = "white";
            }

            // Text color, caption background (written both as CSS and as the bgcolor attribute)
            // and CSS class all come from the lookups above. The caption cell spans six columns,
            // the total that every layout in GetTableColumHeaders adds up to, and its top corners
            // are rounded.
            var tableHeaderStyle =
            "<!--[if mso | IE]><table align=\"center\" border=\"0\" cellpadding=\"0\" cellspacing=\"0\" class=\"\" style=\"width:1000px;\" width=\"1000\" ><tr><td style=\"line-height:0px;font-size:0px;mso-line-height-rule:exactly;\"><![endif]-->\r\n            " +
            "<div style=\"margin: 0px auto; max-width: 1000px\">\r\n            " +
            "<table align=\"center\" border=\"0\" cellpadding=\"0\" cellspacing=\"0\" role=\"presentation\" style=\"width: 100%\">\r\n            <tbody>" +
                "<tr>" +
                "<td style=\"direction: ltr;font-size: 0px;padding: 20px 0;text-align: center;vertical-align: top;\">\r\n            " +
                "<!--[if mso | IE]><table role=\"presentation\" border=\"0\" cellpadding=\"0\" cellspacing=\"0\"><tr><td class=\"\" style=\"vertical-align:top;width:1000px;\" ><![endif]-->\r\n            " +
                "<div class=\"mj-column-per-100 outlook-group-fix\" style=\"font-size: 13px;text-align: left;direction: ltr;display: inline-block;vertical-align: top;width: 100%;\">\r\n            " +
                "<table border=\"0\" cellpadding=\"0\" cellspacing=\"0\" role=\"presentation\" style=\"vertical-align: top\" width=\"100%\">\r\n            " +
                "<tr><td align=\"left\" style=\"font-size: 0px;padding: 10px 25px;word-break: break-word;\">\r\n            " +
                    "<table cellpadding=\"0\" cellspacing=\"0\" width=\"100%\" border=\"0\" style=\"cellspacing: 0;color: " + tableTextColor + ";font-family: Verdana;font-size: 13px;line-height: 22px;table-layout: fixed;width: 100%;\">\r\n            " +
                    "<tr><th colspan=\"6\" class=\"" + tableHeaderCssClass + "\" style=\"padding-left: 5px;padding-right: 5px;border-collapse: collapse;overflow: hidden;background-color: " + tableHeaderColor + ";border-top-left-radius: 24px;border-top-right-radius: 24px;border: 0;\" bgcolor=\"" + tableHeaderColor + "\">" + tableHeaderDescription + "</th></tr>";

            return tableHeaderStyle;
        }

        /// <summary>
        /// Striping flag shared by every GetRowStyle call on this instance. It starts true and
        /// nothing here resets it, so a new section continues the alternation left by the previous
        /// one.
        /// </summary>
        private bool IsOddLine { get; set; } = true;

        /// <summary>
        /// Builds one header row for a section: the opening row tag for tableType, then the cells
        /// of the chosen layout joined by line breaks, then a closing row tag. Each layout's spans
        /// total six columns.
        /// </summary>
        public string GetTableColumHeaders(HtmlTableHeaders headers, HtmlTableType tableType)
        {
            var sb = new StringBuilder();
            // Only Success, Failed, Warning and Manual produce an opening row tag; any other
            // section type gives an empty string here, and the closing row tag is still appended.
            var trsc = GetTableRow(tableType);

            // Checked case by case, every layout's spans add up to six, for example 1+1+1+1+1+1,
            // 1+1+1+1+2, 3+3, 2+1+1+1+1, 2+1+1+2 or a single 6. A new case should keep that total
            // to line up with the caption row.
            switch (headers)
            {
                // Full-content tables show six single-width columns: item, time, size,
                // classification, severity and CVE.
                case HtmlTableHeaders.PublishedWithFullContent:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.FullContent, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                // Local-content layouts drop the Size column and widen CVE to two columns, keeping
                // the total at six.
                case HtmlTableHeaders.PublishedWithFullContentLocalContent:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.FullContent, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2));
                    break;
                case HtmlTableHeaders.PublishedWithMetaDataOnly:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.MetaDataOnly, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2));
                    break;
                // Two-column layouts split the width evenly as 3+3, here an update column and a
                // time column.
                case HtmlTableHeaders.RevisedUpdate:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Revised, 3));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3));
                    break;
                case HtmlTableHeaders.ExpiredUpdate:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Expired, 3));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3));
                    break;
                case HtmlTableHeaders.ApplicationsCreated:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.AppsCreated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                case HtmlTableHeaders.ApplicationRequiresLocalContent:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.AppsCreated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2));
                    break;
                case HtmlTableHeaders.ApplicationsUpdated:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.AppsUpdated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                case HtmlTableHeaders.ApplicationsRevised:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.AppsRevised, 3));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3));
                    break;
                case HtmlTableHeaders.RevisionNotPossible:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.RevisionNotPossible, 3));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3));
                    break;
                case HtmlTableHeaders.IntuneApplicationsCreated:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.IntuneAppsCreated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                case HtmlTableHeaders.IntuneApplicationsCreatedLocalContent:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.IntuneAppsCreated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2));
                    break;
                case HtmlTableHeaders.IntuneUpdatesCreatedLocalContent:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.IntuneUpdatesCreated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2));
                    break;
                case HtmlTableHeaders.IntuneApplicationsUpdatedLocalContent:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.IntuneAppsUpdated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2));
                    break;
                case HtmlTableHeaders.IntuneUpdatesUpdatedLocalContent:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.IntuneUpdatesUpdated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2));
                    break;
                case HtmlTableHeaders.IntuneApplicationsUpdated:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.IntuneAppsUpdated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                case HtmlTableHeaders.IntuneUpdatesCreated:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.IntuneUpdatesCreated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                case HtmlTableHeaders.IntuneUpdatesUpdated:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.IntuneUpdatesUpdated, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                // Paused and delayed layouts give the item column a width of two and put the
                // resume or expiration date where Time appears elsewhere: 2+1+1+1+1.
                case HtmlTableHeaders.PausedApplications:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.PausedApplication, 2));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.PublishingWillResume, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                case HtmlTableHeaders.DelayedApplications:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.DelayedApplication, 2));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.DelayExpiration, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                case HtmlTableHeaders.PausedUpdates:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.PausedUpdate, 2));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.PublishingWillResume, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1));
                    break;
                case HtmlTableHeaders.AutoEnabledApplications:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.AutoEnabledApplications, 3));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3));
                    break;
                case HtmlTableHeaders.AutoEnabledUpdates:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.AutoEnabledUpdates, 3));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3));
                    break;
                // The CVE summary header is one cell spanning all six columns.
                case HtmlTableHeaders.SummaryOfCVEs:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.SummaryOfCVEs, 6));
                    break;
                // Both CVE publishing layouts reuse the full-content label rather than the
                // CVE-specific TableHeaderType members, and widen it to two columns: 2+1+1+2.
                case HtmlTableHeaders.SucessfullyPublishedCVEs:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.FullContent, 2));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2));
                    break;
                case HtmlTableHeaders.FailedToPublishCVEs:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.FullContent, 2));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1));
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2));
                    break;
                case HtmlTableHeaders.CVEsNotFound:
                    sb.AppendLine(GetTableColumHeader(TableHeaderType.CVEsNotFound, 6));
                    break;
            }
            // For example, RevisedUpdate with Success yields the green success row tag, two
            // three-column cells labeled "Revised Update" and "Time", then the closing row tag.
            return $"{trsc}{sb}</tr>";
        }

        /// <summary>
        /// Returns one header cell with the given column span. The label comes from a fixed map
        /// keyed on tableHeaderType; TableData and any unmapped value use tableDataContent instead,
        /// so a caller can render a plain cell of its own text.
        /// </summary>
        public string GetTableColumHeader(TableHeaderType tableHeaderType, int colSpan, string tableDataContent = "")
        {
            // The Size label is the lowercase "size" while the other labels are capitalized, so a
            // header row shows it that way.
            var headerType = tableHeaderType switch
            {
                TableHeaderType.FullContent => "Published With Full-Content",
                TableHeaderType.MetaDataOnly => "Published With Meta-Data Only",
                TableHeaderType.Time => "Time",
                TableHeaderType.Size => "size",
                TableHeaderType.Classification => "Classification",
                TableHeaderType.Severity => "Severity",
                TableHeaderType.Cve => "CVE",
                TableHeaderType.Revised => "Revised Update",
                TableHeaderType.Expired => "Expired Update",
                TableHeaderType.AppsCreated => "Applications Created",
                TableHeaderType.AppsRevised => "Applications Revised",
                TableHeaderType.AppsUpdated => "Applications Updated",
                TableHeaderType.RevisionNotPossible => "Revision Not Possible",
                TableHeaderType.IntuneAppsCreated => "Intune Applications Created",
                TableHeaderType.IntuneAppsUpdated => "Intune Applications Updated",
                TableHeaderType.IntuneUpdatesCreated => "Intune Updates Created",
                TableHeaderType.IntuneUpdatesUpdated => "Intune Updates Updated",
                TableHeaderType.AutoEnabledApplications => "Automatically Enabled Applications",
                TableHeaderType.AutoEnabledUpdates => "Automatically Enabled Updates",
                TableHeaderType.PublishingWillResume => "Publishing Will Resume After",
                TableHeaderType.PausedApplication => "Applications Paused",
                TableHeaderType.DelayedApplication => "Applications Delayed",
                TableHeaderType.DelayExpiration => "Delay Expiration Date",
                TableHeaderType.PausedUpdate => "Updates Paused",
                TableHeaderType.SummaryOfCVEs => "Summary of CVE Import",
                TableHeaderType.SuccessfullyPublishedCVEs => "CVEs Successfully Published",
                TableHeaderType.FailedToPublishCVEs => "CVEs Failed to Publish",
                TableHeaderType.CVEsNotFound => "CVEs Not Found in Catalog",
                TableHeaderType.TableData => tableDataContent,
                _ => tableDataContent
            };


            // colSpan is written into the attribute as given, and the label is inserted without
            // HTML encoding. With the default tableDataContent, a TableData call produces a
            // bordered cell with no text.
            var result = $"<th colspan=\"{colSpan}\" style=\"padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;\">{headerType}</th>";

            return result;
        }

        /// <summary>
        /// Describes a notification's Intune assignments as one line of text. Checks run in order:
        /// a failed status wins even when assignments exist, then a null or empty list, and only
        /// then are the assignments listed.
        /// </summary>
        public string GetAssignmentRow(Notification notification)
        {
            // PublishingResult is reached through the static import of the enums at the top of the
            // file.
            if (notification.Status == PublishingResult.Failed)
            {
                return "No assignments added as deployment failed";
            }
            // The null check comes first so that Count is never read on a missing list.
            if (notification.IntuneAssignments == null || notification.IntuneAssignments.Count == 0)
            {
                return "Published without assignments";
            }
            var sb = new StringBuilder();
            sb.Append("<b>Assignments:</b> ");
            // Each assignment is written as its group name followed by its intent in parentheses,
            // with a "; " after every entry including the last.
            foreach (var a in notification.IntuneAssignments)
            {
                sb.Append($"{a.GroupName} ({a.Intent}); ");
            }
            // Trimming spaces and semicolons drops the final separator: two assignments give
            // "<b>Assignments:</b> GroupA (X); GroupB (Y)". The returned string mixes markup with
            // plain text, while the two early returns are plain text only.
            return sb.ToString().TrimEnd(' ', ';');
        }

        /// <summary>
        /// Maps a section type to row markup: an opening colored row tag for Success, Failed,
        /// Warning and Manual, a row end for EndOfTableRow, the full closing sequence for
        /// EndOfTable, and an empty string for every other type.
        /// </summary>
        public string GetTableRow(HtmlTableType tableType)
        {
            // The empty default is what callers get for the paused, delayed and CVE types, which
            // have no colored row here.
            var rowType = string.Empty;

            switch (tableType)
            {
                // Row colors match the caption colors from GetTableHeaderColor for the same type,
                // so a row and its section header share a background.
                case HtmlTableType.Failed:
                    rowType = "<tr class=\"failed\" style=\"font-size: 10px; background-color: #b22222\" bgcolor=\"#b22222\">";

                    break;
                case HtmlTableType.Manual:
                    rowType = "<tr class=\"manual\" style=\"font-size: 10px; background-color: #d2b48c\" bgcolor=\"#d2b48c\">";
                    break;

                case HtmlTableType.Warning:
                    rowType = "<tr class=\"warning\" style=\"font-size: 10px; background-color: #eed202\" bgcolor=\"#eed202\">";

                    break;
                case HtmlTableType.Success:
                    rowType = "<tr class=\"success\" style=\"font-size: 10px; background-color: forestgreen\" bgcolor=\"forestgreen\">";

                    break;
                // This closes only a row; an open cell has to be closed by the caller before
                // appending it.
                case HtmlTableType.EndOfTableRow:
                    rowType = "</tr>";
                    break;
                // This sequence starts by closing the cell and row left open, then the inner
                // table, the column wrappers, the conditional table, the outer table and div, and
                // finally the outermost conditional table, in that order. It mirrors exactly what
                // GetTableHeaderStyle opened, so any change to one must be made to the other.
                case HtmlTableType.EndOfTable:
                    rowType = "</th></tr></table></td></tr></table></div><!--[if mso | IE]></td></tr></table><![endif]--></td></tr></tbody></table></div><!--[if mso | IE]></td></tr></table><![endif]-->";
                    break;
            }

            return rowType;
        }
        /// <summary>
        /// Chooses the caption background for a section. Success and the CVE summary and success
        /// types share green; Failed and CVEFailed share dark red; Warning, CVENotFound and all
        /// paused and delayed types share yellow; Manual has its own tan color.
        /// </summary>
        private string GetTableHeaderColor(HtmlTableType tableType)
        {
            var color = default(string);

            switch (tableType)
            {
                case HtmlTableType.Success:
                    color = "forestgreen";
                    break;
                case HtmlTableType.CVEPublishingSummary:
                    color = "forestgreen";
                    break;
                case HtmlTableType.CVESuccess:
                    color = "forestgreen";
                    break;
                case HtmlTableType.Failed:
                    color = "#b22222";
                    break;
                case HtmlTableType.CVEFailed:
                    color = "#b22222";
                    break;
                case HtmlTableType.Warning:
                    color = "#eed202";
                    break;
                case HtmlTableType.CVENotFound:
                    color = "#eed202";
                    break;
                case HtmlTableType.Manual:
                    color = "#d2b48c";
                    break;
                case HtmlTableType.PausedUpdates:
                    color = "#eed202";
                    break;
                case HtmlTableType.PausedApplications:
                    color = "#eed202";
                    break;
                case HtmlTableType.DelayedApplications:
                    color = "#eed202";
                    break;
                case HtmlTableType.PausedIntuneApplications:
                    color = "#eed202";
                    break;
                case HtmlTableType.PausedIntuneUpdates:
                    color = "#eed202";
                    break;
                // Any other type, in practice EndOfTableRow and EndOfTable, falls back to the same
                // blue as the Intune tenant divider.
                default:
                    color = "#2868ad";
                    break;
            };

            return color;
        }

        /// <summary>
        /// Chooses the CSS class for the caption cell using the same groups as GetTableHeaderColor,
        /// so a class and its color stay paired; a type added to one switch likely needs adding to
        /// the other.
        /// </summary>
        private string GetTableHeaderCssClass(HtmlTableType tableType)
        {
            var cssClass = default(string);

            switch (tableType)
            {
                case HtmlTableType.Success:
                    cssClass = "successRoundedCorner";
                    break;
                case HtmlTableType.CVEPublishingSummary:
                    cssClass = "successRoundedCorner";
                    break;
                case HtmlTableType.CVESuccess:
                    cssClass = "successRoundedCorner";
                    break;
                case HtmlTableType.Failed:
                    cssClass = "failedRoundedCorner";
                    break;
                case HtmlTableType.CVEFailed:
                    cssClass = "failedRoundedCorner";
                    break;
                case HtmlTableType.Warning:
                    cssClass = "warningRoundedCorner";
                    break;
                case HtmlTableType.CVENotFound:
                    cssClass = "warningRoundedCorner";
                    break;
                case HtmlTableType.Manual:
                    cssClass = "manualDownloadRoundedCorner";
                    break;
                case HtmlTableType.PausedUpdates:
                    cssClass = "warningRoundedCorner";
                    break;
                case HtmlTableType.PausedApplications:
                    cssClass = "warningRoundedCorner";
                    break;
                case HtmlTableType.DelayedApplications:
                    cssClass = "warningRoundedCorner";
                    break;
                case HtmlTableType.PausedIntuneApplications:
                    cssClass = "warningRoundedCorner";
                    break;
                case HtmlTableType.PausedIntuneUpdates:
                    cssClass = "warningRoundedCorner";
                    break;
                // Types outside the listed groups get an empty class attribute, which leaves the
                // caption styled only by its inline style.
                default:
                    cssClass = "";
                    break;
            };

            return cssClass;
        }

        /// <summary>
        /// Returns the Description text of a section type for use as its caption, or the member
        /// name if the member has no Description attribute.
        /// </summary>
        private string GetTableHeaderDescription(HtmlTableType tableType)
        {
            // Each enum member is a public static field of its enum type, so the member's name
            // finds the field that carries its attributes.
            var field = tableType.GetType().GetField(tableType.ToString());
            // FirstOrDefault gives null when the attribute is absent, which the next line handles;
            // the inherit flag has no effect on enum fields.
            var attribute = (DescriptionAttribute)field.GetCustomAttributes(typeof(DescriptionAttribute), false).FirstOrDefault();
            // Every member of HtmlTableType declares a Description, so for declared members the
            // name fallback is not reached; for example, Manual yields "Manual Download Required
            // to Publish".
            return attribute?.Description ?? tableType.ToString();
        }
    }
}
