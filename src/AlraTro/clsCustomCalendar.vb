' Turns the lines of a custom calendar text file into a sorted list of dates and finds the next
' one after a given date. LoadCustomCalendarfile splits the file into lines. It parses plain dates
' directly and sends the rest through CheckDateField, which rewrites weekday names with a time,
' today, tomorrow and workday into concrete dates before parsing. NextCustomDate and
' CustomCalendarValueList both reload the file into the shared arrays and then read dtList. A line
' that cannot be resolved becomes 1 January 1500, which sorts ahead of real dates.
Namespace AlraTro
Public Class clsCustomCalendar

    Dim sCustom() As String ' detail fields of the file
    ''' <summary>
    ''' Holds one date per line of sCustom until sorted; after Array.Sort its order no longer
    ''' matches sCustom.
    ''' </summary>
    Dim dtList() As Date    ' resolved date formatted fields into actual dates
    Dim sFileText As String     ' raw text loaded from text file with no interpretation

    Private Function CalcDateField(ByVal sField As String, ByVal sDay As String, ByVal iOffset As Integer, ByVal dtNow As Date) As String

        ' Steps back DayOfWeek+1 days to the Saturday before the current week's Sunday, so the
        ' offsets count from that Saturday (0) through Friday (6); on a Wednesday this goes back 4
        ' days.
        Dim dtMonday As Date = dtNow.AddDays(0 - dtNow.DayOfWeek - 1)
        dtMonday = DateSerial(dtMonday.Year, dtMonday.Month, dtMonday.Day) ' clear the time component before firing this baby off
        Dim dt As Date
        Dim iPos As Integer
        Dim iHour As Integer
        Dim iMinute As Integer
        Dim sHour As String
        Dim sMinute As String

        Dim s As String = LCase(sField)

        iPos = s.IndexOf(sDay)
        If iPos >= 0 Then
            ' Expects "<day> HH:MM": Mid is 1-based, so this tests the third character after the
            ' day name, with the hour just after the space. A day name with no time empties the
            ' whole field, which later fails IsDate.
            If Mid(s, iPos + sDay.Length + 4, 1) = ":" Then

                ' we may have to add a time!
                sHour = s.Substring(iPos + sDay.Length + 1, 2)
                If IsNumeric(sHour) Then
                    iHour = CInt(sHour)
                Else
                    iHour = 0
                End If
                sMinute = Mid(s, iPos + sDay.Length + 5, 2)
                If IsNumeric(sMinute) Then
                    iMinute = CInt(sMinute)
                Else
                    iMinute = 0
                End If

                Dim dt1 As Date = dtMonday.AddHours(iHour)
                dtMonday = dt1.AddMinutes(iMinute)
                dt = dtMonday.AddDays(iOffset)
                ' Example: on Wednesday 10:00, "monday 09:30" gives this week's Monday 09:30,
                ' which is already past, so it moves to next Monday.
                If dt <= dtNow Then dt = dt.AddDays(7)

                ' Only the day name is replaced; the " HH:MM" text after it stays in the string.
                s = s.Substring(0, iPos) & InternalDateFormat(dt) & s.Substring(iPos + sDay.Length)

            Else
                s = ""

            End If
        End If
        Return s
    End Function

    Private Function CalcDateFromToday(ByVal sField As String, ByVal sDay As String, ByVal iOffset As Integer, ByVal dtNow As Date) As String

        Dim i As Integer
        Dim dt As Date
        Dim s As String = LCase(sField)

        i = InStr(s, sDay)

        If i > 0 Then

            dt = dtNow.AddDays(iOffset)
            If dt < dtNow Then dt = dt.AddDays(7)

            ' InStr is 1-based, so i - 1 characters come before the keyword; the keyword becomes
            ' the date and any text after it, such as a time, is kept.
            s = Left(s, i - 1) & InternalDateFormat(dt) & Mid(s, i + Len(sDay))
        End If
        Return s
    End Function

    Public Function CheckDateField(ByVal sDate As String, ByVal dtNow As Date) As Date
        Dim sVal As String = sDate.ToLower.Trim
        Dim cal As clsBusinessCalendar
        ' Empty input and text that does not parse both give the 1500-01-01 sentinel, which
        ' callers treat as no date.
        If sVal = "" Then Return DateSerial(1500, 1, 1)

        sVal = CalcDateField(sVal, "sunday", 1, dtNow)
        sVal = CalcDateField(sVal, "monday", 2, dtNow)
        sVal = CalcDateField(sVal, "tuesday", 3, dtNow)
        sVal = CalcDateField(sVal, "wednesday", 4, dtNow)
        sVal = CalcDateField(sVal, "thursday", 5, dtNow)
        sVal = CalcDateField(sVal, "friday", 6, dtNow)
        sVal = CalcDateField(sVal, "saturday", 0, dtNow)

        sVal = CalcDateFromToday(sVal, "today", 0, dtNow)
        sVal = CalcDateFromToday(sVal, "tomorrow", 1, dtNow)


        ' deal with workday
        If sVal.IndexOf("workday") >= 0 Then
            cal = New clsBusinessCalendar
            cal.LoadDoc(SharedFolder() & "businesscalendar.xml", "BusinessCalendarDoc")
            ' "workday" resolves to the next business day after dtNow, read from the shared
            ' business calendar file.
            sVal = CalcDateFromToday(sVal, "workday", 0, cal.GetNextBusDay(dtNow, 1))
        End If


        If IsDate(sVal) Then
            Return CDate(sVal)
        Else
            Return DateSerial(1500, 1, 1)
        End If

    End Function

    Public Function NextCustomDate(ByVal dtVal As Date, ByVal sCustomFile As String) As Date
        ' given a modified file date and a custom calendar file, see if we have any valid dates
        Dim dt As Date = DateSerial(1500, 1, 1)
        Dim i As Integer
        Dim sb As New System.Text.StringBuilder
        sb.Append(Now.ToString("dd-MMM-yyyy") & " Trace of next CustomDate" & vbCrLf & "Using Custom Calendar File=" & sCustomFile & vbCrLf & "For the next custom date after " & dtVal.ToString("dd-MMM-yyyy HH:mm"))
        ' Each write replaces the trace file with everything gathered so far.
        IO.File.WriteAllText(SharedFolder() & "NextCustomDate.txt", sb.ToString)

        If sCustomFile = "" Then Return DateSerial(1500, 1, 1)

        ' we may not have the path
        If InStr(sCustomFile, "\") = 0 Then
            sCustomFile = SharedFolder() & "List\" & sCustomFile
        End If

        ' first load the custom calendar
        If Not IO.File.Exists(sCustomFile) Then Return DateSerial(1500, 1, 1)

        LoadCustomCalendarfile(sCustomFile)
        sb.Append("File Loaded=" & sCustomFile & vbCrLf)

        ' CustomCalendarValueList loads the same file again, refilling sCustom and dtList.
        sb.Append(CustomCalendarValueList(Now, sCustomFile) & vbCrLf)


        ' first check. if the file modified date is less than the first
        ' date, the first date in the list is the next control date

        For i = 0 To UBound(dtList)
            sb.Append("Item " & i.ToString & "=" & dtList(i).ToString("dd-MMM-yyyy"))
        Next
        IO.File.WriteAllText(SharedFolder() & "NextCustomDate.txt", sb.ToString)




        ' dtList is sorted ascending, so the first entry later than dtVal is the earliest such
        ' date; the 1500 sentinels at the front are passed over.
        For i = 0 To UBound(dtList)
            If dtList(i) > dtVal Then
                sb.Append("Returning Item=" & i.ToString & "=" & dtList(i).ToString("dd-MMM-yyyy HH:mm"))
                IO.File.WriteAllText(SharedFolder() & "NextCustomDate.txt", sb.ToString)
                Return dtList(i)
            End If
        Next

        sb.Append("Returning End of Custom Control List")
        IO.File.WriteAllText(SharedFolder() & "NextCustomDate.txt", sb.ToString)

        Return DateSerial(1500, 1, 1)

    End Function

    Public Sub LoadCustomCalendarfile(ByVal sCustomFile As String)
        Dim sr As IO.StreamReader
        Dim dt As Date

        If sCustomFile = "" Then Exit Sub
        If Not IO.File.Exists(sCustomFile) Then Exit Sub

        Try

            sr = New IO.StreamReader(sCustomFile)
            sFileText = sr.ReadToEnd
            sr.Close()
            ' Lines are split on CRLF only; a trailing line break gives an empty last line, which
            ' becomes a sentinel.
            sCustom = Split(sFileText, vbCrLf)
            ReDim dtList(UBound(sCustom))

            For i As Integer = 0 To UBound(sCustom)
                dtList(i) = DateSerial(1500, 1, 1)
                ' Text containing "day " (a weekday, today or workday followed by more text) goes
                ' through CheckDateField even when IsDate would accept it.
                If IsDate(sCustom(i)) And sCustom(i).IndexOf("day ") = -1 Then
                    dt = CDate(sCustom(i))
                    dtList(i) = dt
                Else

                    dt = CheckDateField(sCustom(i), Now)
                    dtList(i) = dt

                End If
            Next

            ' Sorting puts sentinel entries first and real dates in ascending order.
            Array.Sort(dtList)

        Catch ex As Exception

            ' A failure is reported as an error web page instead of being thrown to the caller.
            SaveWebPage("Error-ReportNextRun", "Error Trace File - Report Next Run", ex.Message & "<br>" & ex.StackTrace, False)

        End Try

    End Sub

    Public Function CustomCalendarValueList(ByVal StartValue As Date, ByVal sCustomFile As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        Dim dt As Date

        If sCustomFile = "" Then Return ""

        LoadCustomCalendarfile(sCustomFile)

        dt = StartValue
        ' Looks at no more than the first seven entries; sentinels sorted to the front take some
        ' of these slots but fail the year test, so fewer than seven dates may be listed.
        For i = 0 To Math.Min(6, UBound(dtList))

            If dtList(i).Year > 2000 Then
                sb.Append(vbCrLf & dtList(i).ToString("dd-MMM-yyyy HH:mm"))
            End If

        Next


        Return sb.ToString

    End Function

End Class
End Namespace
