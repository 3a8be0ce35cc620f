' Builds the plain-text sections of a publishing report from the notifications held by one shared
' NotificationCollector. There is a header (with or without license details), a
' license-verification warning block, and one report each for WSUS updates, ConfigMgr
' applications, Intune applications and Intune updates. Each report method clears its own
' StringBuilder, sorts the collector, and writes a summary line of success counts. It then writes
' per-item lines grouped by task kind and result, and returns a string snapshot. The methods read
' the collector but never add to it, so callers must fill it before asking for a report; the
' methods can be called in any order and repeatedly.
Imports System.Text
Imports VellaRix.Logger
Imports VellaRix
Imports TordeNia.Licensing
Imports TorriLor
''' <summary>
''' Turns collected notifications into human-readable text; it holds no report data of its own
''' beyond reusable buffers, so every result depends on the collector's contents at the time of the
''' call.
''' </summary>
Public Class PlainTextPublishingReportBuilder

    ''' <summary>
    ''' The single source of data for every report method; it is injected once and only read, sorted
    ''' and filtered, so notifications added after a call appear only in later calls.
    ''' </summary>
    Private ReadOnly _notifCollector As NotificationCollector

    ''' <summary>
    ''' Shared by both GetTextReportHeader overloads, so calling one overload discards text produced
    ''' by the other; callers must keep the returned string rather than the builder.
    ''' </summary>
    Private ReadOnly txtReportHeader As StringBuilder = New StringBuilder
    ''' <summary>
    ''' Each report has its own buffer, so building one report never clears another; each buffer is
    ''' cleared at the start of its method, so repeated calls do not accumulate text.
    ''' </summary>
    Private ReadOnly wsusUpdatesReport As StringBuilder = New StringBuilder
    Private ReadOnly configMgrAppsReport As StringBuilder = New StringBuilder
    Private ReadOnly intuneAppsReport As StringBuilder = New StringBuilder
    Private ReadOnly intuneUpdatesReport As StringBuilder = New StringBuilder
    ''' <summary>
    ''' Holds only the lines produced by LicenseVerificationWarning and is reset on each call to it.
    ''' </summary>
    Private ReadOnly licenseVerificationWarningReport As StringBuilder = New StringBuilder

    ''' <summary>
    ''' Stores the collector reference without checking it; a Nothing argument only surfaces later,
    ''' when a report method first touches the collector.
    ''' </summary>
    Friend Sub New(notifications As NotificationCollector)
        _notifCollector = notifications
    End Sub

    ''' <summary>
    ''' Header used when no license details are available; it yields a single line containing only a
    ''' tab character followed by a line break.
    ''' </summary>
    Friend Function GetTextReportHeader() As String
        ' Clearing first makes the result independent of any earlier header built by either
        ' overload.
        txtReportHeader.Clear()
        txtReportHeader.AppendLine(vbTab)
        Return txtReportHeader.ToString()
    End Function

    ''' <summary>
    ''' Header that adds the license holder, the expiration date in short-date form and the
    ''' remaining days. Failures are logged and not thrown, so report building always continues.
    ''' </summary>
    Friend Function GetTextReportHeader(customerLicense As License) As String
        Try
            txtReportHeader.Clear()
            txtReportHeader.AppendLine(vbTab)
            ' The interpolated string is fully evaluated before AppendLine runs. If any license
            ' property throws (for example customerLicense is Nothing), nothing from this line is
            ' appended and the header keeps only the tab line written above.
            txtReportHeader.AppendLine($"Catalog subscription is licensed to {customerLicense.CompanyName} and the expiration date is {customerLicense.ExpirationDate.ToShortDateString()} ({customerLicense.RemainingDays} days left){vbTab}")

        Catch ex As Exception
            ' Logged at error severity instead of rethrown, so a broken license object degrades
            ' the header to its first line rather than aborting the report.
            WriteException("while inserting license information in the plain text publishing report", ex, Severity.Errors, "", False)
        End Try
        ' Returned outside the Try, so the caller always receives text: either the full two-line
        ' header or the single tab line on failure.
        Return txtReportHeader.ToString()
    End Function

    ''' <summary>
    ''' Lists one line per license-verification notification, using its ErrorMessage; with none, the
    ''' builder stays empty after Clear and an empty string is returned.
    ''' </summary>
    Friend Function LicenseVerificationWarning() As String
        licenseVerificationWarningReport.Clear()
        _notifCollector.Sort()
        ' Counting first means an empty collector (or one without this task kind) skips the loop
        ' entirely and returns an empty string.
        If _notifCollector.Count(Notification.TaskKind.LicenseVerification) > 0 Then
            _notifCollector.Sort()
            For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.LicenseVerification)
                ' Every warning line carries the same fixed prefix; two notifications with the
                ' same message produce two identical lines.
                licenseVerificationWarningReport.AppendLine($"*** Licence Verification Warning : {notif.ErrorMessage}{vbTab}")
            Next
        End If

        Return licenseVerificationWarningReport.ToString
    End Function

    ''' <summary>
    ''' WSUS report: a heading and a summary line are always written, and detailed sections follow
    ''' only when the collector holds notifications of the update task kinds.
    ''' </summary>
    Friend Function CreateWsusUpdatesPlainTextReport() As String
        wsusUpdatesReport.Clear()
        ' Sorting before any counting or enumeration fixes the order in which GetItems returns
        ' notifications, which is the order of the listed titles below.
        _notifCollector.Sort()

        ' Always present, even when the collector is empty, so the report has a heading and a
        ' zero-count summary.
        wsusUpdatesReport.AppendLine("*** Report - WSUS Updates ***")
        ' Each count is computed twice, once for the number and once for the verb form: a count of
        ' 1 gives "1 update was published…", while 0 or 3 give "0 updates were…" / "3 updates
        ' were…". Online and local full-content publications are summed into one figure.
        wsusUpdatesReport.AppendLine($"A total of " _
            & $"{_notifCollector.Count({Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.TaskKind.UpdateFullPublicationWithLocalContent}, Notification.Result.Success)} update{If(_notifCollector.Count({Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.TaskKind.UpdateFullPublicationWithLocalContent}, Notification.Result.Success) <> 1, "s were", " was")} published with full content, " _
            & $"{_notifCollector.Count(Notification.TaskKind.UpdateMetaPublication, Notification.Result.Success)} update{If(_notifCollector.Count(Notification.TaskKind.UpdateMetaPublication, Notification.Result.Success) <> 1, "s were", " was")} published with Metadata only, " _
            & $"{_notifCollector.Count(Notification.TaskKind.UpdateRevision, Notification.Result.Success)} update{If(_notifCollector.Count(Notification.TaskKind.UpdateRevision, Notification.Result.Success) <> 1, "s were", " was")} revised, " _
            & $"{_notifCollector.Count(Notification.TaskKind.UpdateExpiration, Notification.Result.Success)} update{If(_notifCollector.Count(Notification.TaskKind.UpdateExpiration, Notification.Result.Success) <> 1, "s were", " was")} expired, " _
            & $"{_notifCollector.Count(Notification.TaskKind.AutoEnrolledUpdate, Notification.Result.Success)} update{If(_notifCollector.Count(Notification.TaskKind.AutoEnrolledUpdate, Notification.Result.Success) <> 1, "s were", " was")} auto-enabled.{vbTab}")


        ' Uses the Count overload without a result argument over all six update kinds; if it
        ' returns zero, the whole Successes/Warnings/Failures body is skipped and only the heading
        ' and summary remain.
        If _notifCollector.Count({Notification.TaskKind.UpdateFullPublicationWithOnlineContent _
            , Notification.TaskKind.UpdateFullPublicationWithLocalContent _
            , Notification.TaskKind.UpdateMetaPublication _
            , Notification.TaskKind.UpdateRevision _
            , Notification.TaskKind.UpdateExpiration _
            , Notification.TaskKind.AutoEnrolledUpdate}) > 0 Then
            ' An empty AppendLine writes just a line break, giving a blank separator line before
            ' each section heading.
            wsusUpdatesReport.AppendLine("")
            wsusUpdatesReport.AppendLine("*** Successes ***")

            ' The published section covers full-content (online and local) and metadata-only
            ' successes together; if any one of them is non-zero, the heading appears and the
            ' three loops print whatever each kind holds.
            If _notifCollector.Count({Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.TaskKind.UpdateFullPublicationWithLocalContent, Notification.TaskKind.UpdateMetaPublication}, Notification.Result.Success) > 0 Then
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine("*** Published Updates ***")

                ' The loops run in a fixed order—online full content, then local full content,
                ' then metadata only—so titles are grouped by kind, and each group is in the
                ' collector's sorted order.
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.Result.Success)
                    wsusUpdatesReport.AppendLine($"{notif.Title} was published with full content{vbTab}")
                Next

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateFullPublicationWithLocalContent, Notification.Result.Success)
                    wsusUpdatesReport.AppendLine($"{notif.Title} was published with full content (using local content){vbTab}")
                Next

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateMetaPublication, Notification.Result.Success)
                    wsusUpdatesReport.AppendLine($"{notif.Title} was published with meta-data only{vbTab}")
                Next
            Else
                ' With zero publication successes, an explicit "none" line replaces the section so
                ' the reader still sees that category.
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine($"No updates were published.{vbTab}")
            End If

            ' Revised, expired and auto-enabled sections follow the same pattern: a heading plus
            ' one line per success, or a single "No updates were…" line when the success count is
            ' zero.
            If _notifCollector.Count(Notification.TaskKind.UpdateRevision, Notification.Result.Success) > 0 Then
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine("*** Revised Updates ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateRevision, Notification.Result.Success)
                    wsusUpdatesReport.AppendLine($"{notif.Title} was revised{vbTab}")
                Next
            Else
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine($"No updates were revised.{vbTab}")
            End If

            ' Expirations are reported independently of publications, so a run that only expired
            ' updates still lists them here.
            If _notifCollector.Count(Notification.TaskKind.UpdateExpiration, Notification.Result.Success) > 0 Then
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine("*** Expired Updates ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateExpiration, Notification.Result.Success)
                    wsusUpdatesReport.AppendLine($"{notif.Title} was expired{vbTab}")
                Next
            Else
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine($"No updates were expired.{vbTab}")
            End If


            ' Auto-enabled updates come from AutoEnrolledUpdate notifications and are listed by
            ' Title like the other WSUS sections.
            If _notifCollector.Count(Notification.TaskKind.AutoEnrolledUpdate, Notification.Result.Success) > 0 Then
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine("*** Updates automatically enabled for Publishing by Auto-Publishing rules ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.AutoEnrolledUpdate, Notification.Result.Success)
                    wsusUpdatesReport.AppendLine($"{notif.Title} was auto-enabled{vbTab}")
                Next
            Else
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine($"No updates were auto-enabled.{vbTab}")
            End If


            ' Warnings are gathered only for the UpdateRevision kind; the test counts the items
            ' returned by GetItems rather than calling the collector's Count. No heading appears
            ' when there are none.
            If _notifCollector.GetItems(Notification.TaskKind.UpdateRevision, Notification.Result.Warning).Count > 0 Then
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine("*** Warnings ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateRevision, Notification.Result.Warning)
                    ' Each warning line joins the title and the notification's Cause after a
                    ' colon.
                    wsusUpdatesReport.AppendLine($"{notif.Title} cannot be revised: {notif.Cause}{vbTab}")
                Next
            End If

            ' Only five kinds are checked for failures; AutoEnrolledUpdate is not among them, so
            ' failed auto-enrolments never appear in this section. The heading is written only
            ' when at least one listed failure exists.
            If _notifCollector.Count({Notification.TaskKind.UpdateFullPublicationWithOnlineContent _
            , Notification.TaskKind.UpdateFullPublicationWithLocalContent _
            , Notification.TaskKind.UpdateMetaPublication _
            , Notification.TaskKind.UpdateRevision _
            , Notification.TaskKind.UpdateExpiration} _
            , Notification.Result.Failed) > 0 Then
                wsusUpdatesReport.AppendLine("")
                wsusUpdatesReport.AppendLine("*** Failures ***")
                ' Failure loops follow the same kind order as the success sections, and each line
                ' appends the Cause after a colon.
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.Result.Failed)
                    wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be published with full content: {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateFullPublicationWithLocalContent, Notification.Result.Failed)
                    wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be published with full content (using local content): {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateMetaPublication, Notification.Result.Failed)
                    wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be published with meta-data only: {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateRevision, Notification.Result.Failed)
                    wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be revised: {notif.Cause}{vbTab}")
                Next

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.UpdateExpiration, Notification.Result.Failed)
                    wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be expired: {notif.Cause}{vbTab}")
                Next
            End If
        End If

        ' Returns a string snapshot; the builder remains owned by this instance and is cleared on
        ' the next call.
        Return wsusUpdatesReport.ToString()
    End Function

    ''' <summary>
    ''' ConfigMgr report with the same structure as the WSUS report: summary line, then Successes
    ''' and Failures sections only when package-related notifications exist.
    ''' </summary>
    Friend Function CreateConfigMgrAppsPlainTextReport() As String
        configMgrAppsReport.Clear()
        _notifCollector.Sort()

        configMgrAppsReport.AppendLine("*** Report - ConfigMgr Apps ***")
        ' Creation and update counts each sum their online and local variants; the verb form is
        ' chosen per figure, e.g. 1 created gives "application was", 2 updated gives "packages
        ' were".
        configMgrAppsReport.AppendLine($"A total of " _
            & $"{_notifCollector.Count({Notification.TaskKind.PackageCreationWithOnlineContent, Notification.TaskKind.PackageCreationWithLocalContent}, Notification.Result.Success)} application{If(_notifCollector.Count({Notification.TaskKind.PackageCreationWithOnlineContent, Notification.TaskKind.PackageCreationWithLocalContent}, Notification.Result.Success) <> 1, "s were", " was")} published into ConfigMgr, " _
            & $"{_notifCollector.Count({Notification.TaskKind.PackageUpdateWithOnlineContent, Notification.TaskKind.PackageUpdateWithLocalContent}, Notification.Result.Success)} ConfigMgr package{If(_notifCollector.Count({Notification.TaskKind.PackageUpdateWithOnlineContent, Notification.TaskKind.PackageUpdateWithLocalContent}, Notification.Result.Success) <> 1, "s were", " was")} updated, " _
            & $"{_notifCollector.Count(Notification.TaskKind.PackageRevision, Notification.Result.Success)} package{If(_notifCollector.Count(Notification.TaskKind.PackageRevision, Notification.Result.Success) <> 1, "s were", " was")} revised, " _
            & $"{_notifCollector.Count(Notification.TaskKind.AutoEnrolledConfigMgrApplication, Notification.Result.Success)} ConfigMgr application{If(_notifCollector.Count(Notification.TaskKind.AutoEnrolledConfigMgrApplication, Notification.Result.Success) <> 1, "s were", " was")} auto-enabled.{vbTab}")

        ' Gate over all six ConfigMgr kinds using the result-less Count overload; when it yields
        ' zero, only the heading and summary line are returned.
        If _notifCollector.Count({Notification.TaskKind.PackageCreationWithOnlineContent _
            , Notification.TaskKind.PackageCreationWithLocalContent _
            , Notification.TaskKind.PackageUpdateWithOnlineContent _
            , Notification.TaskKind.PackageUpdateWithLocalContent _
            , Notification.TaskKind.PackageRevision _
            , Notification.TaskKind.AutoEnrolledConfigMgrApplication}) > 0 Then
            configMgrAppsReport.AppendLine("")
            configMgrAppsReport.AppendLine("*** Successes ***")

            ' Created applications merge online and local creations under one heading; local ones
            ' are labelled "(using local content)" so the two stay distinguishable.
            If _notifCollector.Count({Notification.TaskKind.PackageCreationWithOnlineContent, Notification.TaskKind.PackageCreationWithLocalContent}, Notification.Result.Success) > 0 Then
                configMgrAppsReport.AppendLine("")
                configMgrAppsReport.AppendLine("*** ConfigMgr Applications Created ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageCreationWithOnlineContent, Notification.Result.Success)
                    configMgrAppsReport.AppendLine($"{notif.Title} was published into ConfigMgr{vbTab}")
                Next

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageCreationWithLocalContent, Notification.Result.Success)
                    configMgrAppsReport.AppendLine($"{notif.Title} was published into ConfigMgr (using local content){vbTab}")
                Next
            Else
                configMgrAppsReport.AppendLine("")
                configMgrAppsReport.AppendLine($"No applications were published into ConfigMgr.{vbTab}")
            End If

            ' Package updates are a separate section from creations, so an application refreshed
            ' in place is not reported as newly published.
            If _notifCollector.Count({Notification.TaskKind.PackageUpdateWithOnlineContent, Notification.TaskKind.PackageUpdateWithLocalContent}, Notification.Result.Success) > 0 Then
                configMgrAppsReport.AppendLine("")
                configMgrAppsReport.AppendLine("*** ConfigMgr Applications Updated ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageUpdateWithOnlineContent, Notification.Result.Success)
                    configMgrAppsReport.AppendLine($"{notif.Title} was updated in ConfigMgr{vbTab}")
                Next

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageUpdateWithLocalContent, Notification.Result.Success)
                    configMgrAppsReport.AppendLine($"{notif.Title} was updated in ConfigMgr (using local content){vbTab}")
                Next
            Else
                configMgrAppsReport.AppendLine("")
                configMgrAppsReport.AppendLine($"No existing ConfigMgr packages were updated.{vbTab}")
            End If

            ' Revisions are counted on their own kind; zero gives the "No existing ConfigMgr
            ' packages were revised." line rather than an empty heading.
            If _notifCollector.Count(Notification.TaskKind.PackageRevision, Notification.Result.Success) > 0 Then
                configMgrAppsReport.AppendLine("")
                configMgrAppsReport.AppendLine("*** ConfigMgr Applications Revised ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageRevision, Notification.Result.Success)
                    configMgrAppsReport.AppendLine($"{notif.Title} was revised in ConfigMgr{vbTab}")
                Next
            Else
                configMgrAppsReport.AppendLine("")
                configMgrAppsReport.AppendLine($"No existing ConfigMgr packages were revised.{vbTab}")
            End If


            ' Auto-enabled ConfigMgr applications are listed by Title, with a fixed "none" line
            ' when there are no successes of that kind.
            If _notifCollector.Count(Notification.TaskKind.AutoEnrolledConfigMgrApplication, Notification.Result.Success) > 0 Then
                configMgrAppsReport.AppendLine("")
                configMgrAppsReport.AppendLine("*** ConfigMgr Applications automatically enabled for Publishing by Auto-Publishing rules ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.AutoEnrolledConfigMgrApplication, Notification.Result.Success)
                    configMgrAppsReport.AppendLine($"{notif.Title} was auto-enabled{vbTab}")
                Next
            Else
                configMgrAppsReport.AppendLine("")
                configMgrAppsReport.AppendLine($"No ConfigMgr applications were auto-enabled.{vbTab}")
            End If

            ' Five kinds are tested for failures, in a different order from the loops below; the
            ' order here does not matter for a count, but AutoEnrolledConfigMgrApplication is not
            ' included, so its failures are never listed.
            If _notifCollector.Count({Notification.TaskKind.PackageCreationWithOnlineContent _
            , Notification.TaskKind.PackageCreationWithLocalContent _
            , Notification.TaskKind.PackageUpdateWithLocalContent _
            , Notification.TaskKind.PackageUpdateWithOnlineContent _
            , Notification.TaskKind.PackageRevision} _
            , Notification.Result.Failed) > 0 Then
                configMgrAppsReport.AppendLine("")
                configMgrAppsReport.AppendLine("*** Failures ***")
                ' Each failure kind gets its own loop and wording, so the reader can tell creation
                ' from update and online from local content.
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageCreationWithOnlineContent, Notification.Result.Failed)
                    configMgrAppsReport.AppendLine($"{notif.Title} has failed to be published into ConfigMgr: {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageCreationWithLocalContent, Notification.Result.Failed)
                    configMgrAppsReport.AppendLine($"{notif.Title} has failed to be published into ConfigMgr (using local content): {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageUpdateWithOnlineContent, Notification.Result.Failed)
                    configMgrAppsReport.AppendLine($"{notif.Title} has failed to be updated into ConfigMgr: {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageUpdateWithLocalContent, Notification.Result.Failed)
                    configMgrAppsReport.AppendLine($"{notif.Title} has failed to be updated into ConfigMgr (using local content): {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.PackageRevision, Notification.Result.Failed)
                    configMgrAppsReport.AppendLine($"{notif.Title} has failed to be revised into ConfigMgr: {notif.Cause}{vbTab}")
                Next
            End If
        End If


        ' The returned text contains only the ConfigMgr report; callers combine it with the header
        ' and other reports themselves.
        Return configMgrAppsReport.ToString()
    End Function

    ''' <summary>
    ''' Intune applications report: summary line, then created, updated and auto-enabled sections
    ''' and a failures section, all inside the guard on Intune application kinds.
    ''' </summary>
    Friend Function CreateIntuneAppsPlainTextReport() As String
        intuneAppsReport.Clear()
        _notifCollector.Sort()

        intuneAppsReport.AppendLine("*** Report - Intune Applications ***")
        ' Three figures, each pluralised by comparing its count with 1; creation and update
        ' figures each add online and local variants.
        intuneAppsReport.AppendLine($"A total of " _
            & $"{_notifCollector.Count({Notification.TaskKind.IntuneAppCreationWithOnlineContent, Notification.TaskKind.IntuneAppCreationWithLocalContent}, Notification.Result.Success)} application{If(_notifCollector.Count({Notification.TaskKind.IntuneAppCreationWithOnlineContent, Notification.TaskKind.IntuneAppCreationWithLocalContent}, Notification.Result.Success) <> 1, "s were", " was")} published into Intune, " _
            & $"{_notifCollector.Count({Notification.TaskKind.IntuneAppUpdateWithOnlineContent, Notification.TaskKind.IntuneAppUpdateWithLocalContent}, Notification.Result.Success)} Intune application{If(_notifCollector.Count({Notification.TaskKind.IntuneAppUpdateWithOnlineContent, Notification.TaskKind.IntuneAppUpdateWithLocalContent}, Notification.Result.Success) <> 1, "s were", " was")} updated, " _
            & $"{_notifCollector.Count(Notification.TaskKind.AutoEnrolledIntuneApplication, Notification.Result.Success)} Intune application{If(_notifCollector.Count(Notification.TaskKind.AutoEnrolledIntuneApplication, Notification.Result.Success) <> 1, "s were", " was")} auto-enabled.{vbTab}")

        ' Result-less Count over the five Intune application kinds; zero skips every section
        ' below, including failures.
        If _notifCollector.Count({Notification.TaskKind.IntuneAppCreationWithOnlineContent _
            , Notification.TaskKind.IntuneAppCreationWithLocalContent _
            , Notification.TaskKind.IntuneAppUpdateWithOnlineContent _
            , Notification.TaskKind.IntuneAppUpdateWithLocalContent _
            , Notification.TaskKind.AutoEnrolledIntuneApplication}) > 0 Then
            intuneAppsReport.AppendLine("")
            intuneAppsReport.AppendLine("*** Successes ***")

            ' Online and local creations share one heading and differ only in the trailing "(using
            ' local content)" note.
            If _notifCollector.Count({Notification.TaskKind.IntuneAppCreationWithOnlineContent, Notification.TaskKind.IntuneAppCreationWithLocalContent}, Notification.Result.Success) > 0 Then
                intuneAppsReport.AppendLine("")
                intuneAppsReport.AppendLine("*** Intune Applications Created ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneAppCreationWithOnlineContent, Notification.Result.Success)
                    intuneAppsReport.AppendLine($"{notif.Title} was published into Intune{vbTab}")
                Next

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneAppCreationWithLocalContent, Notification.Result.Success)
                    intuneAppsReport.AppendLine($"{notif.Title} was published into Intune (using local content){vbTab}")
                Next
            Else
                intuneAppsReport.AppendLine("")
                intuneAppsReport.AppendLine($"No applications were published into Intune.{vbTab}")
            End If

            ' Updates of existing Intune applications are reported apart from creations, with
            ' their own "none" line when the count is zero.
            If _notifCollector.Count({Notification.TaskKind.IntuneAppUpdateWithOnlineContent, Notification.TaskKind.IntuneAppUpdateWithLocalContent}, Notification.Result.Success) > 0 Then
                intuneAppsReport.AppendLine("")
                intuneAppsReport.AppendLine("*** Intune Applications Updated ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneAppUpdateWithOnlineContent, Notification.Result.Success)
                    intuneAppsReport.AppendLine($"{notif.Title} was updated in Intune{vbTab}")
                Next

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneAppUpdateWithLocalContent, Notification.Result.Success)
                    intuneAppsReport.AppendLine($"{notif.Title} was updated in Intune (using local content){vbTab}")
                Next
            Else
                intuneAppsReport.AppendLine("")
                intuneAppsReport.AppendLine($"No existing Intune applications were updated.{vbTab}")
            End If

            ' Lines in this section print the notification's Product, not its Title, so the text
            ' depends on which property the producer of these notifications fills in.
            If _notifCollector.Count(Notification.TaskKind.AutoEnrolledIntuneApplication, Notification.Result.Success) > 0 Then
                intuneAppsReport.AppendLine("")
                intuneAppsReport.AppendLine("*** Intune Applications automatically enabled for Publishing by Auto-Publishing rules ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.AutoEnrolledIntuneApplication, Notification.Result.Success)
                    intuneAppsReport.AppendLine($"{notif.Product} was auto-enabled{vbTab}")
                Next
            Else
                intuneAppsReport.AppendLine("")
                intuneAppsReport.AppendLine($"No Intune applications were auto-enabled.{vbTab}")
            End If


            ' Failure check covers creation and update kinds only; auto-enrolment failures are not
            ' reported. Loops run online creation, online update, local creation, local update.
            If _notifCollector.Count({Notification.TaskKind.IntuneAppCreationWithOnlineContent _
            , Notification.TaskKind.IntuneAppUpdateWithOnlineContent _
            , Notification.TaskKind.IntuneAppCreationWithLocalContent _
            , Notification.TaskKind.IntuneAppUpdateWithLocalContent}, Notification.Result.Failed) > 0 Then
                intuneAppsReport.AppendLine("")
                intuneAppsReport.AppendLine("*** Failures ***")
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneAppCreationWithOnlineContent, Notification.Result.Failed)
                    ' Online-content failure lines use "Created" with a capital C, while the
                    ' local-content line below uses lowercase "created".
                    intuneAppsReport.AppendLine($"{notif.Title} has failed to be Created into Intune: {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneAppUpdateWithOnlineContent, Notification.Result.Failed)
                    intuneAppsReport.AppendLine($"{notif.Title} has failed to be updated into Intune: {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneAppCreationWithLocalContent, Notification.Result.Failed)
                    intuneAppsReport.AppendLine($"{notif.Title} has failed to be created into Intune (using local content): {notif.Cause}{vbTab}")
                Next
                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneAppUpdateWithLocalContent, Notification.Result.Failed)
                    intuneAppsReport.AppendLine($"{notif.Title} has failed to be updated into Intune (using local content): {notif.Cause}{vbTab}")
                Next
            End If
        End If

        ' Snapshot of the Intune applications report; this buffer is reused on the next call.
        Return intuneAppsReport.ToString()
    End Function

    ''' <summary>
    ''' Intune updates report: same summary-and-sections layout as the Intune applications report,
    ''' but its Failures section is evaluated outside the success guard.
    ''' </summary>
    Friend Function CreateIntuneUpdatesPlainTextReport() As String
        intuneUpdatesReport.Clear()
        _notifCollector.Sort()

        ' The heading differs from the other reports: it ends with a colon and two tab characters
        ' instead of closing asterisks.
        intuneUpdatesReport.AppendLine($"*** Report - Intune Updates: {vbTab}{vbTab}")
        ' Three pluralised figures; creations and updates each sum their online and local
        ' variants, and auto-enabled counts only AutoEnrolledIntuneUpdate successes.
        intuneUpdatesReport.AppendLine($"A total of " _
            & $"{_notifCollector.Count({Notification.TaskKind.IntuneUpdateCreationWithOnlineContent, Notification.TaskKind.IntuneUpdateCreationWithLocalContent}, Notification.Result.Success)} Intune update{If(_notifCollector.Count({Notification.TaskKind.IntuneUpdateCreationWithOnlineContent, Notification.TaskKind.IntuneUpdateCreationWithLocalContent}, Notification.Result.Success) <> 1, "s were", " was")} published, " _
            & $"{_notifCollector.Count({Notification.TaskKind.IntuneUpdateUpdateWithOnlineContent, Notification.TaskKind.IntuneUpdateUpdateWithLocalContent}, Notification.Result.Success)} Intune update{If(_notifCollector.Count({Notification.TaskKind.IntuneUpdateUpdateWithOnlineContent, Notification.TaskKind.IntuneUpdateUpdateWithLocalContent}, Notification.Result.Success) <> 1, "s were", " was")} updated, " _
            & $"{_notifCollector.Count(Notification.TaskKind.AutoEnrolledIntuneUpdate, Notification.Result.Success)} Intune update{If(_notifCollector.Count(Notification.TaskKind.AutoEnrolledIntuneUpdate, Notification.Result.Success) <> 1, "s were", " was")} auto-enabled.{vbTab}")

        ' Gates only the success sections; when it yields zero, the summary is followed directly
        ' by any failures found by the separate check further down.
        If _notifCollector.Count({Notification.TaskKind.IntuneUpdateCreationWithOnlineContent _
            , Notification.TaskKind.IntuneUpdateCreationWithLocalContent _
            , Notification.TaskKind.IntuneUpdateUpdateWithOnlineContent _
            , Notification.TaskKind.IntuneUpdateUpdateWithLocalContent _
            , Notification.TaskKind.AutoEnrolledIntuneUpdate}) > 0 Then
            intuneUpdatesReport.AppendLine("")
            intuneUpdatesReport.AppendLine("*** Successes ***")

            ' Created Intune updates list online successes first, then local ones marked "(using
            ' local content)"; zero gives a single "No updates were published into Intune." line.
            If _notifCollector.Count({Notification.TaskKind.IntuneUpdateCreationWithOnlineContent, Notification.TaskKind.IntuneUpdateCreationWithLocalContent}, Notification.Result.Success) > 0 Then
                intuneUpdatesReport.AppendLine("")
                intuneUpdatesReport.AppendLine("*** Intune Updates Created ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneUpdateCreationWithOnlineContent, Notification.Result.Success)
                    intuneUpdatesReport.AppendLine($"{notif.Title} was published into Intune{vbTab}")
                Next

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneUpdateCreationWithLocalContent, Notification.Result.Success)
                    intuneUpdatesReport.AppendLine($"{notif.Title} was published into Intune (using local content){vbTab}")
                Next
            Else
                intuneUpdatesReport.AppendLine("")
                intuneUpdatesReport.AppendLine($"No updates were published into Intune.{vbTab}")
            End If

            ' Updated Intune updates follow the same online-then-local order, with a "none" line
            ' when neither kind has successes.
            If _notifCollector.Count({Notification.TaskKind.IntuneUpdateUpdateWithOnlineContent, Notification.TaskKind.IntuneUpdateUpdateWithLocalContent}, Notification.Result.Success) > 0 Then
                intuneUpdatesReport.AppendLine("")
                intuneUpdatesReport.AppendLine("*** Intune Updates Updated ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneUpdateUpdateWithOnlineContent, Notification.Result.Success)
                    intuneUpdatesReport.AppendLine($"{notif.Title} was updated in Intune{vbTab}")
                Next

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneUpdateUpdateWithLocalContent, Notification.Result.Success)
                    intuneUpdatesReport.AppendLine($"{notif.Title} was updated in Intune (using local content){vbTab}")
                Next
            Else
                intuneUpdatesReport.AppendLine("")
                intuneUpdatesReport.AppendLine($"No Intune updates were updated in Intune.{vbTab}")
            End If


            ' Auto-enabled Intune updates, like auto-enabled Intune applications, are printed
            ' using Product rather than Title.
            If _notifCollector.Count(Notification.TaskKind.AutoEnrolledIntuneUpdate, Notification.Result.Success) > 0 Then
                intuneUpdatesReport.AppendLine("")
                intuneUpdatesReport.AppendLine("*** Intune Updates automatically enabled for Publishing by Auto-Publishing rules ***")

                For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.AutoEnrolledIntuneUpdate, Notification.Result.Success)
                    intuneUpdatesReport.AppendLine($"{notif.Product} was auto-enabled{vbTab}")
                Next
            Else
                intuneUpdatesReport.AppendLine("")
                intuneUpdatesReport.AppendLine($"No Intune updates were auto-enabled.{vbTab}")
            End If
        End If


        ' This failure block sits after the guard's End If, so it is evaluated on every call
        ' regardless of the success-section guard. It covers only creation and update kinds, not
        ' auto-enrolment.
        If _notifCollector.Count({Notification.TaskKind.IntuneUpdateCreationWithOnlineContent _
            , Notification.TaskKind.IntuneUpdateUpdateWithOnlineContent _
            , Notification.TaskKind.IntuneUpdateCreationWithLocalContent _
            , Notification.TaskKind.IntuneUpdateUpdateWithLocalContent}, Notification.Result.Failed) > 0 Then
            intuneUpdatesReport.AppendLine("")
            intuneUpdatesReport.AppendLine("*** Failures ***")
            For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneUpdateCreationWithOnlineContent, Notification.Result.Failed)
                ' Each failure line appends the notification's Cause; loops run online creation,
                ' online update, local creation, local update.
                intuneUpdatesReport.AppendLine($"{notif.Title} has failed to be Created into Intune: {notif.Cause}{vbTab}")
            Next
            For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneUpdateUpdateWithOnlineContent, Notification.Result.Failed)
                intuneUpdatesReport.AppendLine($"{notif.Title} has failed to be updated into Intune: {notif.Cause}{vbTab}")
            Next
            For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneUpdateCreationWithLocalContent, Notification.Result.Failed)
                intuneUpdatesReport.AppendLine($"{notif.Title} has failed to be created into Intune (using local content): {notif.Cause}{vbTab}")
            Next
            For Each notif As Notification In _notifCollector.GetItems(Notification.TaskKind.IntuneUpdateUpdateWithLocalContent, Notification.Result.Failed)
                intuneUpdatesReport.AppendLine($"{notif.Title} has failed to be updated into Intune (using local content): {notif.Cause}{vbTab}")
            Next
        End If

        ' Returns the Intune updates text; like every report here, it is rebuilt from the
        ' collector on each call rather than cached.
        Return intuneUpdatesReport.ToString()
    End Function

End Class
