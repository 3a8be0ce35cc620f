' Schedules syncs HourlyInterval hours apart, counted from the start time for the first sync and
' from the last sync after that, with no alignment to the clock.
Imports VellaRix

Namespace NorviNor
Public Class HourlyScheduleStrategy
    Inherits SchedulingStrategy
    Implements ISchedulingStrategy

#Region "Implement ISchedulingStrategy"

    Public Function GetFirstSyncDate(
            startingAt As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetFirstSyncDate
        Try
            ' Starting at 10:17 with an interval of 3 gives 13:17.
            Return startingAt.AddHours(settings.HourlyInterval)
        Catch ex As Exception
            Logger.WriteException("while computing the first sync date", ex, Logger.Severity.Errors, "", False)
        End Try

        Return startingAt.AddDays(1)
    End Function

    Public Function GetNextSyncDate(
            lastSyncDate As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetNextSyncDate

        Try
            Return lastSyncDate.AddHours(settings.HourlyInterval)
        Catch ex As Exception
            Logger.WriteException("while computing the next sync date", ex, Logger.Severity.Errors, "", False)
        End Try

        ' The fallback after an exception, such as a result outside the Date range, is one day
        ' later.
        Return (lastSyncDate.AddDays(1))
    End Function

#End Region

End Class
End Namespace
