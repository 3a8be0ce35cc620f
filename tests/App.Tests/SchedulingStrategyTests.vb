Public Class SchedulingStrategyTests

    Private Shared Function Settings(time As Date, Optional day As DayOfWeek = DayOfWeek.Sunday) As CoreSettings
        Return New CoreSettings() With {.ScheduleTime = time, .ScheduleDay = day}
    End Function

    <Fact>
    Public Sub WeeklyRunsOnTheNextScheduledWeekdayAndAWeekLaterWhenTodaysTimeHasPassed()
        Dim strategy As New WeeklyScheduleStrategy()
        Dim wednesdayNoon As New Date(2025, 1, 15, 12, 0, 0)

        Assert.Equal(New Date(2025, 1, 20, 9, 30, 0), strategy.GetFirstSyncDate(wednesdayNoon, Settings(#9:30:00 AM#, DayOfWeek.Monday)).Value)
        Assert.Equal(New Date(2025, 1, 17, 9, 30, 0), strategy.GetFirstSyncDate(wednesdayNoon, Settings(#9:30:00 AM#, DayOfWeek.Friday)).Value)
        Assert.Equal(New Date(2025, 1, 22, 9, 30, 0), strategy.GetFirstSyncDate(wednesdayNoon, Settings(#9:30:00 AM#, DayOfWeek.Wednesday)).Value)
    End Sub

    <Fact>
    Public Sub LastDayOfTheMonthMovesToTheNextMonthsLastDayOncePassed()
        Dim strategy As New LastDayOfTheMonthStrategy()

        Assert.Equal(New Date(2024, 2, 29, 8, 0, 0), strategy.GetFirstSyncDate(New Date(2024, 1, 31, 9, 0, 0), Settings(#8:00:00 AM#)).Value)
        Assert.Equal(New Date(2024, 3, 31, 8, 0, 0), strategy.GetNextSyncDate(New Date(2024, 2, 29, 8, 0, 0), Settings(#8:00:00 AM#)).Value)
    End Sub

    <Fact>
    Public Sub DailyJitterStaysWithinFiveMinutesAndNeverBuildsUp()
        Dim strategy As New DailyScheduleStragety()
        Dim first = strategy.GetFirstSyncDate(New Date(2025, 1, 15, 12, 0, 0), Settings(#6:00:00 AM#))
        Dim second = strategy.GetNextSyncDate(first.Value, Settings(#6:00:00 AM#))

        Assert.Equal(New Date(2025, 1, 17, 6, 0, 0), strategy.OriginalSyncDate.Value)
        Assert.InRange(first.Value, New Date(2025, 1, 16, 5, 55, 0), New Date(2025, 1, 16, 6, 5, 0))
        Assert.InRange(second.Value, New Date(2025, 1, 17, 5, 55, 0), New Date(2025, 1, 17, 6, 5, 0))
    End Sub

    <Fact>
    Public Sub DayOfTheNthWeekKeepsTheNextMonthsRunWhenTheOffsetCrossesIntoIt()
        Dim strategy As New DayOfTheNthWeekStrategy()
        Dim fourthFridayPlusThree As New CoreSettings() With {.ScheduleTime = #8:00:00 AM#, .ScheduleDay = DayOfWeek.Friday, .ScheduleRank = 3, .AddOffsetDay = True, .OffsetDay = 3}

        ' February 2025's fourth Friday is the 28th, so its run falls on 3 March; March's is on the 31st.
        Assert.Equal(New Date(2025, 3, 3, 8, 0, 0), strategy.GetFirstSyncDate(New Date(2025, 2, 10), fourthFridayPlusThree).Value)
        Assert.Equal(New Date(2025, 3, 31, 8, 0, 0), strategy.GetNextSyncDate(New Date(2025, 3, 3, 8, 0, 0), fourthFridayPlusThree).Value)
    End Sub
End Class
