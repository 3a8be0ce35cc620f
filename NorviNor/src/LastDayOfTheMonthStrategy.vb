' Schedules a sync at the configured time on the last day of each month. GetNextSyncDate passes
' midnight on the first of the following month to GetFirstSyncDate. That month's last day always
' comes after this start, so the branch that moves to the next month is not taken on this path.
Imports VellaRix

Namespace NorviNor
Public Class LastDayOfTheMonthStrategy
    Inherits SchedulingStrategy
    Implements ISchedulingStrategy

#Region "Implement ISchedulingStrategy"

    Public Function GetFirstSyncDate(
            startingAt As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetFirstSyncDate

        Try
            Dim daysInMonth As Integer = Date.DaysInMonth(startingAt.Year, startingAt.Month)
            Dim nextDate As Date? = (New Date(startingAt.Year, startingAt.Month, daysInMonth)) _
                                .Add(New TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0))

            If nextDate.Value <= startingAt Then
                Dim nextMonth As Date = nextDate.Value.AddMonths(1)
                ' Recounted because AddMonths keeps the day number when it can: from 28 February
                ' it gives 28 March, and recounting moves the date to 31 March.
                daysInMonth = Date.DaysInMonth(nextMonth.Year, nextMonth.Month)
                nextDate = (New Date(nextMonth.Year, nextMonth.Month, daysInMonth)) _
                                    .Add(New TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0))
            End If

            Return nextDate
        Catch ex As Exception
            Logger.WriteException("while computing the first sync date", ex, Logger.Severity.Errors, "", False)
        End Try

        Return startingAt.AddDays(1)
    End Function

    Public Function GetNextSyncDate(
            lastSyncDate As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetNextSyncDate

        Dim firstOfTheMonth As New Date(lastSyncDate.Year, lastSyncDate.Month, 1)
        Dim nextMonth As Date = firstOfTheMonth.AddMonths(1)
        Return GetFirstSyncDate(nextMonth, settings)
    End Function

#End Region
End Class
End Namespace
