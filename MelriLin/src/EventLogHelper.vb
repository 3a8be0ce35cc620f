' Wraps the Windows event log for one log and source pair, fixed at construction, so entries can
' be written with numbered event IDs and the log or source cleared or deleted. WriteEntry
' registers the source and sizes the log the first time it is used.
Imports System.Diagnostics

Public Class EventLogHelper
    Private _LogName As String = String.Empty
    Private _SourceName As String = String.Empty

    Sub New(ByVal Optional logName As String = "Contoso Publishing Service", Optional ByVal sourceName As String = "Contoso Worker")
        _LogName = logName
        _SourceName = sourceName
    End Sub

    ''' <summary>
    ''' Values fall in ranges: 1000 and 9000 bracket a sync, 2000, 4000 and 5000 mark successes, and
    ''' the 3000 series marks failures.
    ''' </summary>
    Enum EventID
        StartOfSync = 1000
        SuccessfullyChangedUpdate = 2000
        UnsuccessfullyChangedUpdate = 3000
        SyncFailed = 3001
        LicenseProblem = 3002
        CatalogNotTrusted = 3003
        UnsuccessfullyChangedApplication = 3004
        SccmConsoleMissing = 3005
        UnsuccessfullyChangedIntuneApp = 3006
        SuccessfullyChangedApplication = 4000
        SuccessfullyChangedIntuneApp = 5000
        EndOfSync = 9000
    End Enum

    Public ReadOnly Property LogName As String
        Get
            Return _LogName
        End Get
    End Property

    Public ReadOnly Property SourceName As String
        Get
            Return _SourceName
        End Get
    End Property

    Public Sub WriteEntry(ByVal text As String, ByVal level As EventLogEntryType, ByVal eventId As EventID)
        Try
            ' Registering a source usually needs administrative rights; any exception here or in
            ' the write is caught and ignored, so logging never throws to the caller.
            If Not EventLog.SourceExists(SourceName) Then
                EventLog.CreateEventSource(SourceName, LogName)

                ' Set Size to 20 MB
                Using regLog = New EventLog(LogName)
                    ' Runs only when the source is newly created, so the 20480 KB cap is set once,
                    ' not on every write.
                    regLog.MaximumKilobytes = 20480
                End Using
            End If

            EventLog.WriteEntry(SourceName, text, level, eventId)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike WriteEntry, this and the delete methods have no Try block, so their exceptions reach
    ''' the caller.
    ''' </summary>
    Public Sub ClearEventLog()
        Using log = New EventLog(LogName)
            log.Clear()
        End Using
    End Sub

    Public Sub DeleteEventLog()
        EventLog.Delete(LogName)
    End Sub

    Public Sub DeleteEventSource()
        EventLog.DeleteEventSource(SourceName)
    End Sub

End Class
