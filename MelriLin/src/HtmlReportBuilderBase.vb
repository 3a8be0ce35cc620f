' Generates HTML snippets for a status report that is laid out as a sequence of six-column tables,
' using inline styles and Outlook/IE conditional comments so that mail clients render it
' consistently. GetTableHeaderStyle opens the nested width wrappers of a section and writes a
' rounded title row. GetTableColumHeaders writes a coloured row of column headers, which it
' assembles from the single cells that GetTableColumHeader produces. GetRowStyle opens
' zebra-striped data rows, and GetTableRow returns either a status-coloured row opening or the
' closing markup for a row or a whole section. GetIntuneTenantDivider is a complete banner that
' opens and closes its own wrappers, and GetAssignmentRow supplies text for an assignments cell.
Imports System.ComponentModel
Imports System.Text
Imports PelbeFen

''' <summary>
''' Holds no report data itself; the only state is the row-striping flag, so one instance can build
''' many tables in sequence.
''' </summary>
Public Class HtmlReportBuilderBase

    ''' <summary>
    ''' Each member picks one column-header layout in GetTableColumHeaders; the Description
    ''' attributes hold display titles, and the pairs IntuneApplicationsCreated/UpdatedLocalContent
    ''' and IntuneUpdatesCreated/UpdatedLocalContent carry identical text, so that text alone cannot
    ''' tell the members of a pair apart.
    ''' </summary>
    Friend Enum HtmlTableHeaders
        <Description("Published With Full Content")> PublishedWithFullContent
        <Description("Published With Full Content Requires Local Content")> PublishedWithFullContentLocalContent
        <Description("Published With Meta-Data Only")> PublishedWithMetaDataOnly
        <Description("Revised Updated")> RevisedUpdate
        <Description("Expired Update")> ExpiredUpdate
        <Description("Application Created")> ApplicationsCreated
        <Description("Application Requires Local Content")> ApplicationRequiresLocalContent
        <Description("Application Updated")> ApplicationsUpdated
        <Description("Application Revised")> ApplicationsRevised
        <Description("Revision Not Possible")> RevisionNotPossible
        <Description("Intune Application Created")> IntuneApplicationsCreated
        <Description("Intune Application Updated")> IntuneApplicationsUpdated
        <Description("Intune Application Require Local Content")> IntuneApplicationsCreatedLocalContent
        ''' <summary>
        ''' Shares its description with the member above, and GetTableColumHeaders has no case for
        ''' it, so it produces an empty coloured header row.
        ''' </summary>
        <Description("Intune Application Require Local Content")> IntuneApplicationsUpdatedLocalContent
        <Description("Intune Updates Require Local Content")> IntuneUpdatesCreatedLocalContent
        <Description("Intune Updates Require Local Content")> IntuneUpdatesUpdatedLocalContent
        <Description("Intune Update Created")> IntuneUpdatesCreated
        <Description("Intune Update Updated")> IntuneUpdatesUpdated
        <Description("Warning")> Warning
        <Description("New Products Automatically Enabled for Application Publishing")> AutoEnabledApplications
        <Description("New Products Automatically Enabled For Update Publishing")> AutoEnabledUpdates
        <Description("Paused Updates")> PausedUpdates
        <Description("Paused Applications")> PausedApplications
        <Description("Delayed Applications")> DelayedApplications
        <Description("Summary of CVE Import")> SummaryOfCVEs
        <Description("CVEs Successfully Published")> SucessfullyPublishedCVEs
        <Description("CVEs Failed to Publish")> FailedToPublishCVEs
        <Description("CVEs Not Found in the Catalog")> CVEsNotFound
    End Enum

    ''' <summary>
    ''' Selects a section's colour scheme and title (GetTableHeaderStyle), a status-row opening
    ''' (GetTableRow) or the colour of a header row (GetTableColumHeaders); the last two members
    ''' only mean something to GetTableRow, which turns them into closing markup.
    ''' </summary>
    Friend Enum HtmlTableType
        <Description("Success")> Success
        <Description("Failed")> Failed
        <Description("Warning")> Warning
        <Description("Paused Updates")> PausedUpdates
        <Description("Paused ConfigMgr Applications")> PausedApplications
        <Description("Delayed ConfigMgr Applications")> DelayedApplications
        <Description("Paused Intune Applications")> PausedIntuneApplications
        <Description("Paused Intune Updates")> PausedIntuneUpdates
        <Description("Manual Download Required to Publish")> Manual
        <Description("CVE Publishing Summary")> CVEPublishingSummary
        <Description("Successfully Published CVEs")> CVESuccess
        <Description("CVEs Failed to Publish")> CVEFailed
        <Description("CVEs not found in the catalog")> CVENotFound
        ''' <summary>
        ''' The two End members return closing tags, not colours; GetTableHeaderStyle has no case
        ''' for them and would give an empty background and class.
        ''' </summary>
        <Description("End of Table Row")> EndOfTableRow
        <Description("End of Table")> EndOfTable
    End Enum

    ''' <summary>
    ''' Each member maps to exactly one header cell with fixed text in GetTableColumHeader, except
    ''' TableData, whose cell text comes from the caller.
    ''' </summary>
    Friend Enum TableHeaderType
        FullContent
        MetaDataOnly
        Time
        Size
        Classification
        Severity
        Cve
        Revised
        Expired
        AppsCreated
        AppsUpdated
        AppsRevised
        RevisionNotPossible
        IntuneAppsCreated
        IntuneAppsUpdated
        IntuneUpdatesCreated
        IntuneUpdatesUpdated
        AutoEnabledApplications
        AutoEnabledUpdates
        PublishingWillResume
        PausedApplication
        DelayedApplication
        DelayExpiration
        PausedUpdate
        ''' <summary>
        ''' The only member whose label is not fixed; GetTableColumHeader writes its
        ''' TableDataContent argument into the cell.
        ''' </summary>
        TableData
        SummaryOfCVEs
        SuccessfullyPublishedCVEs
        FailedToPublishCVEs
        CVEsNotFound
    End Enum

    ''' <summary>
    ''' Private and changed only by GetRowStyle, so striping carries on across every table built by
    ''' the same instance instead of restarting per table; starting at True makes the first row
    ''' white.
    ''' </summary>
    Private Property IsOddLine As Boolean = True

    ''' <summary>
    ''' Returns an opening &lt;tr&gt; whose colours alternate on each call: the first call gives
    ''' contentOdd on white, the second contentEven on light grey, the third white again. The row is
    ''' left open for the caller's cells and is closed by GetTableRow(EndOfTableRow).
    ''' </summary>
    Friend Function GetRowStyle() As String
        Dim resultString As String = ""
        ' Both the CSS background and the legacy bgcolor attribute are set, so clients that drop
        ' inline CSS still show the stripe.
        If IsOddLine Then
            resultString = "<tr class=""contentOdd"" style="" font-size: 10px;background-color: #fff;color: black;table-layout: fixed;overflow-wrap: normal;"" bgcolor=""#fff"">"
        Else
            resultString = "<tr class=""contentEven"" style=""font-size: 10px;font-weight: normal;background-color: lightgrey;color: black;table-layout: fixed;overflow-wrap: normal;"" bgcolor=""lightgrey"">"
        End If

        ' The flag flips after the string is chosen, so the value returned matches the state
        ' before the call.
        IsOddLine = Not IsOddLine
        Return resultString
    End Function

    ''' <summary>
    ''' Unlike the section header, this banner opens and closes all of its wrappers in one string,
    ''' so it can sit between sections without a matching EndOfTable.
    ''' </summary>
    Friend Function GetIntuneTenantDivider(TenantName As String) As String
        ' The banner cell spans six columns to line up with the six-column tables around it.
        ' TenantName is passed as a format argument, so braces in a tenant name are harmless, but
        ' any literal brace added to this template must be doubled or String.Format throws
        ' FormatException. The multi-line literal keeps its line breaks and indentation in the
        ' output, which HTML treats as whitespace.
        Return String.Format("<!--[if mso | IE]><table align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"" class="""" style=""width:1000px;"" width=""1000"" ><tr><td style=""line-height:0px;font-size:0px;mso-line-height-rule:exactly;""><![endif]-->
            <div style=""margin: 0px auto; max-width: 1000px"">
            <table align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" style=""width: 100%"">
            <tbody><tr><td style="" direction: ltr; font-size: 0px; padding: 20px 0; text-align: center; vertical-align: top;""> 
            <!--[if mso | IE]><table role=""presentation"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr><td class="""" style=""vertical-align:top;width:1000px;"" ><![endif]-->
            <div class=""mj-column-per-100 outlook-group-fix"" style=""font-size: 13px;text-align: left;direction: ltr;display: inline-block;vertical-align: top;width: 100%;"">
            <table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" style=""vertical-align: top"" width=""100%"">
            <tr><td align=""left"" style=""font-size: 0px;padding: 10px 25px;word-break: break-word;"">
            <table cellpadding=""0"" cellspacing=""0"" width=""100%"" border=""0"" style=""cellspacing: 0;color: #000000;font-family: Verdana;font-size: 13px;line-height: 22px;table-layout: auto;width: 100%;"">
            <tr><th colspan=""6"" class=""IntuneTenantDivider"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;background-color: #2868ad;color: white;"" bgcolor=""#2868ad"">Intune Tenant: {0}</th>
            </tr></table></td></tr></table></div><!--[if mso | IE]></td></tr></table><![endif]--></td></tr></tbody></table></div><!--[if mso | IE]></td></tr></table><![endif]-->", TenantName)
    End Function

    ''' <summary>
    ''' Returns a row opening coloured by status for Failed, Manual, Warning and Success, or closing
    ''' markup for the two End members; any other table type yields an empty string, so nothing is
    ''' written for it.
    ''' </summary>
    Friend Function GetTableRow(tableType As HtmlTableType) As String
        Dim result As String = ""

        Select Case tableType
            Case HtmlTableType.Failed
                result = "<tr class=""failed"" style=""font-size: 10px; background-color: #b22222"" bgcolor=""#b22222"">"
            Case HtmlTableType.Manual
                result = "<tr class=""manual"" style=""font-size: 10px; background-color: #d2b48c"" bgcolor=""#d2b48c"">"
            Case HtmlTableType.Warning
                result = "<tr class=""warning"" style=""font-size: 10px; background-color: #eed202"" bgcolor=""#eed202"">"
            Case HtmlTableType.Success
                result = "<tr class=""success"" style=""font-size: 10px; background-color: forestgreen"" bgcolor=""forestgreen"">"
            ' Closes a row opened either here or by GetRowStyle; it adds no closing cell tags, so
            ' the caller's cells must already be closed.
            Case HtmlTableType.EndOfTableRow
                result = "</tr>"
            ' Unwinds the wrappers opened by GetTableHeaderStyle in reverse order: a header cell
            ' and row first, then the inner table, the presentation cell and table, the column
            ' div, the Outlook-only table, the outer cell, tbody and table, the width div, and
            ' finally the outer Outlook-only table.
            Case HtmlTableType.EndOfTable
                result = "</th></tr></table></td></tr></table></div><!--[if mso | IE]></td></tr></table><![endif]--></td></tr></tbody></table></div><!--[if mso | IE]></td></tr></table><![endif]-->"
        End Select
        Return result
    End Function


    ''' <summary>
    ''' Builds one bordered &lt;th&gt; spanning colSpan columns. Callers pass integers such as 2,
    ''' which VB converts to "2", giving colspan="2". Header types without a case give an empty
    ''' string, so the row simply has fewer cells.
    ''' </summary>
    Friend Function GetTableColumHeader(tableHeaderType As TableHeaderType, colSpan As String, Optional TableDataContent As String = "") As String
        Dim result As String = ""

        ' Every case shares the same inline border and padding style and differs only in label, so
        ' changing the look of one header cell means editing each case.
        Select Case tableHeaderType

            Case TableHeaderType.FullContent
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Published With Full-Content</th>", colSpan)
            Case TableHeaderType.MetaDataOnly
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Published With Meta-Data Only</th>", colSpan)
            Case TableHeaderType.Time
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Time</th>", colSpan)
            Case TableHeaderType.Size
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">size</th>", colSpan)
            Case TableHeaderType.Classification
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Classification</th>", colSpan)
            Case TableHeaderType.Severity
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Severity</th>", colSpan)
            Case TableHeaderType.Cve
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">CVE</th>", colSpan)
            Case TableHeaderType.Revised
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Revised Update</th>", colSpan)
            Case TableHeaderType.Expired
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Expired Update</th>", colSpan)
            Case TableHeaderType.AppsCreated
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Applications Created</th>", colSpan)
            Case TableHeaderType.AppsRevised
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Applications Revised</th>", colSpan)
            Case TableHeaderType.AppsUpdated
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Applications Updated</th>", colSpan)
            Case TableHeaderType.RevisionNotPossible
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Revision Not Possible</th>", colSpan)
            Case TableHeaderType.IntuneAppsCreated
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Intune Applications Created</th>", colSpan)
            Case TableHeaderType.IntuneAppsUpdated
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Intune Applications Updated</th>", colSpan)
            Case TableHeaderType.IntuneUpdatesCreated
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Intune Updates Created</th>", colSpan)
            Case TableHeaderType.IntuneUpdatesUpdated
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Intune Updates Updated</th>", colSpan)
            Case TableHeaderType.AutoEnabledApplications
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Automatically Enabled Applications</th>", colSpan)
            Case TableHeaderType.AutoEnabledUpdates
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Automatically Enabled Updates</th>", colSpan)
            Case TableHeaderType.PublishingWillResume
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Publishing Will Resume After</th>", colSpan)
            Case TableHeaderType.PausedApplication
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Applications Paused</th>", colSpan)
            Case TableHeaderType.DelayedApplication
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Applications Delayed</th>", colSpan)
            Case TableHeaderType.DelayExpiration
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Delay Expiration Date</th>", colSpan)
            Case TableHeaderType.PausedUpdate
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Updates Paused</th>", colSpan)
            ' TableDataContent is inserted as given, so any markup in it becomes part of the
            ' report and braces in it reach the output unchanged because it is a format argument;
            ' for every other header type the optional value is ignored.
            Case TableHeaderType.TableData
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">{1}</th>", colSpan, TableDataContent)
            Case TableHeaderType.SuccessfullyPublishedCVEs
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">CVEs Successfully Published</th>", colSpan)
            Case TableHeaderType.FailedToPublishCVEs
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">CVEs Failed to Publish</th>", colSpan)
            Case TableHeaderType.CVEsNotFound
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">CVEs Not Found in Catalog</th>", colSpan)
            Case TableHeaderType.SummaryOfCVEs
                result = String.Format("<th colspan=""{0}"" style=""padding-left: 5px;padding-right: 5px;border: 1px solid black;border-collapse: collapse;overflow: hidden;"">Summary of CVE Import</th>", colSpan)

        End Select
        ' An empty string here comes from a header type with no case, for example one added to the
        ' enum without a branch.
        Return result
    End Function


    ''' <summary>
    ''' Wraps a set of header cells in one &lt;tr&gt; coloured by tableType. Every layout handled
    ''' below adds up to six columns, matching the colspan="6" title of GetTableHeaderStyle; the
    ''' local-content layout, for example, uses five cells with spans 1+1+1+1+2.
    ''' </summary>
    Friend Function GetTableColumHeaders(headerType As HtmlTableHeaders, tableType As HtmlTableType) As String
        Dim sBuilder As New StringBuilder
        Dim tableClass As String = ""

        Dim bgColor As String = ""
        ' Only Failed, Manual, Warning and Success set a colour; for any other table type the row
        ' gets class="" and an empty background, so it inherits whatever is behind it.
        Select Case tableType
            Case HtmlTableType.Failed
                bgColor = "#b22222"
                tableClass = "failed"
            Case HtmlTableType.Manual
                bgColor = "#d2b48c"
                tableClass = "manual"
            Case HtmlTableType.Warning
                bgColor = "#eed202"
                tableClass = "warning"
            Case HtmlTableType.Success
                bgColor = "forestgreen"
                tableClass = "success"
        End Select

        ' Header types with no case here (Warning, SummaryOfCVEs and the two "Updated"
        ' local-content Intune members) leave the builder empty and return a coloured row with no
        ' cells.
        Select Case headerType
            Case HtmlTableHeaders.PublishedWithFullContent
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.FullContent, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1))

            ' The local-content layouts drop the Size column and widen CVE to span 2, so the total
            ' stays at six (1+1+1+1+2).
            Case HtmlTableHeaders.PublishedWithFullContentLocalContent
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.FullContent, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2))

            Case HtmlTableHeaders.PublishedWithMetaDataOnly
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.MetaDataOnly, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2))

            ' The two-column layouts give each cell a span of 3, so that 3+3 fills the six
            ' columns.
            Case HtmlTableHeaders.RevisedUpdate
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Revised, 3))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3))

            Case HtmlTableHeaders.ExpiredUpdate
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Expired, 3))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3))

            Case HtmlTableHeaders.ApplicationsCreated
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.AppsCreated, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1))

            Case HtmlTableHeaders.ApplicationRequiresLocalContent
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.AppsCreated, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2))

            ' Three cells of span 2 each keep the six-column total (2+2+2).
            Case HtmlTableHeaders.ApplicationsUpdated
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.AppsUpdated, 2))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 2))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Size, 2))

            Case HtmlTableHeaders.ApplicationsRevised
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.AppsRevised, 3))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3))

            Case HtmlTableHeaders.RevisionNotPossible
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.RevisionNotPossible, 3))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3))

            Case HtmlTableHeaders.IntuneApplicationsCreated
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.IntuneAppsCreated, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1))

            Case HtmlTableHeaders.IntuneApplicationsCreatedLocalContent
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.IntuneAppsCreated, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2))

            Case HtmlTableHeaders.IntuneUpdatesCreatedLocalContent
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.IntuneUpdatesCreated, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2))

            Case HtmlTableHeaders.IntuneApplicationsUpdated
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.IntuneAppsUpdated, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1))

            Case HtmlTableHeaders.IntuneUpdatesCreated
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.IntuneUpdatesCreated, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1))

            Case HtmlTableHeaders.IntuneUpdatesUpdated
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.IntuneUpdatesUpdated, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1))

            ' The first cell spans 2 and the next four span 1, so the paused and delayed layouts
            ' also total six (2+1+1+1+1).
            Case HtmlTableHeaders.PausedApplications
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.PausedApplication, 2))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.PublishingWillResume, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1))

            Case HtmlTableHeaders.DelayedApplications
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.DelayedApplication, 2))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.DelayExpiration, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1))


            Case HtmlTableHeaders.PausedUpdates
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.PausedUpdate, 2))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.PublishingWillResume, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Classification, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Severity, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 1))


            Case HtmlTableHeaders.AutoEnabledApplications
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.AutoEnabledApplications, 3))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3))

            Case HtmlTableHeaders.AutoEnabledUpdates
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.AutoEnabledUpdates, 3))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 3))

            ' The CVE result layouts reuse the FullContent header cell (labelled Published With
            ' Full-Content) as their first column and total six (2+1+1+2).
            Case HtmlTableHeaders.SucessfullyPublishedCVEs
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.FullContent, 2))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2))


            Case HtmlTableHeaders.FailedToPublishCVEs
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.FullContent, 2))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Time, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Size, 1))
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.Cve, 2))

            ' A single header cell spans all six columns.
            Case HtmlTableHeaders.CVEsNotFound
                sBuilder.AppendLine(GetTableColumHeader(TableHeaderType.CVEsNotFound, 6))

        End Select

        ' bgColor fills both the CSS background and the bgcolor attribute; AppendLine leaves a
        ' line break after each cell, which HTML treats as whitespace between cells.
        Return String.Format("<tr class=""{0}"" style=""font-size: 10px; background-color: {1}"" bgcolor=""{2}"">{3}</tr>", tableClass, bgColor, bgColor, sBuilder.ToString())
    End Function

    ''' <summary>
    ''' Opens a report section and leaves it open: it writes the Outlook/IE conditional wrappers, a
    ''' 1000px-wide centred container and an inner six-column table, and closes only its own title
    ''' row. The remaining wrappers stay open until the caller appends GetTableRow(EndOfTable).
    ''' </summary>
    Friend Function GetTableHeaderStyle(tableType As HtmlTableType) As String
        ' The title text is black unless the table type is Failed or CVEFailed, where white is
        ' used against the dark red background.
        Dim font As String = "black"
        Dim backgroundColor As String = ""
        ' The title is whatever GetDescription returns for the table type. The member attributes
        ' hold text such as "Manual Download Required to Publish" for Manual.
        Dim headerText As String = tableType.GetDescription()
        Dim roundedCornerClass As String = ""

        ' Status groups share colours: Success, CVEPublishingSummary and CVESuccess use
        ' forestgreen; Warning, CVENotFound and the paused and delayed types use #eed202; Failed
        ' and CVEFailed use #b22222; Manual uses #d2b48c. EndOfTableRow and EndOfTable match no
        ' case and keep an empty background and class.
        Select Case tableType
            Case HtmlTableType.Success
                backgroundColor = "forestgreen"
                roundedCornerClass = "successRoundedCorner"
            Case HtmlTableType.CVEPublishingSummary
                backgroundColor = "forestgreen"
                roundedCornerClass = "successRoundedCorner"
            Case HtmlTableType.CVESuccess
                backgroundColor = "forestgreen"
                roundedCornerClass = "successRoundedCorner"
            Case HtmlTableType.Warning
                backgroundColor = "#eed202"
                roundedCornerClass = "warningRoundedCorner"
            Case HtmlTableType.CVENotFound
                backgroundColor = "#eed202"
                roundedCornerClass = "warningRoundedCorner"
            Case HtmlTableType.Failed
                font = "white"
                backgroundColor = "#b22222"
                roundedCornerClass = "failedRoundedCorner"
            Case HtmlTableType.CVEFailed
                font = "white"
                backgroundColor = "#b22222"
                roundedCornerClass = "failedRoundedCorner"
            Case HtmlTableType.PausedUpdates
                backgroundColor = "#eed202"
                roundedCornerClass = "warningRoundedCorner"
            Case HtmlTableType.PausedApplications
                backgroundColor = "#eed202"
                roundedCornerClass = "warningRoundedCorner"
            Case HtmlTableType.DelayedApplications
                backgroundColor = "#eed202"
                roundedCornerClass = "warningRoundedCorner"
            Case HtmlTableType.PausedIntuneUpdates
                backgroundColor = "#eed202"
                roundedCornerClass = "warningRoundedCorner"
            Case HtmlTableType.PausedIntuneApplications
                backgroundColor = "#eed202"
                roundedCornerClass = "warningRoundedCorner"
            Case HtmlTableType.Manual
                backgroundColor = "#d2b48c"
                roundedCornerClass = "manualDownloadRoundedCorner"
        End Select

        ' The mso | IE conditional blocks are read only by Outlook and legacy IE and give those
        ' clients a fixed 1000px table, while other clients see them as comments and use the
        ' max-width div. The inner table uses table-layout: fixed, unlike the auto layout in the
        ' tenant banner, so its column widths do not follow the cell contents. The title cell
        ' spans six columns and has 24px rounded top corners. No literal braces may be added to
        ' this template without doubling them.
        Return String.Format("<!--[if mso | IE]><table align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"" class="""" style=""width:1000px;"" width=""1000"" ><tr><td style=""line-height:0px;font-size:0px;mso-line-height-rule:exactly;""><![endif]-->
            <div style=""margin: 0px auto; max-width: 1000px"">
            <table align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" style=""width: 100%"">
            <tbody><tr><td style=""direction: ltr;font-size: 0px;padding: 20px 0;text-align: center;vertical-align: top;"">
            <!--[if mso | IE]><table role=""presentation"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr><td class="""" style=""vertical-align:top;width:1000px;"" ><![endif]-->
            <div class=""mj-column-per-100 outlook-group-fix"" style=""font-size: 13px;text-align: left;direction: ltr;display: inline-block;vertical-align: top;width: 100%;"">
            <table border=""0"" cellpadding=""0"" cellspacing=""0"" role=""presentation"" style=""vertical-align: top"" width=""100%"">
            <tr><td align=""left"" style=""font-size: 0px;padding: 10px 25px;word-break: break-word;"">
            <table cellpadding=""0"" cellspacing=""0"" width=""100%"" border=""0"" style=""cellspacing: 0;color: {0};font-family: Verdana;font-size: 13px;line-height: 22px;table-layout: fixed;width: 100%;"">
            <tr>
            <th colspan=""6"" class=""{1}"" style=""padding-left: 5px;padding-right: 5px;border-collapse: collapse;overflow: hidden;background-color: {2};border-top-left-radius: 24px;border-top-right-radius: 24px;border: 0;"" bgcolor=""{3}"">{4}</th>
            </tr>",
    font, roundedCornerClass, backgroundColor, backgroundColor, headerText)
    End Function


    ''' <summary>
    ''' Gives the text for an Intune assignments cell. When the notification has at least one
    ''' assignment, it returns the notification's own formatted HTML; otherwise it returns a fixed
    ''' plain-text message.
    ''' </summary>
    Friend Function GetAssignmentRow(notif As Notification) As String
        Dim assignmentRow = String.Empty
        ' Any() checks only whether an element exists, so the HTML formatting is skipped entirely
        ' for a notification with no assignments.
        If notif.IntuneAssignments.Any Then
            assignmentRow = notif.GetHtmlFormatedIntuneAssignments()
        Else
            assignmentRow = "Published without assignments"
        End If
        Return assignmentRow
    End Function

End Class
