' Builds a plain-text report of a CVE import from the counts the caller passes in and from the
' publication notifications held by the injected collector. Both public entry points first run the
' shared base builder, which clears the reused StringBuilder, sorts the collector and writes the
' summary, success and failure sections. The licensed variant then adds a subscription line, and
' both variants close with the same end marker. Because one StringBuilder is reused, each call
' returns a fresh report that replaces the previous one.
Imports AlroRex.Message.Notification
Imports VellaRix
Imports TordeNia.Licensing

Friend Class PlainTextCveReportBuilder

    Private ReadOnly _notifCollector As NotificationCollector
    ''' <summary>
    ''' Shared by every call; it is cleared at the start of each base build so text from earlier
    ''' reports never carries over.
    ''' </summary>
    Private ReadOnly strBuilder As New System.Text.StringBuilder

    Friend Sub New(notifications As NotificationCollector)
        _notifCollector = notifications
    End Sub

    ''' <summary>
    ''' Licensed variant: it adds the subscription holder, expiry date and remaining days between
    ''' the base sections and the end marker.
    ''' </summary>
    Friend Function GetCveTextReport(customerLicense As License, CveFilePath As String, TotalCVECount As Integer, TotalCatalogCVECount As Integer, TotalWsusCVECount As Integer, UnknownCVEs As List(Of String)) As String

        CreateBaseCveTextReport(CveFilePath, TotalCVECount, TotalCatalogCVECount, TotalWsusCVECount, UnknownCVEs)

        ' A failure while reading or formatting the license is logged and swallowed, so a report
        ' is still returned; the tab line appended just before the failure stays in it.
        Try
            strBuilder.AppendLine(vbTab)
            strBuilder.AppendLine(
                $"Catalog subscription Is licensed To {customerLicense.CompanyName} And the expiration Date Is {customerLicense.ExpirationDate.ToShortDateString()} ({customerLicense.RemainingDays} days left){vbTab}{vbNewLine}")
        Catch ex As Exception
            Logger.WriteException("while inserting license information in the plain text CVE report", ex)
        End Try

        strBuilder.AppendLine("*** End Of report")
        Return strBuilder.ToString

    End Function

    ''' <summary>
    ''' Same as the licensed variant but without the subscription line.
    ''' </summary>
    Friend Function GetCveTextReport(CveFilePath As String, TotalCVECount As Integer, TotalCatalogCVECount As Integer, TotalWsusCVECount As Integer, UnknownCVEs As List(Of String)) As String

        CreateBaseCveTextReport(CveFilePath, TotalCVECount, TotalCatalogCVECount, TotalWsusCVECount, UnknownCVEs)

        strBuilder.AppendLine("*** End Of report")
        Return strBuilder.ToString

    End Function

    Private Sub CreateBaseCveTextReport(CveFilePath As String, TotalCVECount As Integer, TotalCatalogCVECount As Integer, TotalWsusCVECount As Integer, UnknownCVEs As List(Of String))

        strBuilder.Clear()

        ' Sorting happens before any GetItems call, so the listed titles follow the collector's
        ' own ordering.
        _notifCollector.Sort()

        strBuilder.AppendLine($"*** Report : {vbTab}{vbTab}")
        strBuilder.AppendLine($"CVEs were imported from: {CveFilePath}{vbTab}")
        strBuilder.AppendLine($"A total of {TotalCVECount} CVEs were imported{vbTab}")
        strBuilder.AppendLine($"A total of {TotalCatalogCVECount} CVEs were matched with products in the catalog{vbTab}")
        strBuilder.AppendLine($"A total of {TotalWsusCVECount} products were already present in WSUS{vbTab}")
        ' Only counts above one take the plural: 3 gives "3 updates were published", while 0 and 1
        ' both take " was".
        strBuilder.AppendLine(
            $"A total of {_notifCollector.Count(Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.Result.Success)} update{If(_notifCollector.Count(Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.Result.Success) > 1, "s were", " was")} published, {vbTab}")
        strBuilder.AppendLine($"A total of {UnknownCVEs.Count} CVEs were not found in the catalog{vbTab}")

        ' The success section is written only when at least one online-content publication
        ' succeeded.
        If _notifCollector.Count(Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.Result.Success) > 0 Then
            ' Detailing published updates
            strBuilder.AppendLine($"*** Success:{vbTab}")
            If _notifCollector.Count(Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.Result.Success) > 0 Then
                strBuilder.AppendLine($"****** Published:{vbTab}")
                For Each notif In _notifCollector.GetItems(Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.Result.Success)
                    strBuilder.AppendLine($"{notif.Title} was published with full content{vbTab}")
                Next
            Else
                strBuilder.AppendLine($"No update was published.{vbTab}")
            End If
        End If

        ' One failure header covers both the online and local content kinds; each kind's failures
        ' are then listed in turn with their recorded cause.
        If _notifCollector.Count({Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.TaskKind.UpdateFullPublicationWithLocalContent}, Notification.Result.Failed) > 0 Then

            strBuilder.AppendLine($"*** Failed : {vbTab}")

            For Each notif In _notifCollector.GetItems(Notification.TaskKind.UpdateFullPublicationWithOnlineContent, Notification.Result.Failed)
                strBuilder.AppendLine($"{notif.Title} has failed to be published with full content: {notif.Cause}{vbTab}")
            Next

            For Each notif In _notifCollector.GetItems(Notification.TaskKind.UpdateFullPublicationWithLocalContent, Notification.Result.Failed)
                strBuilder.AppendLine($"{notif.Title} has failed to be published with full content: {notif.Cause}{vbTab}")
            Next
        End If

    End Sub

End Class
