' Holds business-calendar settings that are read from and written to a "CalendarDoc" XML document,
' and computes business days, next run times and accounting month ranges from them. ParseFields
' fills the properties from the inherited xmlDoc, and SaveXMLFile writes them back under the same
' element names. GetNextBusDay and IsBusDay reload the holiday text file through LoadHolidays on
' each call, and IsHoliday matches dates against that cached text. GetNextBusMin and GetNextBusHr
' step past the current time, then move results on non-business days, or after closing time, to
' the next business day's opening time. ThisMonthStart and ThisMonthEnd derive accounting month
' bounds from MonthStart and MonthStartOption.
Imports System.IO
Imports System.Xml

Namespace AlraTro
Public Class clsBusinessCalendar
    Inherits clsSettingDoc

    Public Property BusinessToday As Date = Today
    ''' <summary>
    ''' Only "Monday-Friday", "" and "Monday-Saturday" exclude weekend days in IsBusDay and
    ''' GetNextBusDay; any other value makes every day of the week a working day, so only holidays
    ''' are skipped.
    ''' </summary>
    Public Property BusinessWeek As String = "Monday-Friday"
    Public Property AccountingPeriod As String = "Full Month"

    ''' <summary>
    ''' Opening and closing time used by GetNextBusMin and GetNextBusHr; they are stored in the XML
    ''' as one zero-padded "HH:mm" text per pair.
    ''' </summary>
    Public Property BusinessHourStart As Integer = 9
    Public Property BusinessMinStart As Integer = 0
    Public Property BusinessHourEnd As Integer = 17
    Public Property BusinessMinEnd As Integer = 0

    Public Property HolidayListFile As String = ""
    ''' <summary>
    ''' Raw text of the holiday file; IsHoliday splits it on CR LF and compares each line whole with
    ''' InternalDateFormat of the date, so each line must hold exactly that format.
    ''' </summary>
    Public Property HolidayList As String = ""

    Public Property WeekStart As Integer = 1 ' week start Monday
    Public Property MonthStart As Integer = 0 'Zero - calendar month
    Public Property MonthStartOption As String = "No Adjustment"

    ''' <summary>
    ''' Property initializers run in declaration order, so PeriodOne is built from the default
    ''' YearStart (1 January gives 31 January), and the LY and NY values sit one year either side;
    ''' later changes to YearStart do not update them.
    ''' </summary>
    Public Property YearStart As Date = DateSerial(Now.Year, 1, 1)
    Public Property PeriodOne As Date = YearStart.AddMonths(1).AddDays(-1)
    Public Property PeriodOneLY As Date = PeriodOne.AddYears(-1)
    Public Property PeriodOneNY As Date = PeriodOne.AddYears(1)
    Public Property AdjustToday As Integer = 0
    ''' <summary>
    ''' Unknown element names are ignored, and numeric fields change only when the text passes
    ''' IsNumeric, so bad text keeps the previous value. Element order matters: the period checks
    ''' use the YearStart and PeriodOne already read, so FinancialYearStart must precede the
    ''' PeriodOne elements, and PeriodOneTY must precede LY and NY.
    ''' </summary>
    Public Sub ParseFields()

        Dim lNode As XmlNode = xmlDoc.SelectSingleNode("CalendarDoc")
        ' Without a CalendarDoc root every property keeps its default.
        If lNode Is Nothing Then Exit Sub
        Dim iPos As Integer
        Dim sLeft As String, sRight As String
        For Each xNode As XmlNode In lNode.ChildNodes
            Select Case xNode.Name
                Case "AdjustToday"
                    If IsNumeric(xNode.InnerText) Then AdjustToday = CInt(xNode.InnerText)

                Case "AccountingPeriod" : AccountingPeriod = xNode.InnerText
                Case "BusinessWeek" : BusinessWeek = xNode.InnerText
                Case "BusinessDayStart"
                    ' Expects "H:mm"; text without a colon changes nothing, and "08:30" gives hour
                    ' 8 and minute 30, each part checked on its own.
                    sRight = xNode.InnerText : iPos = sRight.IndexOf(":")
                    If iPos >= 0 Then
                        sLeft = sRight.Substring(0, iPos) : sRight = sRight.Substring(iPos + 1)
                        If IsNumeric(sLeft) Then BusinessHourStart = CInt(sLeft)
                        If IsNumeric(sRight) Then BusinessMinStart = CInt(sRight)
                    End If
                Case "BusinessDayEnd"
                    sRight = xNode.InnerText : iPos = sRight.IndexOf(":")
                    If iPos >= 0 Then
                        sLeft = sRight.Substring(0, iPos) : sRight = sRight.Substring(iPos + 1)
                        If IsNumeric(sLeft) Then BusinessHourEnd = CInt(sLeft)
                        If IsNumeric(sRight) Then BusinessMinEnd = CInt(sRight)
                    End If
                Case "WeekStart" : If IsNumeric(xNode.InnerText) Then WeekStart = CInt(xNode.InnerText)
                Case "MonthStart" : If IsNumeric(xNode.InnerText) Then MonthStart = CInt(xNode.InnerText)
                Case "MonthStartOption" : MonthStartOption = xNode.InnerText
                Case "HolidayListFile"
                    HolidayListFile = xNode.InnerText
                    ' A bare file name is looked for in the shared List folder, as LoadHolidays reads it.
                    If Not IO.File.Exists(HolidayListFile) And Not IO.File.Exists(ApplyFolder(HolidayListFile, ListFolder())) Then HolidayListFile = "" 'the file not found
                ' Shifts the stored start so that today falls within the year beginning at
                ' YearStart. For a start of 1 April read in a February, the April date this year
                ' lies ahead of today, so the start becomes 1 April of last year.
                Case "FinancialYearStart"
                    YearStart = DateExtract(xNode.InnerText)
                    Dim OldDate = YearStart.AddYears(1).AddDays(-1)
                    If Today < YearStart Or Today > OldDate Then
                        If DateSerial(Today.Year, YearStart.Month, YearStart.Day) > Today Then
                            'Get today to within start of year
                            YearStart = DateSerial(Today.Year - 1, YearStart.Month, YearStart.Day)
                        Else
                            'Get today to within start of year
                            YearStart = DateSerial(Today.Year, YearStart.Month, YearStart.Day)
                        End If
                    End If
                ' A date outside the current financial year keeps its month and day but takes
                ' YearStart's year.
                Case "PeriodOneTY"
                    PeriodOne = DateExtract(xNode.InnerText)
                    Dim OldDate = YearStart.AddYears(1).AddDays(-1)
                    If PeriodOne < YearStart Or PeriodOne > OldDate Then
                        PeriodOne = DateSerial(YearStart.Year, PeriodOne.Month, PeriodOne.Day)
                    End If
                ' Must lie in the previous financial year; otherwise it is rebuilt from
                ' PeriodOne's month and day in the year before YearStart's.
                Case "PeriodOneLY"
                    PeriodOneLY = DateExtract(xNode.InnerText)
                    Dim OldDate = YearStart.AddDays(-1)
                    If PeriodOneLY < YearStart.AddYears(-1) Or PeriodOneLY > OldDate Then
                        PeriodOneLY = DateSerial(YearStart.Year - 1, PeriodOne.Month, PeriodOne.Day)
                    End If
                ' Must lie in the next financial year; otherwise it is rebuilt from PeriodOne's
                ' month and day in the year after YearStart's.
                Case "PeriodOneNY"
                    PeriodOneNY = DateExtract(xNode.InnerText)
                    Dim OldDate = YearStart.AddYears(2).AddDays(-1)
                    If PeriodOneNY < YearStart.AddYears(1) Or PeriodOneNY > OldDate Then
                        PeriodOneNY = DateSerial(YearStart.Year + 1, PeriodOne.Month, PeriodOne.Day)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' ClearXML resets the document before the elements are added, and FinancialYearStart is
    ''' written before the period dates so that ParseFields reads them back in the order its checks
    ''' need.
    ''' </summary>
    Public Sub SaveXMLFile(sFile As String)
        ClearXML("CalendarDoc")
        Dim pNode As XmlNode = xmlDoc.SelectSingleNode("CalendarDoc")
        AddXMLElement(xmlDoc, pNode, "AdjustToday", AdjustToday.ToString)
        AddXMLElement(xmlDoc, pNode, "AccountingPeriod", AccountingPeriod)
        AddXMLElement(xmlDoc, pNode, "BusinessWeek", BusinessWeek)
        AddXMLElement(xmlDoc, pNode, "BusinessDayStart", BusinessHourStart.ToString("00") & ":" & BusinessMinStart.ToString("00"))
        AddXMLElement(xmlDoc, pNode, "BusinessDayEnd", BusinessHourEnd.ToString("00") & ":" & BusinessMinEnd.ToString("00"))
        AddXMLElement(xmlDoc, pNode, "MonthStart", MonthStart.ToString)
        AddXMLElement(xmlDoc, pNode, "MonthStartOption", MonthStartOption)
        AddXMLElement(xmlDoc, pNode, "HolidayListFile", HolidayListFile)
        AddXMLElement(xmlDoc, pNode, "WeekStart", WeekStart.ToString)
        AddXMLElement(xmlDoc, pNode, "FinancialYearStart", InternalDateFormat(YearStart))
        AddXMLElement(xmlDoc, pNode, "PeriodOneTY", InternalDateFormat(PeriodOne))
        AddXMLElement(xmlDoc, pNode, "PeriodOneLY", InternalDateFormat(PeriodOneLY))
        AddXMLElement(xmlDoc, pNode, "PeriodOneNY", InternalDateFormat(PeriodOneNY))
        SaveFile(sFile)
    End Sub

    ''' <summary>
    ''' Clearing HolidayList first means a blank or missing file leaves no holidays in force rather
    ''' than the previous list.
    ''' </summary>
    Public Sub LoadHolidays()
        HolidayList = ""
        If HolidayListFile = "" Then Exit Sub
        ' A bare file name is looked up under the shared List folder.
        Dim sFile As String = ApplyFolder(HolidayListFile, ListFolder())
        If Not File.Exists(sFile) Then Exit Sub
        'Get the holidays - delimited by ctrl ^M;
        HolidayList = File.ReadAllText(sFile)
    End Sub
    'Next First bus min of the day
    Public Function GetNextBusMin(ByVal dtThis As Date, ByVal FreqTimes As Integer) As Date
        ' FreqTimes of zero or less falls back to 30 minutes. The loop moves in whole steps to the
        ' first time strictly after Now: from 09:00 with 30 and Now at 10:10 it gives 10:30.
        Dim dtNow As Date = dtThis
        If FreqTimes <= 0 Then FreqTimes = 30
        dtNow = dtNow.AddMinutes(FreqTimes)
        While dtNow <= Now
            dtNow = dtNow.AddMinutes(FreqTimes)
        End While
        If Not IsBusDay(dtNow) Then
            Dim dt As Date = GetNextBusDay(dtNow, 1)
            dtNow = dt.AddHours(BusinessHourStart).AddMinutes(BusinessMinStart)
        End If
        ' Only a time after the day's closing time is moved to the next business day; a time
        ' before opening time is returned as is.
        Dim dt2 As Date = DateSerial(dtNow.Year, dtNow.Month, dtNow.Day)
        If dtNow > dt2.AddHours(BusinessHourEnd).AddMinutes(BusinessMinEnd) Then
            dt2 = GetNextBusDay(dtNow, 1)
            dtNow = dt2.AddHours(BusinessHourStart).AddMinutes(BusinessMinStart)
        End If
        Return dtNow
    End Function
    ''' <summary>
    ''' Same steps as GetNextBusMin but in hours, defaulting to 1; here a step landing exactly on
    ''' Now ends the loop.
    ''' </summary>
    Public Function GetNextBusHr(ByVal dtThis As Date, ByVal FreqTimes As Integer) As Date
        Dim dtNow As Date = dtThis
        If FreqTimes <= 0 Then FreqTimes = 1
        dtNow = dtNow.AddHours(FreqTimes)
        While dtNow < Now
            dtNow = dtNow.AddHours(FreqTimes)
        End While
        If Not IsBusDay(dtNow) Then
            Dim dt As Date = GetNextBusDay(dtNow, 1)
            dtNow = dt.AddHours(BusinessHourStart).AddMinutes(BusinessMinStart)
        End If
        Dim dt2 As Date = DateSerial(dtNow.Year, dtNow.Month, dtNow.Day)
        If dtNow > dt2.AddHours(BusinessHourEnd).AddMinutes(BusinessMinEnd) Then
            dt2 = GetNextBusDay(dtNow, 1)
            dtNow = dt2.AddHours(BusinessHourStart).AddMinutes(BusinessMinStart)
        End If
        Return dtNow
    End Function

    ''' <summary>
    ''' Drops the time of day, adds FreqTimes days, then keeps adding FreqTimes while the day is a
    ''' non-working weekday or a holiday, returning midnight. With "Monday-Friday" and 1, a Friday
    ''' goes to Saturday, Sunday, then Monday. A negative FreqTimes walks backwards the same way.
    ''' </summary>
    Public Function GetNextBusDay(ByVal dtSource As Date, ByVal FreqTimes As Integer) As Date
        Dim dtNew As Date = dtSource
        dtNew = DateSerial(dtNew.Year, dtNew.Month, dtNew.Day).AddDays(FreqTimes)
        Dim iWeekDay As Integer
        Dim bValid As Boolean = True
        LoadHolidays()
        While bValid
            ' DayOfWeek converts to 0 for Sunday and 6 for Saturday.
            iWeekDay = dtNew.DayOfWeek
            Select Case BusinessWeek
                Case "Monday-Friday", ""
                    If iWeekDay = 0 Then
                        dtNew = dtNew.AddDays(FreqTimes)
                        bValid = True
                    ElseIf iWeekDay = 6 Then
                        dtNew = dtNew.AddDays(FreqTimes)
                        bValid = True
                    Else
                        bValid = False
                    End If
                Case "Monday-Saturday"
                    If iWeekDay = 0 Then
                        dtNew = dtNew.AddDays(FreqTimes)
                        bValid = True
                    Else
                        bValid = False
                    End If
                Case Else
                    bValid = False
            End Select
            ' The holiday check runs only once the weekday test passes, and a holiday sets bValid
            ' again, so the loop ends only on a day passing both tests.
            If Not bValid Then
                If IsHoliday(dtNew) Then
                    dtNew = dtNew.AddDays(FreqTimes)
                    bValid = True
                End If
            End If
        End While
        Return DateSerial(dtNew.Year, dtNew.Month, dtNew.Day)
    End Function

    Public Function IsBusDay(dtSource As Date) As Boolean
        LoadHolidays()
        'Is the date a holiday - or a weekend
        If IsHoliday(dtSource) Then Return False
        Dim iWeekDay As Integer
        'We know its not a holiday so is it a weekend day
        iWeekDay = Weekday(dtSource, vbSunday)
        Select Case BusinessWeek
            Case "Monday-Friday", ""
                If iWeekDay = 1 Or iWeekDay = 7 Then
                    Return False
                Else
                    Return True
                End If
            Case "Monday-Saturday"
                If iWeekDay = 1 Then
                    Return False
                Else
                    Return True
                End If
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' Uses whatever HolidayList was last loaded; callers other than IsBusDay and GetNextBusDay
    ''' must run LoadHolidays first.
    ''' </summary>
    Public Function IsHoliday(dtSource As Date) As Boolean
        If HolidayList = "" Then Return False
        Dim sSource As String = InternalDateFormat(dtSource)
        Dim sHoliday() As String = Split(HolidayList, vbCrLf)
        For i As Integer = 0 To UBound(sHoliday)
            If sSource = sHoliday(i) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' A new clsCustomCalendar is built on every call and none of this object's settings are passed
    ''' to it.
    ''' </summary>
    Public Function NextCustomDate(ByVal dtVal As Date, ByVal sCustomFile As String) As Date
        Dim oCustom As New clsCustomCalendar
        Return oCustom.NextCustomDate(dtVal, sCustomFile)
    End Function

    ''' <summary>
    ''' MonthStart 0, "No Adjustment" or any unknown option gives the 1st of the month. With
    ''' "Calendar Days" a day up to MonthStart belongs to the previous month: MonthStart 3 and the
    ''' 2nd give the 1st of the previous month, the 4th gives the 1st of this one.
    ''' </summary>
    Public Function ThisMonthStart(SourceDate As Date) As Date
        Dim iCount As Integer
        Dim dtTemp As Date = SourceDate
        If MonthStart = 0 Or MonthStartOption = "No Adjustment" Then
            ThisMonthStart = DateSerial(dtTemp.Year, dtTemp.Month, 1)
        ElseIf MonthStartOption = "Calendar Days" Then
            If SourceDate.Day <= MonthStart Then
                Return DateSerial(dtTemp.Year, dtTemp.Month, 1).AddMonths(-1)
            Else
                Return DateSerial(dtTemp.Year, dtTemp.Month, 1)
            End If
        ElseIf MonthStartOption <> "Business Days" Then
            Return DateSerial(dtTemp.Year, dtTemp.Month, 1)
        Else
            iCount = 0
            dtTemp = DateSerial(dtTemp.Year, dtTemp.Month, 1)
            ' This counts MonthStart + 1 weekdays from the 1st and returns the next weekday after the
            ' last one counted. With MonthStart 2 and the 1st on a Monday, it returns Thursday the
            ' 4th. Holidays and BusinessWeek are not consulted, and Saturday is always skipped. A
            ' source date before that start belongs to the previous month's.
            While iCount <= MonthStart
                If dtTemp.DayOfWeek = DayOfWeek.Saturday Or dtTemp.DayOfWeek = DayOfWeek.Sunday Then
                    dtTemp = dtTemp.AddDays(1)
                Else
                    dtTemp = dtTemp.AddDays(1)
                    iCount += 1
                End If
            End While
            While dtTemp.DayOfWeek = DayOfWeek.Saturday Or dtTemp.DayOfWeek = DayOfWeek.Sunday
                dtTemp = dtTemp.AddDays(1)
            End While
            ' The recursive call passes the last day of the previous month, so the start returned
            ' is that month's.
            If dtTemp > SourceDate And dtTemp.Month = SourceDate.Month Then Return ThisMonthStart(DateSerial(SourceDate.Year, SourceDate.Month, 1).AddDays(-1))
            Return dtTemp
        End If
    End Function

    Public Function ThisMonthEnd(SourceDate As Date) As Date
        ' Only the month of the start date is used. For "Business Days" the end is the day before
        ' the next month's start, found from the last day of the following calendar month.
        Dim dtTemp As Date = ThisMonthStart(SourceDate)
        ' For a start in March this takes the last day of April, finds April's start from it and
        ' steps back one day.
        If MonthStart <> 0 And MonthStartOption = "Business Days" Then Return ThisMonthStart(DateSerial(dtTemp.Year, dtTemp.Month, 1).AddMonths(2).AddDays(-1)).AddDays(-1)
        ' Otherwise the end is the calendar month end of the start's month, so a "Calendar Days"
        ' date that fell into the previous month gets that month's last day.
        Return DateSerial(dtTemp.Year, dtTemp.Month, 1).AddMonths(1).AddDays(-1)
    End Function

    ''' <summary>
    ''' The "dd-MMM-yyyy" month abbreviation follows the current culture.
    ''' </summary>
    Public Function ShowMonthRange() As String
        Return ThisMonthStart(Now).ToString("dd-MMM-yyyy") & " to " & ThisMonthEnd(Now).ToString("dd-MMM-yyyy")
    End Function
End Class
End Namespace
