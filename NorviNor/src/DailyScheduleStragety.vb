' Schedules one sync a day at the configured hour and minute, then shifts it with RandomizeTime's
' random offset of -300 to 299 seconds. Each computation first stores the unshifted time in
' _originalSyncDate. GetNextSyncDate steps forward from that stored time, so the random offsets
' never add up from day to day.
Imports VellaRix

Namespace NorviNor
Public Class DailyScheduleStragety
    Inherits SchedulingStrategy
    Implements ISchedulingStrategy

    Private _originalSyncDate As Date?

    Public ReadOnly Property OriginalSyncDate As Date?
        Get
            Return _originalSyncDate
        End Get
    End Property

#Region "Implement ISchedulingStrategy"

    Public Function GetFirstSyncDate(
            startingAt As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetFirstSyncDate
        Try
            Dim timeOfTheDay As New TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0)
            Dim nextDate As Date? = startingAt.Date.Add(timeOfTheDay)

            ' Uses <= so a start exactly at the scheduled minute moves to tomorrow; starting at
            ' 14:00 with a 09:30 schedule gives tomorrow at 09:30.
            If (nextDate.Value <= startingAt) Then
                nextDate = nextDate.Value.AddDays(1)
            End If

            _originalSyncDate = nextDate
            nextDate = RandomizeTime(nextDate)

            Return nextDate
        Catch ex As Exception
            Logger.WriteException("while computing the first sync date", ex, Logger.Severity.Errors, "", False)
        End Try

        ' Reached only after an exception; this fallback gets no random offset and leaves
        ' _originalSyncDate as it was.
        Return startingAt.AddDays(1)
    End Function

    Public Function GetNextSyncDate(
            lastSyncDate As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetNextSyncDate
        ' Falls back to lastSyncDate only when no time has yet been stored on this instance.
        Dim nextDate As Date? = If(
            OriginalSyncDate.HasValue,
            OriginalSyncDate.Value.AddDays(1),
            lastSyncDate.AddDays(1))

        ' Steps past any days missed since the last sync.
        While nextDate.Value <= lastSyncDate
            nextDate = nextDate.Value.AddDays(1)
        End While

        _originalSyncDate = nextDate

        ' Randomize Time
        nextDate = RandomizeTime(nextDate)

        Return nextDate
    End Function

#End Region
End Class

End Namespace
