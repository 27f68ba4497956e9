Namespace AlraTro
Public Class clsReportNextRun
    ' This class calculates the next run date, given the current information about the last run

    Public Property PropertyID As String
    ' for lookup between a name, such as report or report group and the PropertyID

    Public Property ReportSchedule As String
    ' money code, ie, monthly end of mail or monthly

    Public Property ReportFrequency As String
    ' weekly
    ' monthly
    ' annual
    ' etc

    Public Property CustomCalendarFile As String


    Public FreqTimes As Integer
    ' number of times to apply the frequency

    Public Property DaysOfWeek As String
    ' definition of the valid days of the week, if any

    Public Property DaysOfMonth As String
    ' definition of the valid days of the month, if any

    Public Property FinalRun As String
    ' the final date for this run frequency

    ' return value
    Public NextRunDate As Date

    Public Sub Clear()
        PropertyID = ""
        ReportSchedule = ""
        ReportFrequency = ""
        CustomCalendarFile = ""
        FreqTimes = 1
        DaysOfWeek = ""
        DaysOfMonth = ""
        FinalRun = ""

    End Sub


    ''' <summary>
    ''' Fills the properties from the element whose ScheduleID child text equals myScheduleID;
    ''' element names must match exactly as spelled here. Later matches overwrite earlier ones.
    ''' </summary>
    Public Sub ExtractDateFields(ByVal xDoc As Xml.XmlDocument, ByVal myScheduleID As String)

        Dim nodeList As Xml.XmlNodeList
        Dim xNode As Xml.XmlNode
        Dim myNode As Xml.XmlNode

        ' first find the ReportScheduleID
        Clear()
        PropertyID = myScheduleID
        nodeList = xDoc.GetElementsByTagName("ScheduleID")
        If nodeList Is Nothing Then Exit Sub

        ' now read the fields for the ScheduleID

        For Each xNode In nodeList
            If xNode.InnerText = myScheduleID Then
                For Each myNode In xNode.ParentNode.ChildNodes

                    If myNode.Name = "ScheduleFequency" Then

                        ReportFrequency = myNode.InnerText
                    End If



                    If myNode.Name = "FequencyMultiplier" Then
                        ' CInt throws on a non-numeric multiplier.
                        FreqTimes = CInt(myNode.InnerText)
                    End If

                    If myNode.Name = "DaysOfWeek" Then
                        DaysOfWeek = myNode.InnerText
                    End If

                    If myNode.Name = "DaysOfMonth" Then
                        DaysOfMonth = myNode.InnerText
                    End If

                    If myNode.Name = "CustomCalendar" Then
                        CustomCalendarFile = myNode.InnerText
                    End If


                    If myNode.Name = "FinalRun" Then
                        FinalRun = myNode.InnerText
                    End If


                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Steps forward from the previous run until the result is after both Now and that run, so
    ''' missed runs are skipped. Daily at 08:00 with a previous run three days back and Now at 10:00
    ''' gives tomorrow 08:00. A result of 1 Jan 1500 means no next run.
    ''' </summary>
    Public Function CalcReportNewRunTime(ByVal dtPreviousRun As Date, ByVal ControlString As String) As Date
        Dim dt As Date
        Dim dtp As Date
        Dim dBaseDate As Date
        Dim iy As Integer
        Dim im As Integer
        Dim oCalendar As clsBusinessCalendar

        oCalendar = New clsBusinessCalendar
        dBaseDate = Now
        oCalendar.LoadDoc(SharedFolder() & "businesscalendar.xml", "BusinessCalendarDoc")
        oCalendar.ParseFields()

        ' a problem could be cause where nested finish before being enabled.

        Try

            If dBaseDate < dtPreviousRun Then dBaseDate = dtPreviousRun

            dt = dtPreviousRun
            ' Forced to at least 1 so each pass moves dt forward; this also changes the stored
            ' value.
            If FreqTimes < 1 Then FreqTimes = 1

            ' Any branch that sets the 1500 sentinel ends the loop through the year test.
            Do Until dt > dBaseDate Or dt.Year < 2000

                Select Case ReportFrequency.ToLower

                    Case "h", "hour(s)" : dt = dt.AddHours(FreqTimes)

                    Case "minute(s)" : dt = dt.AddMinutes(FreqTimes)

                    Case "d", "day(s)" : dt = dt.AddDays(FreqTimes)

                    Case "business minute" : dt = oCalendar.GetNextBusMin(dt, FreqTimes)

                    Case "b", "business day"

                        ' move the business day, but resolve time...
                        dtp = dt
                        Dim dt1 As Date = oCalendar.GetNextBusDay(dt, FreqTimes)
                        Dim dt2 As Date = dt1.AddHours(dtp.Hour)
                        dt = dt2.AddMinutes(dtp.Minute)

                    Case "business hour" : dt = oCalendar.GetNextBusHr(dt, FreqTimes)

                    Case "custom calendar"

                        Dim oCustom As New clsCustomCalendar
                        ' set next run time to Now if it is earlier
                        If dt < Now Then dt = Now
                        ' Returning here skips the FinalRun check below.
                        If CustomCalendarFile = "" Then Return DateSerial(1500, 1, 1)

                        oCustom.LoadCustomCalendarfile(CustomCalendarFile)
                        dt = oCustom.NextCustomDate(dt, CustomCalendarFile)

                    Case "w", "week(s)" : dt = dt.AddDays(FreqTimes * 7)

                    Case "m", "month(s)" : dt = DateAdd("m", FreqTimes, dt)

                    Case "l", "last day of month"

                        ' move to the last day of next month

                        If dt.Day < 28 Then
                            ' Mid-month dates step back to the previous month's end, so the result
                            ' is the end of the same month: 15 Mar gives 31 Mar, while 31 Mar
                            ' gives 30 Apr.
                            dtp = DateSerial(dt.Year, dt.Month, 1).AddDays(-1)
                        Else
                            dtp = dt
                        End If



                        im = dtp.Month
                        iy = dtp.Year

                        ' Month plus two, wrapping the year; day 1 of that month less one day is
                        ' the end of the month after dtp's. November gives 31 Dec, December gives
                        ' 31 Jan.
                        If im = 12 Then
                            im = 2
                            iy += 1
                        ElseIf im = 11 Then
                            im = 1
                            iy += 1
                        Else
                            im += 2
                        End If


                        dtp = DateSerial(iy, im, 1)
                        ' The string converts back to Date implicitly; the previous run's hour and
                        ' minute are kept and seconds become zero.
                        dt = InternalDateFormat(dtp.AddDays(-1)) & " " & TimeSerial(Hour(dt), Minute(dt), 0).ToString("HH:mm")



                    Case "last working day of month"

                        ' move to the last day of next month; a date more than three days before its
                        ' month's end is mid-month, so a run moved back to Friday counts as the end

                        If dt.AddDays(3).Month = dt.Month Then
                            dtp = DateSerial(dt.Year, dt.Month, 1).AddDays(-1)
                        Else
                            dtp = dt
                        End If

                        im = dtp.Month
                        iy = dtp.Year

                        If im = 12 Then
                            im = 2
                            iy += 1
                        ElseIf im = 11 Then
                            im = 1
                            iy += 1
                        Else
                            im += 2
                        End If

                        dtp = DateSerial(iy, im, 1).AddDays(-1)


                        ' now add the same time.
                        Dim dt1 As Date = dtp.AddHours(dt.Hour)
                        dt = dt1.AddMinutes(dt.Minute)
                        ' Only weekends are stepped back; the business calendar is not consulted
                        ' here.
                        If dt.DayOfWeek = DayOfWeek.Saturday Then dt = dt.AddDays(-1) ' move back to Friday
                        If dt.DayOfWeek = DayOfWeek.Sunday Then dt = dt.AddDays(-2) ' move back to Friday

                        dt = InternalDateFormat(dt) & " " & TimeSerial(Hour(dt), Minute(dt), 0).ToString("HH:mm")

                    Case "days of week"

                        ' An empty control string gives the sentinel and so no next run.
                        If ControlString = "" Then
                            dt = DateSerial(1500, 1, 1)
                        Else
                            dt = CalcDaysOfWeek(dt, ControlString)

                        End If

                    Case "days of month"

                        If ControlString = "" Then
                            dt = DateSerial(1500, 1, 1)
                        Else
                            dt = CalcDaysOfMonth(dt, ControlString)
                        End If

                    Case "working days of month"

                        If ControlString = "" Then
                            dt = DateSerial(1500, 1, 1)
                        Else
                            dt = CalcWorkingDaysOfMonth(dt, ControlString)
                        End If

                    ' One-off and unscheduled jobs never get a next run.
                    Case "service start", "service stop", "once", "not scheduled"

                        ' this will be a one off job or not scheduled
                        dt = DateSerial(1500, 1, 1)


                    Case Else
                        ' for unknown times always return
                        dt = DateSerial(1500, 1, 1)
                End Select

            Loop


        Catch ex As Exception
            ' An error gives the 1500 sentinel, so no stale date is taken as the next run.
            Debug.Print(ex.Message)
            dt = DateSerial(1500, 1, 1)

        End Try

        ' flag if expired.

        If FinalRun = "" Then
            Return dt

        Else
            Dim dtFinal As Date = DateExtract(FinalRun)
            ' Only the date parts are compared, so a run on the final day itself is still
            ' returned.
            If dt.Date > dtFinal Then Return DateSerial(1500, 1, 1)
            Return dt

        End If

    End Function


End Class
End Namespace
