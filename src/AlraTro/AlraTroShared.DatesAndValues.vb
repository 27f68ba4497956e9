' Shared helpers for text and dates: decoding entity-escaped values, testing and parsing a fixed
' "yyyy/MM/dd" or "yyyy/MM/dd HH:mm[:ss]" layout, formatting it for display, and finding the next
' run time from weekly, monthly and working-day masks. Parsing relies on ExtractDigits, which
' turns any slice that is out of range or not numeric into 0, so the IsInternal... checks are run
' before DateExtract or DateTimeExtract. The schedule calculators return 1 Jan 1500 for "no date",
' while the sort helpers map empty or unreadable text to 1 Jan 3000 so it sorts last. Ranges,
' multi-values and date offsets are packed into strings with "~", "|" and a trailing signed
' number.
Imports System.Xml
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO

Namespace AlraTro
Partial Public Class AlraTroShared

    ''' <summary>
    ''' Undoes entity escaping in stored values in a fixed order: the "[[--CRLF--]]" marker and the
    ''' "&amp;#0013;&amp;#0010;" pair become CRLF first, then numeric "&amp;#...;" references, then
    ''' the named entities.
    ''' </summary>
    Public Shared Function ConvertXMLValue(ByVal sSource As String) As String
        Dim j As Integer
        Dim j2 As Integer
        Dim sTmp As String
        sTmp = sSource
        If sTmp.IndexOf("[[--CRLF--]]") >= 0 Then
            sTmp = sTmp.Replace("[[--CRLF--]]", vbCrLf)
        End If
        If sTmp.IndexOf("&#0013;&#0010;") >= 0 Then
            sTmp = sTmp.Replace("&#0013;&#0010;", vbCrLf)
        End If
        j = sTmp.IndexOf("&#")
        Do Until j < 0
            j2 = sTmp.IndexOf(";", j)
            If j2 > 0 Then
                ' The text between "&#" and ";" is read as a decimal Unicode code point, so
                ' "&#0065;" becomes "A". The search goes on after the decoded character, and past
                ' an "&#" with no ";" after it.
                sTmp = sTmp.Substring(0, j) & ChrW(sTmp.Substring(j + 2, j2 - j - 2)) & sTmp.Substring(j2 + 1)
            End If
            ' Because the search restarts at j + 1, a reference such as "&#0038;" that decodes to
            ' "&" is not joined with a following "#" into a new reference.
            j = sTmp.IndexOf("&#", j + 1)
        Loop
        If sTmp.IndexOf("&gt;") >= 0 Then
            sTmp = sTmp.Replace("&gt;", ">")
        End If
        If sTmp.IndexOf("&lt;") >= 0 Then
            sTmp = sTmp.Replace("&lt;", "<")
        End If
        If sTmp.IndexOf("&apos;") >= 0 Then
            sTmp = sTmp.Replace("&apos;", "'")
        End If
        If sTmp.IndexOf("&quot;") >= 0 Then
            sTmp = sTmp.Replace("&quot;", """")
        End If
        ' &amp; is decoded last so that an encoded "&amp;lt;" ends as the literal text "&lt;"
        ' rather than "<".
        If sTmp.IndexOf("&amp;") >= 0 Then
            sTmp = sTmp.Replace("&amp;", "&")
        End If
        Return sTmp
    End Function

    ''' <summary>
    ''' Returns True when sSearch contains any ";"-separated item of sFor, as a case-sensitive
    ''' substring, so ("report.pdf", "xls;pdf") gives True. An empty item, such as the one after a
    ''' trailing ";", matches any text because IndexOf("") returns 0.
    ''' </summary>
    Public Shared Function SearchString(ByVal sSearch As String, ByVal sFor As String) As Boolean
        Dim j As Integer
        Dim sTmp() As String
        If sSearch = "" Or sFor = "" Then Return False
        sTmp = Split(sFor, ";")
        For j = 0 To UBound(sTmp)
            If sSearch.IndexOf(sTmp(j)) >= 0 Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' "-" and "." are first turned into "/", so "2024-03-15" and "2024.03.15" pass like
    ''' "2024/03/15". Only the first ten characters are checked, so text after them is allowed,
    ''' which lets IsInternalDateTimeFormat call this. The day may be up to 31 in any month, and
    ''' DateSerial then rolls "2023/02/31" into March.
    ''' </summary>
    Public Shared Function IsInternalDateFormat(ByVal s As String) As Boolean
        Dim j As Integer, s1 As String
        s1 = s.Replace("-", "/").Replace(".", "/")
        If s1.Length < 10 Then Return False
        If (s1.Substring(4, 1) <> "/") Or (s1.Substring(7, 1) <> "/") Then
            Return False
        End If
        j = ExtractDigits(s1, 0, 4)
        If j = 0 Then Return False
        j = ExtractDigits(s1, 5, 2)
        If j < 1 Or j > 12 Then Return False
        j = ExtractDigits(s1, 8, 2)
        If j < 1 Or j > 31 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Needs at least "yyyy/MM/dd HH:mm" (16 characters). Seconds are checked only when the length
    ''' is exactly 19.
    ''' </summary>
    Public Shared Function IsInternalDateTimeFormat(ByVal s As String) As Boolean
        Dim j As Integer, s1 As String
        s1 = s.Replace("-", "/").Replace(".", "/")
        If s1.Length < 16 Then Return False
        If IsInternalDateFormat(s1) = False Then Return False
        If (s1.Substring(10, 1) <> " ") Or (s1.Substring(13, 1) <> ":") Then
            Return False
        End If
        j = ExtractDigits(s1, 11, 2)
        If j < 0 Or j > 23 Then Return False
        j = ExtractDigits(s1, 14, 2)
        If j < 0 Or j > 59 Then Return False
        If s1.Length = 19 Then
            If s1.Substring(16, 1) <> ":" Then Return False
            j = ExtractDigits(s1, 17, 2)
            If j < 0 Or j > 59 Then Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' In a .NET custom format "/" is the culture's date separator, so the output may use "-" or
    ''' "."; the IsInternal... checks accept those because they replace them with "/".
    ''' </summary>
    Public Shared Function InternalDateFormat(ByVal dtVal As Date) As String
        Return dtVal.ToString("yyyy/MM/dd")
    End Function
    ''' <summary>
    ''' Reads fixed positions without checking the separators, e.g. "2024/03/15" gives
    ''' DateSerial(2024, 3, 15).
    ''' </summary>
    Public Shared Function DateExtract(ByVal sVal As String) As Date
        Dim h1 As Integer, h2 As Integer, h3 As Integer
        h1 = ExtractDigits(sVal, 0, 4)
        h2 = ExtractDigits(sVal, 5, 2)
        h3 = ExtractDigits(sVal, 8, 2)
        Return DateSerial(h1, h2, h3)
    End Function

    ''' <summary>
    ''' ":" here is likewise the culture's time separator.
    ''' </summary>
    Public Shared Function InternalDateTimeFormat(ByVal dtVal As Date) As String
        Return dtVal.ToString("yyyy/MM/dd HH:mm:ss")

    End Function
    ''' <summary>
    ''' For a 16-character value with no seconds, the slice at 17 is out of range, ExtractDigits
    ''' returns 0, and "2024/03/15 09:30" gives 09:30:00.
    ''' </summary>
    Public Shared Function DateTimeExtract(ByVal sVal As String) As Date
        Dim h1 As Integer, h2 As Integer, h3 As Integer, h4 As Integer, h5 As Integer, h6 As Integer
        h1 = ExtractDigits(sVal, 0, 4)
        h2 = ExtractDigits(sVal, 5, 2)
        h3 = ExtractDigits(sVal, 8, 2)
        h4 = ExtractDigits(sVal, 11, 2)
        h5 = ExtractDigits(sVal, 14, 2)
        h6 = ExtractDigits(sVal, 17, 2)
        Return DateSerial(h1, h2, h3).AddHours(h4).AddMinutes(h5).AddSeconds(h6)
    End Function
    ''' <summary>
    ''' Text that is not in the internal layout is returned as it is, and any exception gives "".
    ''' "2024/03/15 09:30:45" becomes "15-Mar-2024 09:30", with the month name taken from the
    ''' current culture.
    ''' </summary>
    Public Shared Function PresentDateTime(ByVal DateString As String) As String
        Dim dt As Date
        Try
            If DateString = "" Then Return ""
            If IsInternalDateTimeFormat(DateString) Then
                dt = DateTimeExtract(DateString)
                Return dt.ToString("dd-MMM-yyyy HH:mm")
            Else
                Return DateString
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' A date-time value also passes IsInternalDateFormat, so its time is dropped. Unlike
    ''' PresentDateTime there is no Try, so exceptions reach the caller.
    ''' </summary>
    Public Shared Function PresentDate(ByVal DateString As String) As String
        Dim dt As Date
        If DateString = "" Then Return ""
        If IsInternalDateFormat(DateString) Then
            dt = DateExtract(DateString)
            Return dt.ToString("dd-MMM-yyyy")
        Else
            Return DateString
        End If
    End Function

    ''' <summary>
    ''' A slice that runs past the end or fails IsNumeric yields 0. Callers reject 0 for year, month
    ''' and day, but take it as a valid hour, minute or second.
    ''' </summary>
    Private Shared Function ExtractDigits(ByVal s As String, ByVal start As Integer, ByVal length As Integer) As Integer
        If s.Length < start + length Then Return 0
        If IsNumeric(s.Substring(start, length)) Then
            Return CInt(s.Substring(start, length))
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Text before the first match of Delimiter, or "" when there is none.
    ''' </summary>
    Public Shared Function ExtractPrefix(ByVal Source As String, ByVal Delimiter As String) As String
        Dim j As Integer
        j = Source.IndexOf(Delimiter)
        If j < 0 Then Return ""
        Return Source.Substring(0, j)
    End Function
    ''' <summary>
    ''' The result starts one character past the start of the match, so ("key=val", "=") gives
    ''' "val". With a longer delimiter its remaining characters stay at the front.
    ''' </summary>
    Public Shared Function ExtractSuffix(ByVal Source As String, ByVal Delimiter As String) As String
        Dim j As Integer
        j = Source.IndexOf(Delimiter)
        If j < 0 Then Return ""
        Return Source.Substring(j + 1)
    End Function

    ''' <summary>
    ''' True when Source contains any single character of CharList. Either string empty gives False.
    ''' </summary>
    Public Shared Function InvalidCharCheck(ByVal Source As String, ByVal CharList As String) As Boolean
        Dim j As Integer
        If Source = "" Then Return False
        If CharList = "" Then Return False
        For j = 0 To CharList.Length - 1
            If Source.IndexOf(CharList.Substring(j, 1)) >= 0 Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Starts from the later of dtVal's date and today, moves back to that week's Sunday, then
    ''' places each named day in that week at dtVal's hour and minute. Any day not after dtVal moves
    ''' on a week, and the earliest result is returned.
    ''' </summary>
    Public Shared Function CalcDaysOfWeek(ByVal dtVal As Date, ByVal WeekMask As String) As Date
        Dim dw() As String, j As Integer, d() As Date, mDate As Date
        'Week Mask is a semi-colon delimited list contains Mon,Tue,Wed etc 
        'Schedule is next occurance of any of these days given the passed date
        dw = Split(WeekMask, ";")
        'mDate is set to midnight of the commencment date
        mDate = DateSerial(dtVal.Year, dtVal.Month, dtVal.Day)
        If mDate < Today Then mDate = Today
        'We then set to the preceding Sunday
        mDate = mDate.AddDays(1 - Weekday(mDate, FirstDayOfWeek.Sunday))
        If WeekMask = "" Then Return DateSerial(1500, 1, 1)
        'Create an array of dates
        ReDim d(dw.Count - 2)
        For j = 0 To dw.Count - 2
            Select Case dw(j)
                Case "Sun"
                    d(j) = mDate
                Case "Mon"
                    d(j) = mDate.AddDays(1)
                Case "Tue"
                    d(j) = mDate.AddDays(2)
                Case "Wed"
                    d(j) = mDate.AddDays(3)
                Case "Thu"
                    d(j) = mDate.AddDays(4)
                Case "Fri"
                    d(j) = mDate.AddDays(5)
                Case "Sat"
                    d(j) = mDate.AddDays(6)
            End Select
            d(j) = d(j).AddHours(dtVal.Hour)
            d(j) = d(j).AddMinutes(dtVal.Minute)
            ' Seconds are not copied, so a day at dtVal's own hour and minute counts as passed. If
            ' today is Wednesday and dtVal is today 10:00, "Mon;Wed;" gives Mon 10:00 and Wed
            ' 10:00, both ≤ dtVal. Each moves a week on, and next Monday 10:00 is returned.
            If d(j) <= dtVal Then d(j) = d(j).AddDays(7)
        Next
        Array.Sort(d)
        Return d(0)
    End Function

    ''' <summary>
    ''' Each numeric item is a day number counted from the 1st of dtVal's month at dtVal's hour and
    ''' minute, and any that is not after dtVal moves a month on. Items are split on ";" if one is
    ''' present, else on ",". For dtVal 10 Apr 2024 08:00 and "5,20", day 5 becomes 5 May and day 20
    ''' stays 20 Apr 08:00, which is returned.
    ''' </summary>
    Public Shared Function CalcDaysOfMonth(ByVal dtVal As Date, ByVal MonthMask As String) As Date
        Dim S1 As String(), j As Integer, d() As Date, mDate As Date
        Dim dayno As Integer
        'MonthMask includes selected days of the month
        'Schedule is next occurence of any of these days given the passed date
        mDate = DateSerial(dtVal.Year, dtVal.Month, 1) '1st of month
        'find next selected date from list
        If MonthMask = "" Then Return DateSerial(1500, 1, 1)
        If MonthMask.Contains(";") Then
            S1 = Split(MonthMask, ";")
        Else
            If MonthMask.Contains(",") Then
                S1 = Split(MonthMask, ",")
            Else
                S1 = {MonthMask}
            End If
        End If
        ReDim d(S1.Count - 1)
        For j = 0 To S1.Count - 1
            'This algorithm calculates monthly next date.
            'Problems arise with multiple dates 28-30, and the syntax of these term, 1st Monday of month etc has ambiguities resolved by limiting use to a single component
            If IsNumeric(S1(j)) Then
                dayno = CInt(S1(j))
                ' Counting days from the 1st means day 31 in a 30-day month lands on the 1st of
                ' the next month.
                d(j) = mDate.AddDays(dayno - 1)  ' dayno refers to 1...31, 1-1=0
                d(j) = d(j).AddHours(dtVal.Hour)
                d(j) = d(j).AddMinutes(dtVal.Minute)
                If d(j) <= dtVal Then d(j) = d(j).AddMonths(1)
            Else
                ' A non-numeric item gets a date three years on, which the year test below turns
                ' into the sentinel if nothing earlier exists.
                d(j) = dtVal.AddYears(3)
            End If
        Next

        Array.Sort(d)
        ' Dates up to the end of the year after dtVal's are returned. Anything later gives the
        ' sentinel.
        If d(0).Year <= dtVal.Year + 1 Then
            Return d(0)
        Else
            Return DateSerial(1500, 1, 1)
        End If

    End Function

    ''' <summary>
    ''' Starts the day before the 1st and advances DayNo times, each time to the next day that is
    ''' not Sunday, not Saturday when SaturdayOff is set, and not in HolidayList. Holidays match by
    ''' full Date equality, so their time must be midnight. With DayNo 0 or less the last day of the
    ''' previous month is returned. March 2024 begins on a Friday, so DayNo 2 with SaturdayOff gives
    ''' Mon 4 March.
    ''' </summary>
    Public Shared Function WorkingDay(ByVal myYear As Integer, ByVal myMonth As Integer, ByVal DayNo As Integer, ByVal SaturdayOff As Boolean, ByVal HolidayList As Date()) As Date
        Dim StartDate As Date
        Dim j As Integer
        'Calculates the nth working day of a month, given options of saturday handling and a list of holidays to be skipped
        Dim LastDate As Date
        StartDate = DateSerial(myYear, myMonth, 1).AddDays(-1)
        For j = 0 To DayNo - 1
            StartDate = StartDate.AddDays(1)
            ' The checks repeat until none moves the date, so a holiday on a Friday steps over the
            ' weekend too.
            Do
                LastDate = StartDate
                ' The Saturday test runs before the Sunday test, so a Saturday off moves to Sunday
                ' and on to Monday in one pass.
                If (StartDate.DayOfWeek = DayOfWeek.Saturday) And (SaturdayOff = True) Then StartDate = StartDate.AddDays(1)
                If StartDate.DayOfWeek = DayOfWeek.Sunday Then StartDate = StartDate.AddDays(1)
                If HolidayList.Count > 0 Then
                    For Each d As Date In HolidayList
                        If StartDate = d Then StartDate = StartDate.AddDays(1)
                    Next
                End If
            Loop Until StartDate = LastDate
        Next
        Return StartDate
    End Function
    ''' <summary>
    ''' Each numeric item is a working-day number, counted with Saturdays and Sundays skipped and no
    ''' holidays, in dtVal's month at dtVal's hour and minute. If that is not after dtVal, it is
    ''' counted in the next month instead. For dtVal 5 Mar 2024 09:00 and "3", March gives Tue 5 Mar
    ''' 09:00, which is not after dtVal, so 3 Apr 2024 09:00 is returned.
    ''' </summary>
    Public Shared Function CalcWorkingDaysOfMonth(ByVal dtVal As Date, ByVal MonthMask As String) As Date
        Dim strMask() As String, d() As Date, j As Integer, dayno As Integer
        Dim hr As Integer, mn As Integer, mDate1 As Date, mDate2 As Date
        'MonthMask includes working days of the month
        'Schedule is next occurence of any of these days given the passed date. 
        'Specifically, the next working day on or following the nominated date
        hr = dtVal.Hour
        mn = dtVal.Minute
        ' Only the year and month of this value are used, to pick the month after dtVal's;
        ' AddMonths clamps the day, so 31 January still gives February.
        mDate2 = dtVal.Date.AddMonths(1) 'This is used as end of month

        'find next selected date from list
        If MonthMask = "" Then Return DateSerial(1500, 1, 1)
        ' "," is turned into ";" first, so a list mixing both separators splits on each.
        If MonthMask.Contains(",") Then MonthMask = MonthMask.Replace(",", ";")
        If MonthMask.Contains(";") Then
            strMask = Split(MonthMask, ";")
        Else
            strMask = {MonthMask}
        End If
        'build array of next dates
        ReDim d(strMask.Count - 1)
        For j = 0 To strMask.Count - 1
            If IsNumeric(strMask(j)) Then
                dayno = CInt(strMask(j))
                'calculate current month date
                mDate1 = WorkingDay(dtVal.Year, dtVal.Month, dayno, True, {}).AddHours(hr)
                d(j) = mDate1.AddMinutes(mn)
                If d(j) <= dtVal Then
                    mDate1 = WorkingDay(mDate2.Year, mDate2.Month, dayno, True, {}) 'next month
                    d(j) = mDate1.AddHours(hr).AddMinutes(mn)
                End If
            Else
                d(j) = dtVal.AddYears(3)
            End If
        Next
        'Sort list of next dates and return the soonest
        If d.Count > 1 Then
            Array.Sort(d)
        End If
        ' The cut-off is the year after today's year, not after dtVal's.
        If d(0).Year <= Today.Year + 1 Then
            Return d(0)
        Else
            Return DateSerial(1500, 1, 1)
        End If

    End Function
    ''' <summary>
    ''' Decimal gigabytes (10^9 bytes), rounded to one place: 250059350016 gives "250.1 GB".
    ''' </summary>
    Public Shared Function SizeString(ByVal DiskSize As ULong) As String
        Return Math.Round(DiskSize / 1000000000.0, 1).ToString & " GB"
    End Function
    ''' <summary>
    ''' Zero-based index into a "|"-separated list, e.g. ("a|b|c", 1) gives "b". An index out of
    ''' range gives "".
    ''' </summary>
    Public Shared Function GetMultiValue(ByVal ParmValues As String, ByVal Index As Integer) As String
        Dim v() As String
        v = Split(ParmValues, "|")
        If Index < 0 Or Index > UBound(v) Then Return ""
        Return v(Index)
    End Function

    ''' <summary>
    ''' "~" must be at index 1 or later, so a value with no start part, such as "~5", gives "" here
    ''' and in GetEndRange.
    ''' </summary>
    Public Shared Function GetStartRange(ByVal s As String) As String
        Dim j As Integer
        If s = "" Then Return ""
        j = s.IndexOf("~")
        If j >= 1 Then
            Return s.Substring(0, j)
        Else
            Return ""
        End If
    End Function
    Public Shared Function GetEndRange(ByVal s As String) As String
        Dim j As Integer
        If s = "" Then Return ""
        j = s.IndexOf("~")
        If j >= 1 Then
            Return s.Substring(j + 1)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Inverse of GetStartRange and GetEndRange. An empty StartVal yields a leading "~" that both
    ''' getters read as no range.
    ''' </summary>
    Public Shared Function SetRange(ByVal StartVal As String, ByVal EndVal As String) As String
        Return StartVal & "~" & EndVal
    End Function

    ''' <summary>
    ''' Reads a signed day offset from a field such as "Today-3" (gives -3) or "Today+7" (gives 7).
    ''' The "-" part keeps its sign for CInt. A "+" part that parses overrides it, and non-numeric
    ''' text gives 0.
    ''' </summary>
    Public Shared Function GetDateAdj(ByVal DateField As String) As Integer
        Dim adj As Integer = 0
        Dim s As String
        Dim j As Integer
        j = DateField.IndexOf("-")
        If j >= 0 Then
            s = DateField.Substring(j)
            If IsNumeric(s) Then adj = CInt(s)
        End If
        j = DateField.IndexOf("+")
        If j >= 0 Then
            s = DateField.Substring(j + 1)
            If IsNumeric(s) Then adj = CInt(s)
        End If
        Return adj

    End Function
    ''' <summary>
    ''' Returns the part before the first "-" or, if there is none, before the first "+", so
    ''' "Today-3" gives "Today".
    ''' </summary>
    Public Shared Function GetDateField(ByVal DateField As String) As String
        Dim adj As Integer = 0
        Dim j As Integer
        j = DateField.IndexOf("-")
        If j >= 0 Then
            Return DateField.Substring(0, j)
        End If
        j = DateField.IndexOf("+")
        If j >= 0 Then
            Return DateField.Substring(0, j)
        End If
        Return DateField
    End Function
    ''' <summary>
    ''' "Calendar" turns into a concrete internal-format date. Any other choice is stored as its
    ''' name plus the offset GetDateAdj reads back. A negative Adj already carries its "-", so only
    ''' a positive one needs "+".
    ''' </summary>
    Public Shared Function BuildDateField(ByVal ComboText As String, ByVal DateValue As Date, ByVal Adj As Decimal, ByVal IncludeTime As Boolean) As String
        If ComboText = "Calendar" Then
            If IncludeTime Then
                Return AlraTroShared.InternalDateTimeFormat(DateValue)
            Else
                Return AlraTroShared.InternalDateFormat(DateValue)
            End If
        End If
        If Adj = 0 Then Return ComboText
        If Adj < 0 Then
            Return ComboText & Adj.ToString
        End If
        If Adj > 0 Then
            Return ComboText & "+" & Adj.ToString
        End If
        Return ComboText
    End Function

    ''' <summary>
    ''' The date-time layout is tried first because a date-time value also passes the date-only
    ''' check and would lose its time. IsDate and CDate then parse other text by the current
    ''' culture.
    ''' </summary>
    Public Shared Function SortDateField(ByVal DateString As String) As Date
        If DateString = "" Then Return DateSerial(3000, 1, 1)
        If IsInternalDateTimeFormat(DateString) Then
            Return DateTimeExtract(DateString)
        End If
        If IsInternalDateFormat(DateString) Then
            Return DateExtract(DateString)
        End If
        If IsDate(DateString) Then
            Return CDate(DateString)
        End If
        Return DateSerial(3000, 1, 1)
    End Function
    ''' <summary>
    ''' Same ordering value with the time removed, so entries on one day compare equal.
    ''' </summary>
    Public Shared Function SortDateOnly(ByVal DateString As String) As Date
        Dim dd As Date
        dd = SortDateField(DateString)
        Return DateSerial(dd.Year, dd.Month, dd.Day)
    End Function
    ''' <summary>
    ''' Formats numeric text with two decimals, "3.14159" giving "3.14". Other text is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function TwoDecimals(ByVal S As String) As String
        Try
            If IsNumeric(S) Then
                Dim D As Double
                D = CDbl(S)
                Return D.ToString("0.00")
            Else
                Return S
            End If
        Catch ex As Exception
            Return S
        End Try
    End Function

    ''' <summary>
    ''' Maps a format name, in any letter case, to a file extension without the dot. Several names
    ''' share an extension, and unknown names give "".
    ''' </summary>
    Public Shared Function SelectOutputExt(ByVal FileFormat As String) As String

        Select Case FileFormat.ToLower
            Case Is = "acrobat file"
                Return "pdf"
            Case Is = "crystal report"
                Return "rpt"
            Case Is = "rptr locked crystal report"
                Return "rptr"
            Case Is = "excel", "excel record", "excel data only"
                Return "xls"
            Case Is = "excel workbook"
                Return "xlsx"
            Case Is = "rich text"
                Return "rtf"
            Case Is = "editable rich text"
                Return "rtf"
            Case Is = "text file"
                Return "txt"
            Case Is = "csv file"
                Return "csv"
            Case Is = "tab file"
                Return "tab"
            Case Is = "html document"
                Return "htm"
            Case Is = "dhtml document"
                Return "htm"
            Case Is = "ms word"
                Return "doc"
            Case Is = "xml"
                Return "xml"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' An empty ItemID returns before the file is read. Otherwise schedule.xml is loaded from
    ''' SharedFolder() on every call, and the report is passed to ProcessItem with "" as its third
    ''' argument.
    ''' </summary>
    Public Shared Sub ProcessScheduleItem(ByRef crDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal ItemID As String)
        'Processes the filters for an item in the schedule
        Dim d As New clsScheduleDoc
        If ItemID = "" Then Exit Sub
        d.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")
        d.ProcessItem(crDoc, ItemID, "")
    End Sub

End Class
End Namespace
