' Turns a date keyword expression into a concrete date for today's position in the calendar. A
' string that already parses as a date is returned as is. Otherwise a business calendar is loaded
' from businesscalendar.xml in SharedFolder(). The keyword part from GetDateField picks a case,
' and the integer from GetDateAdj is added to the result as a number of days. Calendar-month
' keywords follow the calendar's AccountingPeriod and MonthStart settings; non-"Full Month"
' periods are found by walking forward from the day after PeriodOne in fixed day steps. Quarter,
' calendar-year and running-quarter keywords depend only on today's date, and an unrecognised
' keyword yields DateSerial(1900, 1, 1).
Namespace AlraTro
Partial Public Class AlraTroShared


#Region "Methods"
    ''' <summary>
    ''' Returns a Date in every path. A parseable date string comes back unchanged and never reaches
    ''' the calendar file. Any other input is resolved against Today and the loaded calendar, so the
    ''' same keyword gives different results on different days. An unmatched keyword returns the
    ''' 1900 fallback with no day adjustment applied, which callers can test for.
    ''' </summary>
    Public Shared Function GetDateValueField(ByVal DateField As String) As Date
        'converts a SQL DateAdd expression to a DateTime value

        ' First do some error handling. We should essentially get valid parameters. But what happens if the param is already
        ' formatted to a date, or is entered as an incorrect string?

        Dim oDate As Date
        ' Day adjustment from GetDateAdj, added with AddDays in every matched case. Most "end"
        ' cases fold their minus-one step into it as AddDays(iDateValue - 1), so a zero adjustment
        ' gives the last day of the span, not the first day of the next one.
        Dim iDateValue As Integer
        Dim FirstPeriodDate As Date
        ' A new calendar object is built on every call that gets past the IsDate check. The method
        ' itself caches nothing, so each keyword lookup reads the XML file again.
        Dim ocalendar As New clsBusinessCalendar
        ' Quarter index for the calendar-quarter cases: (Month - 1) \ 3 gives 0 for months 1-3 and
        ' 3 for months 10-12. Some "end" cases add one to it before building the month.
        Dim iOffset As Integer
        Dim dFirstDay As Date
        ' Scratch date that many cases reuse with different meanings. In the period walks it
        ' always holds the start of the next period still to be tested.
        Dim dSerial As Date
        Dim dThisMonth As Date
        Dim dFirstDayMonth As Date
        ' The literal-date shortcut runs before the calendar is loaded. Input such as a plain date
        ' string never touches the XML file or GetDateField.
        If IsDate(DateField) Then
            oDate = CDate(DateField)
            Return oDate
        End If

        ' LoadDoc must run before ParseFields, and both must run before any calendar property is
        ' read below. The week-start step and every period case read values on ocalendar.
        ocalendar.LoadDoc(SharedFolder() + "businesscalendar.xml", "BusinessCalendarDoc")
        ocalendar.ParseFields()
        Dim iThisDay As Integer
        ' Weekday uses its default first day, so Sunday is 1 and Saturday is 7. WeekStart + 1 is
        ' compared on that 1-based scale.
        iThisDay = Weekday(Today)
        ' Steps back or forward to the week's first day. With WeekStart 1 on a Wednesday (Weekday
        ' 4), the offset is 1 + 1 - 4 = -2, so dStart is the Monday two days back. On a Sunday
        ' (Weekday 1) the offset is +1, which lands in the future and is pulled back by the next
        ' check.
        Dim dStart As Date = Today.AddDays(ocalendar.WeekStart + 1 - iThisDay)
        ' Keeps dStart on or before Today, so "week start" never points at the coming week. From
        ' the Sunday example, tomorrow minus 7 days becomes the Monday six days back.
        If dStart > Today Then
            dStart = dStart.AddDays(-7)
        End If
        iDateValue = GetDateAdj(DateField)
        ' The keyword is lower-cased before matching, and the Case labels are lower-case with
        ' single spaces, so a new label must follow that form exactly. The bare form and its
        ' "thisyear" form share one label and give the same date.
        Select Case GetDateField(DateField).ToLower
            Case "today", "today thisyear"
                oDate = Today.AddDays(iDateValue)
            Case "today lastyear"
                ' AddYears moves a 29 February to 28 February when the target year has no leap
                ' day. The adjustment is applied after the year shift.
                oDate = Today.AddYears(-1).AddDays(iDateValue)
            Case "today nextyear"
                oDate = Today.AddYears(1).AddDays(iDateValue)
            Case "week start", "week start thisyear"
                oDate = dStart.AddDays(iDateValue)
            Case "week start lastyear"
                oDate = dStart.AddYears(-1).AddDays(iDateValue)
            Case "week start nextyear"
                oDate = dStart.AddYears(1).AddDays(iDateValue)
            Case "week end", "week end thisyear"
                ' Week end is six days after dStart, so a week is seven days including both ends.
                ' The "lastyear" and "nextyear" forms shift that end date by a whole year, so it
                ' may fall on a different weekday.
                oDate = dStart.AddDays(6).AddDays(iDateValue)
            Case "week end lastyear"
                oDate = dStart.AddDays(6).AddYears(-1).AddDays(iDateValue)
            Case "week end nextyear"
                oDate = dStart.AddDays(6).AddYears(1).AddDays(iDateValue)
            Case "month start", "month start thisyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dSerial = DateSerial(Today.Year, Today.Month, 1)
                    dThisMonth = dSerial
                    ' A MonthStart of 0 selects plain calendar months starting on day 1. Any other
                    ' value defers to ThisMonthStart on the calendar object to find where the
                    ' current business month begins.
                    If ocalendar.MonthStart = 0 Then
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of month
                        dFirstDayMonth = ocalendar.ThisMonthStart(Today)
                        oDate = dFirstDayMonth.AddDays(iDateValue)
                    End If

                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        ' iPeriodCount tracks the position inside a 4-4-5 cycle. Starting at 2,
                        ' the passes step by 28, 35, 28, 28, 35 days and so on when
                        ' AccountingPeriod is "4-4-5 Weeks". Any other non-"Full Month" value
                        ' always steps 28 days.
                        Dim iPeriodCount = 2

                        ' On or before PeriodOne, Today is still in the first period. This branch
                        ' takes YearStart as the start of the period that ends at PeriodOne, and
                        ' the "month end" case below returns PeriodOne for the same test.
                        If Today <= ocalendar.PeriodOne Then
                            'last year
                            dFirstDay = ocalendar.YearStart
                            oDate = dFirstDay.AddDays(iDateValue)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOne
                            ' The walk starts on the day after PeriodOne, which the loop treats as
                            ' the start of period two.
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            ' Each pass records the period start in dPeriodStart and moves dSerial to
                            ' the next period start. The loop ends with dPeriodStart at the start of
                            ' the period holding Today and dSerial at the first period start after
                            ' Today.
                            Do While dSerial <= Today
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                ' The count is bumped before this test. The first pass (count 3)
                                ' steps 28 days, the second (count 4, reset to 1) steps 35, and
                                ' the next two step 28. This places the 35-day period every third
                                ' period after period one.
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            ' Worked case: call PeriodOne day 0 and Today day 40. The first pass
                            ' sets dPeriodStart to 1 and dSerial to 29. The second sets
                            ' dPeriodStart to 29 and dSerial to 64 (35 days in 4-4-5). Since 64 >
                            ' 40, the result is day 29 plus the adjustment.
                            oDate = dPeriodStart
                            oDate = oDate.AddDays(iDateValue)

                        End If
                    Else
                        'period details


                    End If

                End If
            ' In non-"Full Month" mode this form walks this year's periods against Today and then
            ' shifts the found start back with AddYears(-1). It does not walk PeriodOneLY.
            Case "month start lastyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dSerial = DateSerial(Today.Year, Today.Month, 1)
                    If ocalendar.MonthStart = 0 Then
                        ' First of the current calendar month a year ago. No leap-day clamping is
                        ' involved because the day is always 1.
                        dThisMonth = dSerial.AddYears(-1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of month
                        dSerial = ocalendar.ThisMonthStart(Today)
                        ' The business month start is found for the current year first and then
                        ' moved back a year with AddYears. It is not recomputed from a date a year
                        ' ago.
                        dFirstDayMonth = dSerial.AddYears(-1)
                        oDate = dFirstDayMonth.AddDays(iDateValue)
                    End If
                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        Dim iPeriodCount = 2

                        If Today <= ocalendar.PeriodOne Then
                            'last year
                            dSerial = ocalendar.YearStart
                            dFirstDay = dSerial
                            ' Still in period one: YearStart moved back a year, then the
                            ' adjustment is applied.
                            oDate = dFirstDay.AddYears(-1).AddDays(iDateValue)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOne
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            Do While dSerial <= Today
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            oDate = dPeriodStart
                            ' The period start found for this year is moved back a year. Any 29
                            ' February start clamps to 28 February through AddYears.
                            oDate = oDate.AddYears(-1).AddDays(iDateValue)

                        End If
                    Else
                        'period details


                    End If

                End If

            ' Mirrors the "lastyear" form with AddYears(1). The non-"Full Month" walk is still
            ' against this year's PeriodOne and Today, and only the result is shifted forward.
            Case "month start nextyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dSerial = DateSerial(Today.Year, Today.Month, 1)
                    If ocalendar.MonthStart = 0 Then
                        dThisMonth = dSerial.AddYears(1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of month
                        dSerial = ocalendar.ThisMonthStart(Today)
                        dFirstDayMonth = dSerial.AddYears(1)
                        oDate = dFirstDayMonth.AddDays(iDateValue)
                    End If
                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        Dim iPeriodCount = 2

                        If Today <= ocalendar.PeriodOne Then
                            'last year
                            dSerial = ocalendar.YearStart
                            dFirstDay = dSerial
                            oDate = dFirstDay.AddYears(1).AddDays(iDateValue)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOne
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            Do While dSerial <= Today
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            oDate = dPeriodStart
                            ' Same walk as "month start", with the found period start moved
                            ' forward one year before the adjustment.
                            oDate = oDate.AddYears(1).AddDays(iDateValue)

                        End If
                    Else
                        'period details


                    End If

                End If

            Case "month end", "month end thisyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    ' First day of the month after Today's month. Subtracting one day next gives
                    ' the last day of the current month, whatever its length; for a month of 28 or
                    ' 29 days this lands on the correct last day.
                    dSerial = DateSerial(Today.Year, Today.Month, 1)
                    dSerial = dSerial.AddMonths(1)
                    If ocalendar.MonthStart = 0 Then
                        dThisMonth = dSerial.AddDays(-1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of month
                        dFirstDayMonth = ocalendar.ThisMonthEnd(Today)
                        oDate = dFirstDayMonth.AddDays(iDateValue)
                    End If
                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then
                        Dim iPeriodCount = 2

                        If Today <= ocalendar.PeriodOne Then
                            'last year
                            dFirstDay = ocalendar.PeriodOne
                            ' In period one the end is PeriodOne itself, matching the YearStart
                            ' result that "month start" gives on the same day.
                            oDate = dFirstDay.AddDays(iDateValue)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOne
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            Do While dSerial <= Today
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            ' dSerial has stopped at the first period start after Today, so the
                            ' day before it ends the current period. In the day-40 example,
                            ' dSerial is 64 and a zero adjustment gives day 63.
                            oDate = dSerial.AddDays(iDateValue - 1)
                        End If
                    Else
                        'period details


                    End If

                End If
            Case "month end lastyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    ' First of Today's month, one year earlier than Today only after the AddYears
                    ' below. The three steps produce the last day of the current month before any
                    ' year shift.
                    dSerial = DateSerial(Today.Year, Today.Month, 1) 'find today's month
                    dSerial = dSerial.AddMonths(1)        'add one more month
                    dSerial = dSerial.AddDays(-1) 'this is a full month of today's selection
                    If ocalendar.MonthStart = 0 Then
                        ' Shifting a month-end date by a year keeps the day number, clamped by
                        ' AddYears. The last day of a 29-day February becomes 28 February.
                        dThisMonth = dSerial.AddYears(-1)        'give us the matching day last year
                        oDate = dThisMonth.AddDays(iDateValue)    'add our final one to it and return
                    Else
                        'find this months end day
                        dFirstDayMonth = ocalendar.ThisMonthEnd(Today)
                        dThisMonth = dFirstDayMonth.AddYears(-1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    End If
                Else

                    If ocalendar.AccountingPeriod <> "Full Month" Then
                        Dim iPeriodCount = 2

                        ' The guard compares Today with this year's PeriodOne, while the walk
                        ' below uses PeriodOneLY and Today.AddYears(-1).
                        If Today <= ocalendar.PeriodOne Then
                            'last year
                            dFirstDay = ocalendar.PeriodOneLY
                            ' Returns last year's PeriodOne, the end of last year's first period,
                            ' plus the adjustment.
                            oDate = dFirstDay.AddDays(iDateValue)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOneLY
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            ' Walks last year's periods against the same day a year ago. dSerial
                            ' stops at the first of last year's period starts after that day.
                            Do While dSerial <= Today.AddYears(-1)
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            ' The day before that period start ends last year's matching period.
                            ' With the same day-0/day-40 layout a year back, the result is day 63
                            ' of last year's calendar.
                            oDate = dSerial.AddDays(iDateValue - 1)
                        End If
                    Else

                        'period details


                    End If

                End If
            ' Mirrors "month end lastyear" using PeriodOneNY and Today.AddYears(1), except that
            ' the first guard still tests this year's PeriodOne.
            Case "month end nextyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dSerial = DateSerial(Today.Year, Today.Month, 1)
                    dSerial = dSerial.AddMonths(1)
                    dSerial = dSerial.AddDays(-1)
                    If ocalendar.MonthStart = 0 Then
                        dThisMonth = dSerial.AddYears(1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'end of this month
                        dFirstDayMonth = ocalendar.ThisMonthEnd(Today)
                        dThisMonth = dFirstDayMonth.AddYears(1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    End If
                Else

                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        Dim iPeriodCount = 2

                        If Today <= ocalendar.PeriodOne Then
                            'last year
                            dFirstDay = ocalendar.PeriodOneNY
                            oDate = dFirstDay.AddDays(iDateValue)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOneNY
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            ' Walks next year's periods against the same day next year. The day
                            ' before the stopping point becomes the period end.
                            Do While dSerial <= Today.AddYears(1)
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            oDate = dSerial.AddDays(iDateValue - 1)
                        End If
                    Else

                        'period details

                    End If

                End If
            Case "previousmonth start", "previousmonth start thisyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    ' AddMonths clamps a day such as the 31st to the target month's length. Only
                    ' the year and month are used next, so the clamped day does not matter.
                    dSerial = Today.AddMonths(-1)
                    If ocalendar.MonthStart = 0 Then
                        dThisMonth = DateSerial(dSerial.Year, dSerial.Month, 1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of month
                        dFirstDayMonth = ocalendar.ThisMonthStart(Today).AddMonths(-1)
                        oDate = dFirstDayMonth.AddDays(iDateValue)
                    End If
                Else

                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        Dim iPeriodCount = 2

                        If Today <= ocalendar.PeriodOne Then
                            'last year
                            If ocalendar.AccountingPeriod = "4 Weeks" Then
                                dFirstDay = ocalendar.PeriodOneLY
                                oDate = dFirstDay.AddDays(iDateValue + 309)
                            Else
                                dFirstDay = ocalendar.PeriodOneLY
                                oDate = dFirstDay.AddDays(iDateValue + 301)
                            End If
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOne
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim sPrevious As Date
                            ' sPrevious and dPerEnd form a trailing pair. Each pass pushes dPerEnd
                            ' into sPrevious and records the newly reached period start in
                            ' dPerEnd, so sPrevious ends one period behind the period holding
                            ' Today.
                            Dim dPerEnd As Date = ocalendar.YearStart
                            sPrevious = ocalendar.YearStart
                            Do While dSerial <= Today
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                sPrevious = dPerEnd
                                dPerEnd = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            ' Day-40 example: the first pass gives sPrevious = YearStart and
                            ' dPerEnd = 1; the second gives sPrevious = 1 and dPerEnd = 29. The
                            ' result is day 1, the period-two start. For Today on day 10, only the
                            ' first pass runs and YearStart is returned.
                            oDate = sPrevious.AddDays(iDateValue)

                        End If
                    Else
                        'period details


                    End If

                End If
            Case "previousmonth start lastyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dFirstDayMonth = Today
                    ' Today minus one month and one year. Only the year and month survive the
                    ' DateSerial below, so clamping of the day is harmless.
                    dSerial = dFirstDayMonth.AddMonths(-1).AddYears(-1)
                    If ocalendar.MonthStart = 0 Then
                        dThisMonth = DateSerial(dSerial.Year, dSerial.Month, 1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of month
                        dFirstDayMonth = ocalendar.ThisMonthStart(Today)
                        dThisMonth = dFirstDayMonth.AddMonths(-1)
                        oDate = dThisMonth.AddYears(-1).AddDays(iDateValue)
                    End If
                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        Dim iPeriodCount = 2

                        ' Unlike "previousmonth start", this guard tests the date a year ago
                        ' against PeriodOneLY, so the whole computation stays in last year's
                        ' calendar.
                        If Today.AddYears(-1) <= ocalendar.PeriodOneLY Then
                            'last year
                            If ocalendar.AccountingPeriod = "4 Weeks" Then
                                dFirstDay = ocalendar.PeriodOneLY
                                oDate = dFirstDay.AddDays(iDateValue + 309)
                            Else
                                dFirstDay = ocalendar.PeriodOneLY
                                oDate = dFirstDay.AddDays(iDateValue + 301)
                            End If
                        Else
                            'start from period one
                            dSerial = ocalendar.PeriodOneLY
                            dSerial = dSerial.AddDays(1)
                            Dim sPrevious As Date
                            ' Seeds the trailing pair with last year's YearStart. If the date a
                            ' year ago sits in period two, that value is returned as the previous
                            ' period start.
                            sPrevious = ocalendar.YearStart.AddYears(-1)
                            Dim dPerEnd As Date
                            dPerEnd = ocalendar.YearStart.AddYears(-1)
                            Do While dSerial <= Today.AddYears(-1)
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                sPrevious = dPerEnd
                                dPerEnd = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            oDate = sPrevious.AddDays(iDateValue)

                        End If
                    Else
                        'period details


                    End If

                End If
            Case "previousmonth start nextyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dFirstDayMonth = Today
                    dSerial = dFirstDayMonth.AddMonths(-1).AddYears(1)
                    If ocalendar.MonthStart = 0 Then
                        dThisMonth = DateSerial(dSerial.Year, dSerial.Month, 1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of month
                        dFirstDayMonth = ocalendar.ThisMonthStart(Today)
                        dThisMonth = dFirstDayMonth.AddMonths(-1)
                        oDate = dThisMonth.AddYears(1).AddDays(iDateValue)
                    End If
                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        Dim iPeriodCount = 2

                        ' Mirrors the "lastyear" form against next year's calendar:
                        ' Today.AddYears(1) is compared with PeriodOneNY, and the walk is seeded
                        ' with YearStart moved forward a year.
                        If Today.AddYears(1) <= ocalendar.PeriodOneNY Then
                            'last year
                            If ocalendar.AccountingPeriod = "4 Weeks" Then
                                dFirstDay = ocalendar.PeriodOneNY
                                oDate = dFirstDay.AddDays(iDateValue + 309)
                            Else
                                dFirstDay = ocalendar.PeriodOneNY
                                oDate = dFirstDay.AddDays(iDateValue + 301)
                            End If
                        Else
                            'start from period one
                            dSerial = ocalendar.PeriodOneNY
                            dSerial = dSerial.AddDays(1)
                            Dim sPrevious As Date
                            sPrevious = ocalendar.YearStart.AddYears(1)
                            Dim dPerEnd As Date
                            dPerEnd = ocalendar.YearStart.AddYears(1)
                            Do While dSerial <= Today.AddYears(1)
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                sPrevious = dPerEnd
                                dPerEnd = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            oDate = sPrevious.AddDays(iDateValue)

                        End If
                    Else
                        'period details


                    End If

                End If
            Case "previousmonth end", "previousmonth end thisyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dFirstDayMonth = DateSerial(Today.Year, Today.Month, 1)
                    ' DateTime.Now.Day is compared with MonthStart. With MonthStart 0 the first
                    ' branch is always taken, since any day is at least 1. With MonthStart 15 on
                    ' day 10, the else branch runs and returns the last day of the month before
                    ' the previous one.
                    If DateTime.Now.Day >= ocalendar.MonthStart Then
                        ' The first of this month minus one day gives the last day of the previous
                        ' calendar month. The minus one is folded into the adjustment.
                        oDate = dFirstDayMonth.AddDays(iDateValue - 1)
                    Else
                        dFirstDayMonth = dFirstDayMonth.AddMonths(-1)

                        ' Rebuilds day 1 of the earlier month, which is already day 1, then
                        ' subtracts one day to reach the end of the month before it.
                        dSerial = DateSerial(dFirstDayMonth.Year, dFirstDayMonth.Month, 1)
                        oDate = dSerial.AddDays(iDateValue - 1)
                    End If

                Else

                    If ocalendar.AccountingPeriod <> "Full Month" Then
                        Dim iPeriodCount = 2

                        ' In period one, the previous period ends on the day before YearStart.
                        If (Today) <= ocalendar.PeriodOne Then
                            'last year
                            oDate = ocalendar.YearStart.AddDays(iDateValue - 1)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOne
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dThisDate As Date = dSerial
                            Do While dSerial <= Today
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dThisDate = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            ' dThisDate holds the start of the period containing Today, so one day
                            ' before it is the last day of the previous period. In the day-40
                            ' example, that is day 28.
                            oDate = dThisDate.AddDays(iDateValue - 1)


                        End If
                    Else
                        'period details


                    End If

                End If
            Case "previousmonth end lastyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    ' First of Today's month one year back. The same MonthStart test as the
                    ' "thisyear" form then picks last year's previous month end or the one before
                    ' it.
                    dFirstDayMonth = DateSerial(Today.Year - 1, Today.Month, 1)
                    If DateTime.Now.Day >= ocalendar.MonthStart Then
                        oDate = dFirstDayMonth.AddDays(iDateValue - 1)
                    Else
                        dFirstDayMonth = dFirstDayMonth.AddMonths(-1)

                        dSerial = DateSerial(dFirstDayMonth.Year, dFirstDayMonth.Month, 1)
                        oDate = dSerial.AddDays(iDateValue - 1)
                    End If

                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        Dim iPeriodCount = 2

                        ' Stays inside last year's calendar: the date a year ago is compared with
                        ' PeriodOneLY, and the early case returns the day before last year's
                        ' YearStart.
                        If Today.AddYears(-1) <= ocalendar.PeriodOneLY Then
                            'last year
                            dFirstDay = ocalendar.YearStart.AddYears(-1)
                            oDate = dFirstDay.AddDays(iDateValue - 1)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOneLY
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            Do While dSerial <= Today.AddYears(-1)
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            ' Day before last year's period start that contains the same day a
                            ' year ago, which is the end of the period before it.
                            oDate = dPeriodStart.AddDays(iDateValue - 1)

                        End If
                    Else
                        'period details

                    End If


                End If
            Case "previousmonth end nextyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    ' Same as the "lastyear" form one year ahead. The MonthStart test still reads
                    ' today's DateTime.Now.Day, not a date next year.
                    dFirstDayMonth = DateSerial(Today.Year + 1, Today.Month, 1)
                    If DateTime.Now.Day >= ocalendar.MonthStart Then
                        oDate = dFirstDayMonth.AddDays(iDateValue - 1)
                    Else
                        dFirstDayMonth = dFirstDayMonth.AddMonths(-1)

                        dSerial = DateSerial(dFirstDayMonth.Year, dFirstDayMonth.Month, 1)
                        oDate = dSerial.AddDays(iDateValue - 1)
                    End If

                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then
                        Dim iPeriodCount = 2

                        If Today.AddYears(1) <= ocalendar.PeriodOneNY Then
                            'last year
                            dFirstDay = ocalendar.YearStart.AddYears(1)
                            oDate = dFirstDay.AddDays(iDateValue - 1)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOneNY
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            Do While dSerial <= Today.AddYears(1)
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            oDate = dPeriodStart.AddDays(iDateValue - 1)

                        End If
                    Else
                        'period details


                    End If

                End If
            Case "nextmonth start", "nextmonth start thisyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    ' AddMonths may clamp the day number, but only year and month are kept by
                    ' DateSerial, giving day 1 of next month.
                    dSerial = Today.AddMonths(1)
                    If ocalendar.MonthStart = 0 Then
                        dThisMonth = DateSerial(dSerial.Year, dSerial.Month, 1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of month
                        dFirstDayMonth = ocalendar.ThisMonthStart(Today).AddMonths(1)
                        oDate = dFirstDayMonth.AddDays(iDateValue)
                    End If
                Else

                    'start from period two
                    Dim iPeriodCount As Integer = 2
                    ' No period-one guard is needed here. If Today is before the day after
                    ' PeriodOne the loop does not run, and the result is that day, the start of
                    ' period two.
                    FirstPeriodDate = ocalendar.PeriodOne
                    dSerial = FirstPeriodDate.AddDays(1)
                    Do While dSerial <= Today
                        'increment the offset and initiate the loop again
                        iPeriodCount = iPeriodCount + 1
                        If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                            iPeriodCount = 1
                            dSerial = dSerial.AddDays(35)
                        Else
                            dSerial = dSerial.AddDays(28)
                        End If
                    Loop
                    ' dSerial is the first period start after Today, which is the start of the
                    ' next period. In the day-40 example, that is day 64.
                    oDate = dSerial.AddDays(iDateValue)

                End If
            Case "nextmonth start lastyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    'let's get first day of next month
                    dSerial = Today.AddMonths(1)
                    If ocalendar.MonthStart = 0 Then
                        ' DateSerial with dSerial.Year - 1 gives day 1 of next month in the
                        ' previous year. When next month is January, dSerial is already in the
                        ' next year, so the result is January of this year.
                        dThisMonth = DateSerial(dSerial.Year - 1, dSerial.Month, 1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of next month
                        dFirstDayMonth = ocalendar.ThisMonthStart(Today)
                        dThisMonth = dFirstDayMonth.AddMonths(1)
                        'now find the month one year ago
                        oDate = dThisMonth.AddYears(-1).AddDays(iDateValue)
                    End If
                Else
                    'start from period two

                    'second period begins day after 1st period
                    Dim iPeriodCount As Integer = 2
                    dSerial = ocalendar.PeriodOneLY
                    dSerial = dSerial.AddDays(1)
                    ' Walks last year's periods up to the same day a year ago. The stopping
                    ' dSerial is last year's next-period start.
                    Do While dSerial <= Today.AddYears(-1)
                        'increment the offset and initiate the loop again
                        iPeriodCount = iPeriodCount + 1
                        If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                            iPeriodCount = 1
                            dSerial = dSerial.AddDays(35)
                        Else
                            dSerial = dSerial.AddDays(28)
                        End If
                    Loop
                    oDate = dSerial.AddDays(iDateValue)

                End If
            Case "nextmonth start nextyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dSerial = Today.AddMonths(1)
                    If ocalendar.MonthStart = 0 Then
                        ' Day 1 of next month one year ahead. As with the "lastyear" form, a
                        ' December Today gives January two years on because dSerial has already
                        ' crossed the year.
                        dThisMonth = DateSerial(dSerial.Year + 1, dSerial.Month, 1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    Else
                        'first day of month
                        dFirstDayMonth = ocalendar.ThisMonthStart(Today)
                        dThisMonth = dFirstDayMonth.AddMonths(1)
                        oDate = dThisMonth.AddYears(1).AddDays(iDateValue)
                    End If
                Else
                    'start from period two
                    'second period begins day after 1st period
                    Dim iPeriodCount As Integer = 2
                    dSerial = ocalendar.PeriodOneNY
                    dSerial = dSerial.AddDays(1)
                    ' Walks next year's periods against the same day next year, with the same
                    ' 28/35-day stepping as the other walks.
                    Do While dSerial <= Today.AddYears(1)
                        'increment the offset and initiate the loop again
                        iPeriodCount = iPeriodCount + 1
                        If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                            iPeriodCount = 1
                            dSerial = dSerial.AddDays(35)
                        Else
                            dSerial = dSerial.AddDays(28)
                        End If
                    Loop
                    oDate = dSerial.AddDays(iDateValue)

                End If
            Case "nextmonth end", "nextmonth end thisyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dSerial = DateSerial(Today.Year, Today.Month, 1)
                    ' Two months after the first of this month, minus one day, is the last day of
                    ' next month. In month 11 this is the first of month 1 next year minus one,
                    ' the last day of month 12.
                    dSerial = dSerial.AddMonths(2)
                    If ocalendar.MonthStart = 0 Then
                        oDate = dSerial.AddDays(iDateValue - 1)
                    Else
                        'end of next month
                        dFirstDayMonth = ocalendar.ThisMonthEnd(Today)
                        dThisMonth = dFirstDayMonth.AddMonths(1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    End If
                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then
                        Dim iPeriodCount = 2

                        If Today <= ocalendar.PeriodOne Then
                            ' The next period is period two, four weeks from PeriodOne.
                            dFirstDay = ocalendar.PeriodOne
                            ' In period one the next period is taken as a single 28-day step after
                            ' PeriodOne. This holds for both 4-4-5 and plain four-week settings,
                            ' since period two is 28 days in both.
                            oDate = dFirstDay.AddDays(28 + iDateValue)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOne
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            ' This loop tests dPeriodStart, not dSerial, so it runs one more pass than
                            ' the other walks. It ends with dPeriodStart at the next period start and
                            ' dSerial at the start of the period after that.
                            Do While dPeriodStart <= Today
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            ' Day-40 example: the loop stops after the pass that sets dPeriodStart
                            ' to 64 and dSerial to 92. The result is day 91, the last day of the
                            ' next period.
                            oDate = dSerial.AddDays(iDateValue - 1)


                        End If
                    Else
                        'period details


                    End If


                End If
            Case "nextmonth end lastyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    dSerial = DateSerial(Today.Year - 1, Today.Month, 1)
                    ' Two months after the first of this month a year ago. Subtracting one day
                    ' gives the end of next month in the previous year.
                    dSerial = dSerial.AddMonths(2)
                    If ocalendar.MonthStart = 0 Then
                        oDate = dSerial.AddDays(iDateValue - 1)
                    Else
                        'end of next month
                        dFirstDayMonth = ocalendar.ThisMonthEnd(Today)
                        ' The business month end is moved back a year and then forward a month.
                        ' AddMonths keeps the day number, clamped to the target month's length.
                        dThisMonth = dFirstDayMonth.AddYears(-1)
                        dThisMonth = dThisMonth.AddMonths(1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    End If
                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        Dim iPeriodCount = 2

                        If Today.AddYears(-1) <= ocalendar.PeriodOneLY Then
                            'last year
                            dFirstDay = ocalendar.PeriodOneLY
                            ' Last year's PeriodOne plus 28 days, the end of last year's period
                            ' two, used while the date a year ago is still in period one.
                            oDate = dFirstDay.AddDays(28 + iDateValue)
                        Else
                            'start from period one
                            FirstPeriodDate = ocalendar.PeriodOneLY
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            ' Tests dPeriodStart as in "nextmonth end", so the walk goes one
                            ' period past the date a year ago before stopping.
                            Do While dPeriodStart <= Today.AddYears(-1)
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            oDate = dSerial.AddDays(iDateValue - 1)

                        End If
                    Else
                        'period details


                    End If

                End If
            Case "nextmonth end nextyear"
                'if not full month period then we need to do some different calcs here
                If ocalendar.AccountingPeriod = "Full Month" Then
                    ' Two months after the first of this month next year. Subtracting one day
                    ' gives the end of next month one year ahead.
                    dSerial = DateSerial(Today.Year + 1, Today.Month, 1)
                    dSerial = dSerial.AddMonths(2)
                    If ocalendar.MonthStart = 0 Then
                        oDate = dSerial.AddDays(iDateValue - 1)
                    Else
                        'end of next month
                        dFirstDayMonth = ocalendar.ThisMonthEnd(Today)
                        dThisMonth = dFirstDayMonth.AddYears(1)
                        dThisMonth = dThisMonth.AddMonths(1)
                        oDate = dThisMonth.AddDays(iDateValue)
                    End If
                Else
                    If ocalendar.AccountingPeriod <> "Full Month" Then

                        Dim iPeriodCount = 2

                        'check for period one next year
                        If Today.AddYears(1) <= ocalendar.PeriodOneNY Then
                            ' Next year's PeriodOne plus 28 days, the end of next year's period
                            ' two.
                            dFirstDay = ocalendar.PeriodOneNY
                            oDate = dFirstDay.AddDays(28 + iDateValue)
                        Else
                            'start from period one

                            FirstPeriodDate = ocalendar.PeriodOneNY
                            dSerial = FirstPeriodDate.AddDays(1)
                            Dim dPeriodStart As Date = dSerial
                            ' Like the other "nextmonth end" walks, this runs one extra pass. The
                            ' day before the final dSerial is the end of next year's following
                            ' period.
                            Do While dPeriodStart <= Today.AddYears(1)
                                'increment the offset and initiate the loop again
                                iPeriodCount = iPeriodCount + 1
                                dPeriodStart = dSerial
                                If iPeriodCount > 3 And ocalendar.AccountingPeriod = "4-4-5 Weeks" Then
                                    iPeriodCount = 1
                                    dSerial = dSerial.AddDays(35)
                                Else
                                    dSerial = dSerial.AddDays(28)
                                End If
                            Loop
                            oDate = dSerial.AddDays(iDateValue - 1)


                        End If
                    Else
                        'period details


                    End If

                End If
            Case "quarter start", "quarter start thisyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                ' Month 5 gives iOffset 1, so the month is 1 * 3 + 1 = 4, the first of April this
                ' year.
                oDate = DateSerial(Year(Today), iOffset * 3 + 1, 1).AddDays(iDateValue)

            Case "quarter end", "quarter end thisyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3 + 1  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                ' Adding one to the index points at the next quarter's first month, and one day
                ' before it ends the current quarter. In month 11, iOffset is 4 and DateSerial
                ' rolls month 13 over to January 1 of next year, so the result is December 31.
                oDate = DateSerial(Year(Today), iOffset * 3 + 1, 1).AddDays(-1).AddDays(iDateValue)

            Case "quarter start lastyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3
                oDate = DateSerial(Year(Today) - 1, iOffset * 3 + 1, 1).AddDays(iDateValue)
            Case "quarter end lastyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3 + 1  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                ' Same quarter end a year back, with the minus one folded into the adjustment.
                ' Month 11 gives DateSerial(year - 1, 13, 1), which rolls to January 1 of this
                ' year, so the result is December 31 of last year.
                oDate = DateSerial(Year(Today) - 1, iOffset * 3 + 1, 1).AddDays(iDateValue - 1)
            Case "quarter start nextyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3
                oDate = DateSerial(Year(Today) + 1, iOffset * 3 + 1, 1).AddDays(iDateValue)
            Case "quarter end nextyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3 + 1  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                oDate = DateSerial(Year(Today) + 1, iOffset * 3 + 1, 1).AddDays(iDateValue - 1)
            Case "previousquarter start", "previousquarter start thisyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                ' In the first quarter the previous quarter starts on October 1 of the previous
                ' year. Otherwise iOffset * 3 - 2 is the first month of the previous quarter:
                ' month 5 gives 1 * 3 - 2 = 1.
                If iOffset = 0 Then
                    oDate = DateSerial(Year(Today) - 1, 10, 1).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today), iOffset * 3 - 2, 1).AddDays(iDateValue)
                End If
            Case "previousquarter end", "previousquarter end thisyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3 '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 0 Then
                    oDate = DateSerial(Year(Today) - 1, 12, 31).AddDays(iDateValue)
                Else
                    ' The first day of the current quarter minus one ends the previous quarter.
                    ' Month 5 gives DateSerial(year, 4, 1) minus one day, March 31.
                    oDate = DateSerial(Year(Today), iOffset * 3 + 1, 1).AddDays(-1).AddDays(iDateValue)
                End If
            Case "previousquarter start lastyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 0 Then
                    ' Two years back: the previous quarter of the first quarter last year is
                    ' October of the year before.
                    oDate = DateSerial(Year(Today) - 2, 10, 1).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today) - 1, iOffset * 3 - 2, 1).AddDays(iDateValue)
                End If
            Case "previousquarter end lastyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3 '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 0 Then
                    oDate = DateSerial(Year(Today) - 2, 12, 31).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today) - 1, iOffset * 3 + 1, 1).AddDays(iDateValue - 1)
                End If

            Case "previousquarter start nextyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 0 Then
                    ' A year ahead of the previous quarter: in the first quarter that is October
                    ' of this year, not next year.
                    oDate = DateSerial(Year(Today), 10, 1).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today) + 1, iOffset * 3 - 2, 1).AddDays(iDateValue)
                End If
            Case "previousquarter end nextyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3 '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 0 Then
                    oDate = DateSerial(Year(Today), 12, 31).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today) + 1, iOffset * 3 + 1, 1).AddDays(iDateValue - 1)
                End If


            Case "nextquarter start", "nextquarter start thisyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                ' In the fourth quarter, the next quarter starts January 1 of next year. Otherwise
                ' (iOffset + 1) * 3 + 1 is its first month: month 5 gives 2 * 3 + 1 = 7.
                If iOffset = 3 Then
                    oDate = DateSerial(Year(Today) + 1, 1, 1).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today), (iOffset + 1) * 3 + 1, 1).AddDays(iDateValue)
                End If

            Case "nextquarter end", "nextquarter end thisyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 3 Then
                    oDate = DateSerial(Year(Today) + 1, 3, 31).AddDays(iDateValue)
                Else
                    ' (iOffset + 1) * 3 + 4 is the month after the next quarter ends, and one day
                    ' before it is that quarter's last day. Month 5 gives 10, so September 30.
                    ' Month 8 gives 13, which DateSerial rolls to January 1 of next year, so
                    ' December 31.
                    oDate = DateSerial(Year(Today), (iOffset + 1) * 3 + 4, 1).AddDays(-1).AddDays(iDateValue)
                End If

            Case "nextquarter start lastyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 3 Then
                    ' The next quarter shifted back a year: for the fourth quarter that is January
                    ' 1 of this year.
                    oDate = DateSerial(Year(Today), 1, 1).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today) - 1, (iOffset + 1) * 3 + 1, 1).AddDays(iDateValue)
                End If
            Case "nextquarter end lastyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 3 Then
                    oDate = DateSerial(Year(Today), 3, 31).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today) - 1, (iOffset + 1) * 3 + 4, 1).AddDays(-1).AddDays(iDateValue)
                End If


            Case "nextquarter start nextyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 3 Then
                    ' Fourth quarter: the next quarter shifted forward a year starts January 1 two
                    ' years ahead.
                    oDate = DateSerial(Year(Today) + 2, 1, 1).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today) + 1, (iOffset + 1) * 3 + 1, 1).AddDays(iDateValue)
                End If
            Case "nextquarter end nextyear"
                'try for a calendar quarter
                iOffset = (Month(Today) - 1) \ 3  '0=1,2,3; 1=4,5,6; 2=7,8,9; 3=10,11,12
                If iOffset = 3 Then
                    oDate = DateSerial(Year(Today) + 2, 3, 31).AddDays(iDateValue)
                Else
                    oDate = DateSerial(Year(Today) + 1, (iOffset + 1) * 3 + 4, 1).AddDays(-1).AddDays(iDateValue)
                End If

            Case "firstquarter start", "firstquarter start thisyear"
                ' The four named quarters are fixed calendar quarters of Today's year. They ignore
                ' the business calendar and the financial year start.
                oDate = DateSerial(Year(Today), 1, 1).AddDays(iDateValue)
            Case "firstquarter end", "firstquarter end thisyear"
                oDate = DateSerial(Year(Today), 3, 31).AddDays(iDateValue)
            Case "secondquarter start", "secondquarter start thisyear"
                oDate = DateSerial(Year(Today), 4, 1).AddDays(iDateValue)
            Case "secondquarter end", "secondquarter end thisyear"
                oDate = DateSerial(Year(Today), 6, 30).AddDays(iDateValue)
            Case "thirdquarter start", "thirdquarter start thisyear"
                oDate = DateSerial(Year(Today), 7, 1).AddDays(iDateValue)
            Case "thirdquarter end", "thirdquarter end thisyear"
                oDate = DateSerial(Year(Today), 9, 30).AddDays(iDateValue)
            Case "fourthquarter start", "fourthquarter start thisyear"
                oDate = DateSerial(Year(Today), 10, 1).AddDays(iDateValue)
            Case "fourthquarter end", "fourthquarter end thisyear"
                oDate = DateSerial(Year(Today), 12, 31).AddDays(iDateValue)

            Case "calendar year start", "year start", "calendar year start thisyear", "year start thisyear"
                oDate = DateSerial(Year(Today), 1, 1).AddDays(iDateValue)
            Case "calendar year end", "year end", "calendar year end thisyear", "year end thisyear"
                ' January 1 of next year minus one day, with the minus one folded into the
                ' adjustment, gives December 31 this year.
                oDate = DateSerial(Year(Today), 1, 1).AddYears(1).AddDays(iDateValue - 1)
            Case "calendar year start lastyear", "year start lastyear"
                oDate = DateSerial(Year(Today) - 1, 1, 1).AddDays(iDateValue)
            Case "calendar year end lastyear", "year end lastyear"
                ' January 1 of this year minus one day is December 31 of last year.
                oDate = DateSerial(Year(Today), 1, 1).AddDays(iDateValue - 1)
            Case "calendar year start nextyear", "year start nextyear"
                oDate = DateSerial(Year(Today) + 1, 1, 1).AddDays(iDateValue)
            Case "calendar year end nextyear", "year end nextyear"
                ' January 1 two years ahead minus one day is December 31 of next year.
                oDate = DateSerial(Year(Today) + 2, 1, 1).AddDays(iDateValue - 1)
            Case "financial year start", "financial year start thisyear"
                ' Financial years are anchored on the calendar's YearStart, which is used as a
                ' date as it stands. No comparison with Today is made to choose between years.
                dSerial = ocalendar.YearStart
                oDate = dSerial.AddDays(iDateValue)
            Case "financial year end", "financial year end thisyear"
                dSerial = ocalendar.YearStart
                dSerial = dSerial.AddYears(1)
                ' One year after YearStart, minus one day, ends the financial year that starts at
                ' YearStart.
                oDate = dSerial.AddDays(iDateValue - 1)
            Case "financial year start lastyear"
                dSerial = ocalendar.YearStart
                dSerial = dSerial.AddYears(-1)
                oDate = dSerial.AddDays(iDateValue)
            Case "financial year end lastyear"
                dSerial = ocalendar.YearStart
                ' The day before YearStart ends the previous financial year.
                oDate = dSerial.AddDays(iDateValue - 1)
            Case "financial year start nextyear"
                dSerial = ocalendar.YearStart
                dSerial = dSerial.AddYears(1)
                oDate = dSerial.AddDays(iDateValue)
            Case "financial year end nextyear"
                dSerial = ocalendar.YearStart
                ' Here the adjustment and the minus one are applied before the two-year shift,
                ' unlike the other financial cases. With a zero adjustment the result is the day
                ' before YearStart, moved two years on, which ends next year's financial year.
                dSerial = dSerial.AddDays(iDateValue - 1)
                oDate = dSerial.AddYears(2)

            Case "periodone end thisyear"
                ' Returns the calendar's PeriodOne date for the matching year directly, plus the
                ' adjustment. No walk is involved.
                oDate = ocalendar.PeriodOne.AddDays(iDateValue)
            Case "periodone end lastyear"
                oDate = ocalendar.PeriodOneLY.AddDays(iDateValue)
            Case "periodone end nextyear"
                oDate = ocalendar.PeriodOneNY.AddDays(iDateValue)
            Case "previousrunningqtr start"
                ' Running quarters are three-month windows anchored on the first of Today's month.
                ' The previous window starts three months before that day.
                dSerial = DateSerial(Today.Year, Today.Month, 1).AddMonths(-3)
                oDate = dSerial.AddDays(iDateValue)
            Case "previousrunningqtr end"
                dSerial = DateSerial(Today.Year, Today.Month, 1)
                ' The previous running quarter ends the day before the first of this month.
                oDate = dSerial.AddDays(iDateValue - 1)
            Case "currentrunningqtr start"
                dSerial = DateSerial(Today.Year, Today.Month, 1)
                oDate = dSerial.AddDays(iDateValue)
            Case "currentrunningqtr end"
                dSerial = DateSerial(Today.Year, Today.Month, 1)
                dSerial = DateSerial(Today.Year, Today.Month, 1).AddMonths(3)
                ' The current running quarter covers this month and the next two, so it ends the
                ' day before the first of the month three months on.
                oDate = dSerial.AddDays(iDateValue - 1)
            Case "nextrunningqtr start"
                dSerial = DateSerial(Today.Year, Today.Month, 1).AddMonths(3)
                oDate = dSerial.AddDays(iDateValue)
            Case "nextrunningqtr end"
                ' The next running quarter starts three months on and ends the day before six
                ' months on.
                dSerial = DateSerial(Today.Year, Today.Month, 1).AddMonths(6)
                oDate = dSerial.AddDays(iDateValue - 1)

            Case Else
                ' An unrecognised keyword falls through to this fixed 1900 date, with no
                ' adjustment. Callers can compare against it to detect an unmatched keyword.
                oDate = DateSerial(1900, 1, 1)
        End Select


        ' Every matched case sets oDate, so the returned value is either the computed date or the
        ' 1900 fallback.
        Return oDate
    End Function


#End Region

End Class
End Namespace
