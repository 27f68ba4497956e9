Imports System.Threading.Tasks

''' <summary>Date keywords on each calendar, the business calendar's year and months, and next runs.</summary>
Public Class CalendarTests
    Inherits SharedFolderTest

    <Fact>
    Public Sub QuarterAndPeriodKeywordsLandInTheRightYearAndPeriod()
        ' Start of the current quarter: in August, (8 - 1) \ 3 = 2, times 3 plus 1 gives month 7,
        ' so the quarter starts on July 1.
        Dim quarter = DateSerial(Today.Year, ((Today.Month - 1) \ 3) * 3 + 1, 1)
        Dim nextYearQuarter = quarter.AddYears(1)
        ' PreviousQuarter Start is three months before the current quarter's start, so on a run in
        ' February the expected date is the previous year's October 1.
        Assert.Equal(quarter.AddMonths(-3), GetDateValueField("PreviousQuarter Start"))
        Assert.Equal(quarter.AddMonths(-3).AddYears(-1), GetDateValueField("PreviousQuarter Start LastYear"))
        ' The NextYear variants move the current quarter a year ahead before stepping back, so
        ' PreviousQuarter End NextYear is the day before next year's current quarter begins.
        Assert.Equal(nextYearQuarter.AddMonths(-3), GetDateValueField("PreviousQuarter Start NextYear"))
        Assert.Equal(nextYearQuarter.AddDays(-1), GetDateValueField("PreviousQuarter End NextYear"))

        Dim monthStart = DateSerial(Today.Year, Today.Month, 1)
        ' Builds a 4-4-5 week calendar whose first period for last and next year sits exactly one
        ' year either side of this year's, so each year's keywords can be checked against the same
        ' offsets.
        Dim periods = Function(yearStart As Date, first As Date) "<CalendarDoc><AccountingPeriod>4-4-5 Weeks</AccountingPeriod><FinancialYearStart>" &
            InternalDateFormat(yearStart) & "</FinancialYearStart><PeriodOneTY>" & InternalDateFormat(first) & "</PeriodOneTY><PeriodOneLY>" &
            InternalDateFormat(first.AddYears(-1)) & "</PeriodOneLY><PeriodOneNY>" & InternalDateFormat(first.AddYears(1)) & "</PeriodOneNY></CalendarDoc>"
        ' Period one begins 34 days after the first of this month, which is later than any day of
        ' this month, so Today falls before it; from a March 1 month start, period one is April 4
        ' and NextMonth End is expected 28 days on, May 2.
        Dim periodOne = monthStart.AddDays(34)
        WriteFile("businesscalendar.xml", periods(monthStart, periodOne))
        Assert.Equal(periodOne.AddDays(28), GetDateValueField("NextMonth End"))
        Assert.Equal(periodOne.AddYears(-1).AddDays(28), GetDateValueField("NextMonth End LastYear"))
        Assert.Equal(periodOne.AddYears(1).AddDays(28), GetDateValueField("NextMonth End NextYear"))
        ' In this layout period one began about six months ago, so Today lies further into the
        ' year; only the equal distance from period one in this year and next year is checked.
        periodOne = monthStart.AddMonths(-6).AddDays(27)
        WriteFile("businesscalendar.xml", periods(monthStart.AddMonths(-6), periodOne))
        Assert.Equal((GetDateValueField("NextMonth End") - periodOne).Days, (GetDateValueField("NextMonth End NextYear") - periodOne.AddYears(1)).Days)

        ' A business-day month start of 2; the LastYear and NextYear variants must be exactly one
        ' calendar year from this year's Month Start.
        WriteFile("businesscalendar.xml", "<CalendarDoc><MonthStart>2</MonthStart><MonthStartOption>Business Days</MonthStartOption></CalendarDoc>")
        Assert.Equal(GetDateValueField("Month Start").AddYears(-1), GetDateValueField("Month Start LastYear"))
        Assert.Equal(GetDateValueField("Month Start").AddYears(1), GetDateValueField("Month Start NextYear"))
    End Sub

    <Fact>
    Public Sub BusinessCalendarFindsItsYearHolidaysAndBusinessDayMonths()
        Directory.CreateDirectory(Folder & "List")
        WriteFile("List\holidays.txt", "2026/12/25")
        Dim calendar As clsBusinessCalendar = Nothing
        ' Both stored years start three years back, five days before and five days after today's
        ' date; ParseFields must roll either one forward to the year that holds Today, for example
        ' Today plus five days one year ago in the second case.
        For Each stored In {Today.AddDays(-5).AddYears(-3), Today.AddDays(5).AddYears(-3)}
            calendar = New clsBusinessCalendar
            calendar.LoadDoc(WriteFile("businesscalendar.xml", "<CalendarDoc><FinancialYearStart>" & InternalDateFormat(stored) & "</FinancialYearStart>" &
                                       "<HolidayListFile>holidays.txt</HolidayListFile></CalendarDoc>"), "BusinessCalendarDoc")
            calendar.ParseFields()
            Assert.True(calendar.YearStart <= Today And calendar.YearStart.AddYears(1) > Today, stored.ToString)
        Next
        ' Holidays are loaded from the last calendar parsed in the loop, which names the list file
        ' only by its file name under the List folder.
        calendar.LoadHolidays()
        Assert.True(calendar.IsHoliday(New Date(2026, 12, 25)))

        ' With these settings, the month holding July 2, 2026 started on June 4 and ends on July
        ' 5, the day before the July month begins on July 6.
        calendar.MonthStart = 2
        calendar.MonthStartOption = "Business Days"
        Assert.Equal(New Date(2026, 6, 4), calendar.ThisMonthStart(New Date(2026, 7, 2)))
        Assert.Equal(New Date(2026, 7, 6), calendar.ThisMonthStart(New Date(2026, 7, 10)))
        Assert.Equal(New Date(2026, 7, 5), calendar.ThisMonthEnd(New Date(2026, 7, 2)))
    End Sub

    <Fact>
    Public Sub WorkingDayStepsOverAHolidayAndTheWeekendAfterIt()
        ' April 3, 2026 is a Friday and April 6 the Monday after; with both as holidays, the
        ' expected working day is Tuesday, April 7.
        Assert.Equal(New Date(2026, 4, 7), WorkingDay(2026, 4, 3, True, {New Date(2026, 4, 3), New Date(2026, 4, 6)}))
    End Sub

    <Fact>
    Public Sub CustomCalendarPassesOverADayNameAloneAndReleasesTheFile()
        ' The lines are a day name alone, a day name with an hour, and a full date with a time;
        ' the expected next run is the dated line.
        Dim file = WriteFile("custom.txt", "friday" & vbCrLf & "monday 09" & vbCrLf & "2027/03/01 08:00")
        Dim nextRun As New clsReportNextRun With {.ReportFrequency = "Custom Calendar", .CustomCalendarFile = file}
        Assert.Equal(New Date(2027, 3, 1, 8, 0, 0), nextRun.CalcReportNewRunTime(Now, ""))
        ' Opening with FileShare.None throws if the calculation still holds the calendar file
        ' open, so this line checks the file was released.
        IO.File.Open(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub LastWorkingDayMovedBackToFridayGoesOnToTheNextMonth()
        ' February 28, 2027 is a Sunday, so the month's last working day is Friday, February 26; a
        ' run on it must yield Wednesday, March 31 at the same hour.
        Dim nextRun As New clsReportNextRun With {.ReportFrequency = "Last Working Day of Month", .FreqTimes = 1}
        ' Running the calculation on a task lets Wait give up after five seconds, so a calculation
        ' that never finishes fails the test instead of hanging it.
        Dim calc = Task.Run(Function() nextRun.CalcReportNewRunTime(New Date(2027, 2, 26, 8, 0, 0), ""))
        Assert.True(calc.Wait(5000))
        Assert.Equal(New Date(2027, 3, 31, 8, 0, 0), calc.Result)
    End Sub
End Class
