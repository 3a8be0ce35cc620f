' Schedules a monthly sync at the configured time on day ScheduleDate, clamped to the last day of
' shorter months. When that date is not after the start, it moves a month ahead and restores the
' intended day if clamping shortened it. GetNextSyncDate starts this from the first of the
' following month.
Imports VellaRix

Namespace NorviNor
Public Class MonthlyScheduleStrategy
    Inherits SchedulingStrategy
    Implements ISchedulingStrategy

#Region "Implement ISchedulingStrategy"

    Public Function GetFirstSyncDate(
            startingAt As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetFirstSyncDate

        Try
            Dim daysInMonth As Integer = Date.DaysInMonth(startingAt.Year, startingAt.Month)
            Dim nextDate As Date?

            ' A ScheduleDate below 1 makes the Date constructor throw, which ends in the one-day
            ' fallback.
            If settings.ScheduleDate <= daysInMonth Then
                nextDate = New Date(startingAt.Year, startingAt.Month, settings.ScheduleDate, settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0)
            Else
                nextDate = New Date(startingAt.Year, startingAt.Month, daysInMonth, settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0)
            End If

            If nextDate.Value <= startingAt Then
                ' Check if we can have the same date next month too
                nextDate = CDate(nextDate).AddMonths(1)

                ' A day below ScheduleDate means one of the months clamped it. With ScheduleDate
                ' 31 and a start at noon on 28 February, the candidate is past, AddMonths gives 28
                ' March, and the day is reset to 31 March. From 31 January it gives 28 February,
                ' which stays because February is shorter.
                If nextDate.Value.Day < settings.ScheduleDate Then
                    ' Day not found next month
                    daysInMonth = Date.DaysInMonth(nextDate.Value.Year, nextDate.Value.Month)
                    If settings.ScheduleDate <= daysInMonth Then
                        nextDate = New Date(nextDate.Value.Year, nextDate.Value.Month, settings.ScheduleDate, nextDate.Value.Hour, nextDate.Value.Minute, 0)
                    Else
                        nextDate = New Date(nextDate.Value.Year, nextDate.Value.Month, daysInMonth, nextDate.Value.Hour, nextDate.Value.Minute, 0)
                    End If
                End If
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
