Imports VellaRix

Namespace NorviNor
''' <summary>
''' Abstract base class for the schedling algothm implementations.
''' </summary>
Public MustInherit Class SchedulingStrategy


#Region "Enum WeekRank"

    ''' <summary>
    ''' An enumeration of Month WeekRanks.
    ''' </summary>
    Public Enum WeekRank
        ''' <summary>
        ''' Each value from 0 to 4 is multiplied by 7 days. FirstWeek adds nothing to the first
        ''' occurrence.
        ''' </summary>
        FirstWeek
        SecondWeek
        ThirdWeek
        FourthWeek
        FifthWeek
    End Enum

#End Region

#Region "Protected helpers"

    ''' <summary>
    ''' Get the next scheduled weekly date.
    ''' </summary>
    ''' <param name="firstDate">The initial date</param>
    ''' <param name="dayOfWeek">The scheduled date</param>
    ''' <returns>The next schedule week date</returns>
    Protected Friend Shared Function GetScheduleDayNextWeek(
            firstDate As Date,
            dayOfWeek As DayOfWeek
            ) As Date

        ' Index 0 is the Sunday on or before firstDate, not a Monday, so weeks run Sunday to
        ' Saturday.
        Dim thisWeekMonday As Date = GetWeekDates(firstDate)(0) 'First day of the week
        Dim nextMonDay As Date = thisWeekMonday.AddDays(7)
        Dim nextWeekDates = GetWeekDates(nextMonDay)
        ' The list starts on Sunday, so indexing by DayOfWeek picks that weekday and keeps the
        ' time of day. From a Wednesday, Monday gives the date five days later.
        Return nextWeekDates(dayOfWeek)
    End Function

    Private Shared Function GetWeekDates(day As Date) As List(Of Date)
        Dim dates As New List(Of Date)()

        Dim dayOfWeek As Integer = day.DayOfWeek
        Dim sunday = day.AddDays(-dayOfWeek)

        dates.Add(sunday)

        Dim weekDates = New Date() {
                sunday.AddDays(1),
                sunday.AddDays(2),
                sunday.AddDays(3),
                sunday.AddDays(4),
                sunday.AddDays(5),
                sunday.AddDays(6)
            }
        dates.AddRange(weekDates)

        Return dates
    End Function

    ''' <summary>
    ''' Get the next month DayOfTheWeek and nth week.
    ''' </summary>
    ''' <param name="nextDate"></param>
    ''' <param name="day"></param>
    ''' <param name="weekRank"></param>
    ''' <returns></returns>
    Protected Friend Function GetNthDayOfTheWeekForMonth(
            nextDate As Date,
            day As DayOfWeek,
            weekRank As WeekRank,
            time As Date
            ) As Date

        Dim nthDay As Date = Date.Now
        Dim year As Integer
        Dim month As Integer

        Try
            Dim startingDate As Date
            year = nextDate.Year
            month = nextDate.Month
            startingDate = New Date(year, month, 1, time.Hour, time.Minute, 0)

            ' This is the Sunday on or before the 1st, which may be in the previous month. If
            ' adding the weekday still leaves the previous month, a week is added. Example: when
            ' the 1st is a Wednesday, Monday gives the 6th.
            Dim firstSunday = startingDate.AddDays(-CInt(startingDate.DayOfWeek))
            nthDay = firstSunday.AddDays(day)

            If nthDay.Month <> month Then
                nthDay = nthDay.AddDays(7)
            End If

            ' FifthWeek can spill into the next month, so callers check the month.
            nthDay = nthDay.AddDays(CInt(weekRank) * 7)
        Catch ex As Exception
            Logger.Write($"StartingDate = {month}/{year} day = {day} of the {weekRank}", Logger.Severity.Errors)
        End Try

        Return nthDay
    End Function

    Public Shared Function RandomizeTime(currentHour As Date?) As Date?
        ' The seed is the current millisecond, so two calls in the same millisecond get the same
        ' offset. The offset runs from -300 to 299 seconds. currentHour must have a value.
        Dim minutes As TimeSpan = TimeSpan.FromSeconds(New Random(Date.Now.Millisecond).Next(-300, 300))
        Dim nextDateTime = currentHour.Value.Add(minutes)

        Return nextDateTime
    End Function

#End Region
End Class
End Namespace
