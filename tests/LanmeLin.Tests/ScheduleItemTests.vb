Imports CrystalDecisions.CrystalReports.Engine

''' <summary>Schedule items as the engine runs them, through ProcessScheduleItem.</summary>
Public Class ScheduleItemTests
    Inherits MailedTest


    <Fact>
    Public Sub ReportToDiskTakesParametersTagsLogonAndSelection()
        ' The tag file defines Area as North; {$Area} in the Region value and in the output path
        ' is replaced by it, so the export lands in Output\North.
        WriteFile("tags.xml", "<TagDoc><Area>North</Area></TagDoc>")
        ' Region takes its value from the tag; Period is a range written as two keywords joined by
        ' "~", which the engine turns into two dates.
        WriteFile("parameters.xml", "<ScheduleParameterDoc>" &
                  "<ParameterRecord ParameterName=""Region"" ScheduleID=""1""><ParameterValue>{$Area}</ParameterValue></ParameterRecord>" &
                  "<ParameterRecord ParameterName=""Period"" ScheduleID=""1""><ParameterValue>Month Start~Today-1</ParameterValue></ParameterRecord>" &
                  "</ScheduleParameterDoc>")
        ' Logon record 0 matches the report's SRV1/Sales tables; SetLocation Yes with NewServer
        ' SRV2 moves each matched table to SRV2 and logs on as the given user.
        WriteFile("database.xml", "<DatabaseDoc><DatabaseRecord><RecID>0</RecID><Server>SRV1</Server><Database>Sales</Database>" &
                  "<UseTrusted>No</UseTrusted><User>reports</User><Password>pw</Password><SetLocation>Yes</SetLocation>" &
                  "<NewServer>SRV2</NewServer></DatabaseRecord></DatabaseDoc>")
        ' The output path is written with backslashes and read back below with forward slashes.
        WriteSchedule(Item("1", "Crystal Report", <ScheduleFile><%= WriteReport("sales.xml") %></ScheduleFile>,
                           <Destination>Disk</Destination>, <OutputFormat>Text File</OutputFormat>,
                           <OutputFile><%= Folder %>Output\{$Area}\sales.txt</OutputFile>, <TagFile><%= Folder %>tags.xml</TagFile>,
                           <ModifyRecordSelection>Yes</ModifyRecordSelection>, <NewRecordSelection>{Orders.Region} = 'North'</NewRecordSelection>))

        ' Run gives the LastRunMsg that ProcessScheduleItem wrote to schedule.xml.
        Assert.StartsWith("Processing Completed: Disk Export to", Run("1"))
        Dim export = File.ReadAllText(Folder & "Output/North/sales.txt")
        Assert.Contains("Parameter Region: North" & Environment.NewLine, export)
        ' Month Start resolves to day 1 of the current month and Today-1 to yesterday, each
        ' formatted with CStr; on the first of a month the range ends the day before it starts and
        ' the assertion still expects exactly that.
        Dim monthStart = DateSerial(Today.Year, Today.Month, 1)
        Assert.Contains("Parameter Period: " & CStr(monthStart) & "~" & CStr(Today.AddDays(-1)) & Environment.NewLine, export)
        Assert.Contains("Table Orders: Server=SRV2 Database=Sales User=reports", export)
        ' Lines belongs to the Detail subreport, so this shows the logon and server change reach
        ' subreport tables as well.
        Assert.Contains("Table Lines: Server=SRV2 Database=Sales User=reports", export)
        ' ModifyRecordSelection Yes replaces the report's selection formula with
        ' NewRecordSelection verbatim.
        Assert.Contains("Record Selection: {Orders.Region} = 'North'", export)
    End Sub

    <Fact>
    Public Sub FailedReportLoadOrExportIsAnErrorAndANewLogonRecordIsTheConnections()
        ' The only logon record is for SRV9/Other, which matches none of the report's tables.
        WriteFile("database.xml", "<DatabaseDoc><DatabaseRecord><RecID>0</RecID><Server>SRV9</Server><Database>Other</Database>" &
                  "<UseTrusted>Yes</UseTrusted></DatabaseRecord></DatabaseDoc>")
        ' Item 1 points at a file that is not a report, so loading fails; items 2 and 3 name an
        ' unknown output format, once for disk and once for mail.
        WriteSchedule(Item("1", "Crystal Report", <ScheduleFile><%= WriteFile("broken.xml", "not a report") %></ScheduleFile>,
                           <Destination>Disk</Destination>, <OutputFormat>Text File</OutputFormat>, <OutputFile><%= Folder %>a.txt</OutputFile>),
                      Item("2", "Crystal Report", <ScheduleFile><%= WriteReport("sales.xml") %></ScheduleFile>,
                           <Destination>Disk</Destination>, <OutputFormat>Paper Tape</OutputFormat>, <OutputFile><%= Folder %>b.txt</OutputFile>),
                      Item("3", "Crystal Report", <ScheduleFile><%= WriteReport("sales.xml") %></ScheduleFile>, <Destination>EMail</Destination>,
                           <OutputFormat>Paper Tape</OutputFormat>, <OutputFile><%= Folder %>c.txt</OutputFile>, <EMailTo>a@example.com</EMailTo>))
        Assert.StartsWith("ERROR:", Run("1"))
        Assert.StartsWith("ERROR:Unknown export format", Run("2"))
        Assert.StartsWith("ERROR:Unknown export format", Run("3"))
        ' Item 3 fails on its format before any mail is sent.
        Assert.Empty(Smtp.Messages)
        ' Runs that find no logon for SRV1 append one record for it with UseTrusted No; Single
        ' also requires that there is exactly one such record although two items loaded the
        ' report.
        Dim added = XDocument.Load(Folder & "database.xml").Descendants("DatabaseRecord").Single(Function(r) r.Element("Server").Value = "SRV1")
        Assert.Equal("No", added.Element("UseTrusted").Value)
    End Sub

    <Fact>
    Public Sub ReportByMailIsAttachedOrInTheBodyAndNoRecordsNotifies()
        Dim report = WriteReport("sales.xml")
        ' The second report has zero Record elements, which the engine treats as no records.
        Dim empty = WriteReport("empty.xml", 0)
        ' Item 1 mails a PDF attachment, item 2 puts its text export in the body through InBody,
        ' and item 3's empty report sends the notify message to NoRecordsNotifyTo instead of the
        ' report.
        WriteSchedule(Item("1", "Crystal Report", <ScheduleFile><%= report %></ScheduleFile>, <Destination>EMail</Destination>,
                           <OutputFormat>Acrobat File</OutputFormat>, <OutputFile><%= Folder %>Output\sales.pdf</OutputFile>,
                           <EMailTo>a@example.com</EMailTo>, <EMailSubject>Sales</EMailSubject>, <EMailMessage>Attached</EMailMessage>),
                      Item("2", "Crystal Report", <ScheduleFile><%= report %></ScheduleFile>, <Destination>EMail</Destination>,
                           <OutputFormat>Text File</OutputFormat>, <OutputFile><%= Folder %>Output\sales.txt</OutputFile>,
                           <InBody>In Body</InBody>, <EMailTo>b@example.com</EMailTo>, <EMailSubject>Sales text</EMailSubject>),
                      Item("3", "Crystal Report", <ScheduleFile><%= empty %></ScheduleFile>, <Destination>EMail</Destination>,
                           <OutputFormat>Text File</OutputFormat>, <OutputFile><%= Folder %>Output\empty.txt</OutputFile>,
                           <EMailTo>c@example.com</EMailTo>, <EMailSubject>Empty</EMailSubject>, <NoRecords>Send Notify Message</NoRecords>,
                           <NoRecordsNotifyTo>ops@example.com</NoRecordsNotifyTo>, <NoRecordsNotifyMessage>Nothing today</NoRecordsNotifyMessage>))

        Assert.Equal("Processing Completed:  - EMail Report to a@example.com", Run("1"))
        Assert.Equal("Processing Completed:  - EMail Report to b@example.com", Run("2"))
        Assert.Equal("Processing Completed:  - No Records, Notify Message Sent to ops@example.com", Run("3"))
        ' Messages arrive in run order, so indexes 0 to 2 belong to items 1 to 3.
        Assert.Equal(3, Smtp.Messages.Count)
        Assert.Contains("filename=sales.pdf", Smtp.Messages(0))
        ' The in-body text export carries the report's first row in the mail itself.
        Assert.Contains("Record: Row1", Smtp.Messages(1))
        Assert.Contains("<ops@example.com>", Smtp.Messages(2))
        Assert.Contains("Nothing today", Smtp.Messages(2))
    End Sub

    <Fact>
    Public Sub ReportToPrinterWritesThePrinterFile()
        ' The printed output is written to "<printer name>.txt" in the folder set through this
        ' variable; it is cleared after the run so it does not carry into other tests.
        Environment.SetEnvironmentVariable("CrystalStub_PrinterFolder", Folder)
        WriteSchedule(Item("1", "Crystal Report", <ScheduleFile><%= WriteReport("sales.xml") %></ScheduleFile>,
                           <Destination>Printer</Destination>, <Printer>Office Printer</Printer>))
        Assert.Equal("Processing Completed: Printed to Office Printer", Run("1"))
        Environment.SetEnvironmentVariable("CrystalStub_PrinterFolder", Nothing)
        Assert.Contains("Format: Printer Office Printer", File.ReadAllText(Folder & "Office Printer.txt"))
    End Sub

    <Fact>
    Public Sub BurstingRunsEachLineOfTheRangeToItsDestination()
        Environment.SetEnvironmentVariable("CrystalStub_PrinterFolder", Folder)
        ' Each control line holds parameter name, value, destination, format, target (a file, an
        ' address or a printer) and a last text, which for mail appears in the message; the last
        ' line's destination is unknown.
        Dim control = WriteFile("burst.txt", String.Join(vbLf, {
            "Region,West,Disk,Text File," & Folder & "Output\west.txt,West",
            "Region,North,Disk,Text File," & Folder & "Output\{?Region}.txt,North",
            "Region,South,EMail,Text File,south@example.com,South report",
            "Region,East,Printer,Text File,East Printer,East",
            "Region,Lost,Nowhere,Text File,x,y"}))
        ' The range 1 to 4 counts lines from 0, so the West line is skipped and North, South, East
        ' and the unknown line run.
        WriteSchedule(Item("1", "Crystal Report", <ScheduleFile><%= WriteReport("sales.xml") %></ScheduleFile>,
                           <Destination>Bursting</Destination>, <BurstFile><%= control %></BurstFile>,
                           <BurstSelect>Select Range</BurstSelect>, <BurstSelectFrom>1</BurstSelectFrom>, <BurstSelectTo>4</BurstSelectTo>,
                           <BurstParameter>Region</BurstParameter>, <BurstExportFile><%= Folder %>Output\burst.txt</BurstExportFile>,
                           <BurstMessage>Your report</BurstMessage>))
        ' The LastRunMsg is not checked; the results are read from files, mail and the burst logs.
        Run("1")
        Environment.SetEnvironmentVariable("CrystalStub_PrinterFolder", Nothing)

        Assert.False(File.Exists(Folder & "Output/west.txt"))
        ' {?Region} in the target path is replaced by the line's value, giving North.txt.
        Assert.Contains("Parameter Region: North" & Environment.NewLine, File.ReadAllText(Folder & "Output/North.txt"))
        Assert.Contains(Smtp.Messages, Function(m) m.Contains("<south@example.com>") And m.Contains("South report"))
        Assert.Contains("Parameter Region: East" & Environment.NewLine, File.ReadAllText(Folder & "East Printer.txt"))
        ' StoredNames gives the names in their stored case, so these checks also fix the exact
        ' case of both log files.
        Assert.Contains("BurstHistory.xml", StoredNames())
        Assert.Contains("BurstDetail.xml", StoredNames())
        ' The first BurstHistory record notes the selected range.
        Assert.Contains("Report Bursting Run Started (1 to 4)", HistoryRecords("BurstHistory.xml").First.Element("Comment").Value)
        Dim details = HistoryRecords("BurstDetail.xml").Select(Function(r) r.Element("Comment").Value).ToList
        Assert.Equal(4, details.Count)
        ' One detail record per processed line; the fourth is the unknown destination, logged as
        ' an error while the other lines still run.
        Assert.Contains("ERROR: Report Burst Invalid Destination=Nowhere", details(3))
        ' A bursting run also writes Web/Bursting.html.
        Assert.True(File.Exists(Folder & "Web/Bursting.html"))
    End Sub

    <Fact>
    Public Sub BurstingTakesTheItemsInBodyAndNoRecordsOptions()
        ' The third line, "Region,Short", has too few fields.
        Dim control = WriteFile("burst.txt", String.Join(vbLf, {"Region,North,EMail,HTML Document,north@example.com,North report",
            "Region,South,EMail,Text File,south@example.com,South report", "Region,Short"}))
        Dim burst = Function(id As String, report As String, last As Integer, options As XElement()) Item(id, "Crystal Report", {<ScheduleFile><%= report %></ScheduleFile>,
            <Destination>Bursting</Destination>, <BurstFile><%= control %></BurstFile>, <BurstSelect>Select Range</BurstSelect>,
            <BurstSelectFrom>0</BurstSelectFrom>, <BurstSelectTo><%= last %></BurstSelectTo>, <BurstParameter>Region</BurstParameter>,
            <BurstExportFile><%= Folder %>Output\burst.txt</BurstExportFile>, <BurstMessage>Your report</BurstMessage>}.Concat(options).ToArray)
        WriteSchedule(burst("1", WriteReport("sales.xml"), 2, {<InBody>In Body</InBody>}),
                      burst("2", WriteReport("empty.xml", 0), 0, {<NoRecords>Send Notify Message</NoRecords>,
                            <NoRecordsNotifyTo>ops@example.com</NoRecordsNotifyTo>, <NoRecordsNotifyMessage>Nothing today</NoRecordsNotifyMessage>}))
        Run("1")
        Run("2")
        ' Three mails: North, South and the notify for item 2; the short line only adds a detail
        ' record.
        Assert.Equal(3, Smtp.Messages.Count)
        Assert.Contains("<south@example.com>", Smtp.Messages(1))
        Assert.Contains("Record: Row1", Smtp.Messages(1))
        ' In-body output means the South mail has the rows in its text and no attachment part.
        Assert.DoesNotContain("attachment", Smtp.Messages(1))
        Assert.Contains(HistoryRecords("BurstDetail.xml"), Function(r) r.Element("Comment").Value = "ERROR: Line is incorrect format")
        Assert.Contains("<ops@example.com>", Smtp.Messages(2))
        Assert.Contains("Nothing today", Smtp.Messages(2))
    End Sub

    <Fact>
    Public Sub DateKeywordsAddTheirDayOffsetOnceOnEveryCalendar()
        ' Nine keywords, each alone or followed by " LastYear" or " NextYear", make 27 keywords.
        Dim keywords = From k In {"Today", "Week Start", "Month Start", "Month End", "PreviousMonth Start", "PreviousMonth End", "NextMonth Start", "NextMonth End", "Quarter End"}
                       From y In {"", " LastYear", " NextYear"} Select k & y
        Dim monthStart = DateSerial(Today.Year, Today.Month, 1)
        ' periods builds a 4-4-5 business calendar document with a financial year start and a
        ' period-one start.
        Dim periods = Function(yearStart As Date, periodOne As Date) "<CalendarDoc><AccountingPeriod>4-4-5 Weeks</AccountingPeriod><FinancialYearStart>" &
            InternalDateFormat(yearStart) & "</FinancialYearStart><PeriodOneTY>" & InternalDateFormat(periodOne) & "</PeriodOneTY></CalendarDoc>"
        Dim wrong As New List(Of String)
        ' Three calendars: an empty document, a year starting this month with period one 34 days
        ' later, and a year starting six months back with period one 27 days later.
        For Each calendar In {"<CalendarDoc/>", periods(monthStart, monthStart.AddDays(34)), periods(monthStart.AddMonths(-6), monthStart.AddMonths(-6).AddDays(27))}
            WriteFile("businesscalendar.xml", calendar)
            ' For each keyword, "k-2" must equal k's date minus two days; mismatches are gathered
            ' with their calendar so one failure lists all of them.
            wrong.AddRange(From k In keywords Where GetDateValueField(k & "-2") <> GetDateValueField(k).AddDays(-2) Select k & " in " & calendar)
        Next
        Assert.Empty(wrong)
    End Sub
End Class

''' <summary>Mail message, disk command, cluster and process items, and the next run of each frequency.</summary>
Public Class OtherItemTests
    Inherits MailedTest


    ''' <summary>The folder as the system gives paths back, with forward slashes.</summary>
    Private ReadOnly Property UnixFolder As String
        Get
            Return Folder.Replace("\", "/")
        End Get
    End Property

    <Fact>
    Public Sub MailToAnAddressFileSendsOneMessageALineAndLogsBadLines()
        ' The middle line fails the address check.
        Dim addresses = WriteFile("addresses.txt", "a@example.com" & vbLf & "not valid" & vbLf & "b@example.com")
        WriteSchedule(Item("1", "Mail Message", <EMailAddressType>Address File</EMailAddressType>, <EMailTo><%= addresses %></EMailTo>,
                           <EMailSubject>News</EMailSubject>, <EMailMessage>Hello</EMailMessage>))
        ' The bad line is not counted among the errors in LastRunMsg; only the two good lines are
        ' counted, as messages sent.
        Assert.Equal("Message Sent using file= " & addresses & " (2 Messages Sent, 0 Errors)", Run("1"))
        Assert.Equal(2, Smtp.Messages.Count)
        Dim comments = HistoryRecords("ScheduleHistory.xml").Select(Function(r) r.Element("Comment").Value).ToList
        ' The bad line appears only as a ScheduleHistory comment; each good address gets its own
        ' record too.
        Assert.Contains("Error Sending Message to  not valid", comments)
        Assert.Contains("Message Sent to b@example.com", comments)
    End Sub

    <Fact>
    Public Sub DiskCommandsCopyMoveRenameDeleteAndListFiles()
        Directory.CreateDirectory(Folder & "in")
        Directory.CreateDirectory(Folder & "out")
        WriteFile("in\a.txt", "new a")
        WriteFile("in\b.txt", "b")
        WriteFile("in\c.log", "c")
        ' out\a.txt already exists with different text, so the first copy clashes with it.
        WriteFile("out\a.txt", "old a")
        ' The items run in order and each relies on the files the one before left: 1 copies
        ' without a rule, 2 copies with Replace Duplicates, 3 renames using forward slashes, 4
        ' moves the .log, 5 deletes the .txt files in "in" and 6 mails a listing of "out".
        WriteSchedule(Item("1", "Disk Command", <DiskAction>Copy File</DiskAction>, <DiskFrom><%= Folder %>in\*.txt</DiskFrom>, <DiskTo><%= Folder %>out</DiskTo>),
                      Item("2", "Disk Command", <DiskAction>Copy File</DiskAction>, <DiskFrom><%= Folder %>in\*.txt</DiskFrom>, <DiskTo><%= Folder %>out</DiskTo>, <DiskRule>Replace Duplicates</DiskRule>),
                      Item("3", "Disk Command", <DiskAction>Rename File</DiskAction>, <DiskFrom><%= UnixFolder %>out/b.txt</DiskFrom>, <DiskTo><%= UnixFolder %>out/renamed.txt</DiskTo>),
                      Item("4", "Disk Command", <DiskAction>Move File</DiskAction>, <DiskFrom><%= Folder %>in\*.log</DiskFrom>, <DiskTo><%= Folder %>out</DiskTo>),
                      Item("5", "Disk Command", <DiskAction>Delete File</DiskAction>, <DiskFrom><%= Folder %>in\*.txt</DiskFrom>),
                      Item("6", "Disk Command", <DiskAction>List Directory</DiskAction>, <DiskFrom><%= Folder %>out\*.*</DiskFrom>, <DiskTo>ops@example.com</DiskTo>))

        Assert.StartsWith("ERROR: Cannot copy to", Run("1"))
        ' The failed copy leaves the existing file unchanged.
        Assert.Equal("old a", File.ReadAllText(Folder & "out/a.txt"))
        Assert.StartsWith("Completed copy of", Run("2"))
        Assert.Equal("new a", File.ReadAllText(Folder & "out/a.txt"))
        Assert.StartsWith("Completed rename of", Run("3"))
        Assert.StartsWith("Completed move of", Run("4"))
        Assert.StartsWith("Completed Delete of", Run("5"))
        ' After all steps "out" holds the replaced a.txt, the moved c.log and renamed.txt, and
        ' "in" is empty.
        Assert.Equal({"a.txt", "c.log", "renamed.txt"}, Directory.GetFiles(Folder & "out").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Empty(Directory.GetFiles(Folder & "in"))
        Assert.Equal("Directory listing sent to ops@example.com", Run("6"))
        Assert.Contains("renamed.txt", Smtp.Messages.Single)
    End Sub

    <Fact>
    Public Sub ClusterRunsItsMembersInOrderAndCountsErrorsAndProcessStartsTheFile()
        ' The script writes started.txt; chmod makes it executable so the Process item can start
        ' it.
        Dim script = WriteFile("touch.sh", "#!/bin/sh" & vbLf & "echo started > """ & UnixFolder & "started.txt""" & vbLf)
        Process.Start("chmod", "+x " & UnixFolder & "touch.sh").WaitForExit()
        ' ClusterList names members separated by semicolons; member 3's address "bad" makes it
        ' fail.
        WriteSchedule(Item("1", "Cluster", <ClusterList>2;3;4</ClusterList>),
                      Item("2", "Mail Message", <EMailTo>a@example.com</EMailTo>, <EMailSubject>First</EMailSubject>),
                      Item("3", "Mail Message", <EMailTo>bad</EMailTo>),
                      Item("4", "Process", <ScheduleFile><%= script %></ScheduleFile>))
        ' All three members run despite the failure, which is counted as one error.
        Assert.Equal("Cluster Processing Completed: 3 items processed. 1 Errors", Run("1"))
        ' History shows the members in list order, with the cluster's own record written after
        ' them.
        Assert.Equal({"2", "3", "4", "1"}, HistoryRecords("ScheduleHistory.xml").Select(Function(r) r.Element("ID").Value))
        ' The Process item reports completion once started, so the script's file may come later;
        ' the loop waits up to 50 times 100 ms, five seconds.
        Assert.Equal("Process Completed", ScheduleField("4", "LastRunMsg"))
        For wait = 1 To 50
            If File.Exists(Folder & "started.txt") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(File.Exists(Folder & "started.txt"))
    End Sub

    <Fact>
    Public Sub NextRunMovesOnByEachFrequency()
        ' start lies three days ahead at 08:00, so each next run is computed from a future
        ' NextRun; the calendar file holds one date, start plus ten days.
        Dim start = Today.AddDays(3).AddHours(8)
        Dim calendar = WriteFile("calendar.txt", InternalDateTimeFormat(start.AddDays(10)))
        Dim frequencies = {"Day(s)", "Hour(s)", "Week(s)", "Month(s)", "Days of Week", "Days of Month", "Last Day of Month",
                           "Business Day", "Custom Calendar", "Once", "Working Days of Month"}
        ' Each frequency becomes an item whose ID is its index, all with multiplier 2, the same
        ' NextRun, Sunday, day 1 and the calendar file.
        WriteSchedule(frequencies.Select(Function(f, i) Item(CStr(i), "Mail Message", <ScheduleFrequency><%= f %></ScheduleFrequency>,
            <FrequencyMultiplier>2</FrequencyMultiplier>, <NextRun><%= InternalDateTimeFormat(start) %></NextRun>,
            <DaysOfWeek>Sun;</DaysOfWeek>, <DaysOfMonth>1;</DaysOfMonth>, <CustomCalendar><%= calendar %></CustomCalendar>)).ToArray)
        Dim doc As New clsScheduleDoc
        doc.LoadDoc(Folder & "schedule.xml", "Schedule")
        For i = 0 To frequencies.Length - 1
            ' ProcessSetNextRunField writes each new NextRun into schedule.xml, where nextRun
            ' reads it back.
            doc.ProcessSetNextRunField(CStr(i))
        Next
        Dim nextRun = Function(i As Integer) ScheduleField(CStr(i), "NextRun")
        ' The multiplier of 2 gives two days, two hours, fourteen days and two months.
        Assert.Equal(InternalDateTimeFormat(start.AddDays(2)), nextRun(0))
        Assert.Equal(InternalDateTimeFormat(start.AddHours(2)), nextRun(1))
        Assert.Equal(InternalDateTimeFormat(start.AddDays(14)), nextRun(2))
        Assert.Equal(InternalDateTimeFormat(start.AddMonths(2)), nextRun(3))
        Dim sunday = DateTimeExtract(nextRun(4))
        ' Days of Week moves to the first Sunday after start, within a week.
        Assert.True(sunday.DayOfWeek = DayOfWeek.Sunday And sunday > start And sunday <= start.AddDays(7))
        Assert.Equal(1, DateTimeExtract(nextRun(5)).Day)
        Dim monthEnd = DateTimeExtract(nextRun(6))
        ' Last Day of Month lands on a day whose following day is the 1st.
        Assert.Equal(1, monthEnd.AddDays(1).Day)
        Dim businessDay = DateTimeExtract(nextRun(7))
        Assert.True(businessDay > start And businessDay.DayOfWeek <> DayOfWeek.Saturday And businessDay.DayOfWeek <> DayOfWeek.Sunday)
        Assert.Equal(InternalDateTimeFormat(start.AddDays(10)), nextRun(8))
        ' Once leaves NextRun empty and changes the frequency to "Not Scheduled".
        Assert.Equal("", nextRun(9))
        Assert.Equal("Not Scheduled", ScheduleField("9", "ScheduleFrequency"))
        Dim workingDay = DateTimeExtract(nextRun(10))
        ' Working Days of Month with day 1 gives the first weekday of a later month; a weekend 1st
        ' moves it at most to the 3rd.
        Assert.True(workingDay > start And workingDay.Day <= 3 And workingDay.DayOfWeek <> DayOfWeek.Saturday And workingDay.DayOfWeek <> DayOfWeek.Sunday)
    End Sub
End Class
