Imports CrystalDecisions.CrystalReports.Engine

''' <summary>The scheduler engine as the service runs it: start, ticks and stop.</summary>
Public Class EngineTests
    Inherits MailedTest

    Private Function NewEngine() As clsScheduleEngine
        ' Every engine in these tests writes its own log to EngineHistory.xml, apart from the
        ' other history files.
        Return New clsScheduleEngine With {.HistoryFile = Folder & "EngineHistory.xml"}
    End Function

    ''' <summary>
    ''' Builds a report item written to disk as a text file; start and stop items pass an empty next
    ''' run.
    ''' </summary>
    Private Function ReportItem(ByVal id As String, ByVal frequency As String, ByVal nextRun As String, ByVal output As String) As XElement
        Return <ScheduleRecord>
                   <ScheduleID><%= id %></ScheduleID>
                   <ScheduleName>Report <%= id %></ScheduleName>
                   <Application>Crystal Report</Application>
                   <ScheduleFile><%= WriteReport("sales.xml") %></ScheduleFile>
                   <Destination>Disk</Destination>
                   <OutputFile><%= output %></OutputFile>
                   <OutputFormat>Text File</OutputFormat>
                   <ScheduleFrequency><%= frequency %></ScheduleFrequency>
                   <FrequencyMultiplier>1</FrequencyMultiplier>
                   <NextRun><%= nextRun %></NextRun>
               </ScheduleRecord>
    End Function

    <Fact>
    Public Sub StartRunsStartItemsFindsTheNextRunAndStopRunsStopItems()
        ' The daily item is due tomorrow at 08:00, after the start run, so it becomes the next
        ' item.
        Dim tomorrow = Today.AddDays(1).AddHours(8)
        WriteSchedule(ReportItem("1", "Scheduler Start", "", Folder & "Output\start.txt"),
                      ReportItem("2", "Day(s)", InternalDateTimeFormat(tomorrow), Folder & "Output\daily.txt"),
                      ReportItem("3", "Scheduler Stop", "", Folder & "Output\stop.txt"))
        Dim engine = NewEngine()
        ' StartTimer runs the Scheduler Start item before it returns, so start.txt already exists
        ' and holds the parameter listing, while the stop item has not yet run.
        engine.StartTimer()

        Assert.Contains("Parameter Region:", File.ReadAllText(Folder & "Output/start.txt"))
        Assert.Equal("2", engine.NextRunID)
        ' The schedule page shows the next item and its time as dd-MMM-yyyy HH:mm.
        Assert.Contains("Next Item to Schedule: 2 at " & tomorrow.ToString("dd-MMM-yyyy HH:mm"), File.ReadAllText(Folder & "Web/Schedule.html"))
        Assert.True(File.Exists(Folder & "Web/Engine.html"))
        Assert.True(File.Exists(Folder & "Web/History.html"))
        Assert.False(File.Exists(Folder & "Busy.xml"))
        Assert.False(File.Exists(Folder & "Output/stop.txt"))

        ' The engine's private timer is read by reflection so its Enabled state can be checked
        ' around each tick.
        Dim timer = CType(GetType(clsScheduleEngine).GetField("Timer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(engine), Timers.Timer)
        Dim timerTick = Sub() GetType(clsScheduleEngine).GetMethod("TimerTick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(engine, {Nothing, Nothing})
        ' A plain file at the Backup path makes the tick throw, and the timer still stays enabled
        ' afterwards.
        WriteFile("Backup", "a file where the backup folder goes")
        ' Invoke wraps the tick's error in another exception, so ThrowsAny is used instead of an
        ' exact type.
        Assert.ThrowsAny(Of Exception)(timerTick)
        Assert.True(timer.Enabled)

        ' Stopping runs the Scheduler Stop item and logs "Stopped" after "Started".
        engine.StopTimer()
        Assert.True(File.Exists(Folder & "Output/stop.txt"))
        Assert.Equal({"Started", "Stopped"}, HistoryRecords("EngineHistory.xml").Select(Function(r) r.Element("Comment").Value))
        ' After the stop, the same tick returns without the error seen above, and the timer stays
        ' disabled.
        timerTick()
        Assert.False(timer.Enabled)
    End Sub
End Class

''' <summary>Ticks of the engine: backup, refresh requests, suspension, due items and remote commands.</summary>
Public Class EngineTickTests
    Inherits MailedTest

    ''' <summary>
    ''' Builds a daily mail item whose subject uses {*Today} and whose success message uses
    ''' {=ScheduleName}, with ops notified either way.
    ''' </summary>
    Private Function MailItem(ByVal id As String, ByVal mailTo As String, ByVal nextRun As Date) As XElement
        Return <ScheduleRecord>
                   <ScheduleID><%= id %></ScheduleID>
                   <ScheduleName>Mail <%= id %></ScheduleName>
                   <Application>Mail Message</Application>
                   <EMailTo><%= mailTo %></EMailTo>
                   <EMailSubject>Sales for {*Today}</EMailSubject>
                   <EMailMessage>Hello</EMailMessage>
                   <ScheduleFrequency>Day(s)</ScheduleFrequency>
                   <FrequencyMultiplier>1</FrequencyMultiplier>
                   <NextRun><%= InternalDateTimeFormat(nextRun) %></NextRun>
                   <Notify-Success>ops@example.com</Notify-Success>
                   <Notify-SuccessMessage>Item {=ScheduleName} done</Notify-SuccessMessage>
                   <Notify-Fail>ops@example.com</Notify-Fail>
                   <Notify-FailMessage>Item failed</Notify-FailMessage>
               </ScheduleRecord>
    End Function

    <Fact>
    Public Sub TickBacksUpHoldsItemsWhileSuspendedAndRereadsTheScheduleOnRequest()
        Dim due = Now.AddMinutes(-5)
        WriteSchedule(MailItem("1", "a@example.com", Now.AddDays(2)))
        WriteFile("parameters.xml", "<ScheduleParameterDoc/>")
        ' A Busy.xml left behind must be gone once StartTimer returns.
        File.WriteAllText(Folder & "Busy.xml", "<BusyDoc/>")
        ' The backup file name carries the two-digit day of the month, for example schedule07.xml
        ' on the 7th; dating it a month back means the tick must replace it.
        Dim day = Today.ToString("dd")
        Directory.CreateDirectory(Folder & "Backup")
        WriteFile("Backup\schedule" & day & ".xml", "<Schedule/>")
        File.SetLastWriteTime(Folder & "Backup/schedule" & day & ".xml", Today.AddMonths(-1))
        Dim engine As New clsScheduleEngine With {.HistoryFile = Folder & "EngineHistory.xml"}
        engine.StartTimer()
        Assert.False(File.Exists(Folder & "Busy.xml"))

        ' Item 2 is added, already due, only after the engine has started, so the engine learns of
        ' it only through the refresh request.
        WriteSchedule(MailItem("1", "a@example.com", Now.AddDays(2)), MailItem("2", "b@example.com", due))
        ' While suspended, the tick re-reads the schedule and picks item 2 as next, but item 2
        ' does not run: it has no LastRun and no mail is sent.
        SetSuspended()
        SetEngineRefresh("New item")
        Tick(engine)
        Assert.Contains("<ScheduleID>1</ScheduleID>", File.ReadAllText(Folder & "Backup/schedule" & day & ".xml"))
        Assert.True(File.Exists(Folder & "Backup/parameters" & day & ".xml"))
        Assert.Contains("Backup of Schedule.xml Completed", HistoryRecords("History.xml").Select(Function(r) r.Element("Comment").Value))
        Assert.Equal("2", engine.NextRunID)
        Assert.Null(ScheduleField("2", "LastRun"))
        Assert.Empty(Smtp.Messages)

        WriteSchedule()
        ' With an empty schedule, refreshing leaves no next item, shown as "".
        engine.RefreshRunDate()
        engine.StopTimer()
        Assert.Equal("", engine.NextRunID)
    End Sub

    <Fact>
    Public Sub DueItemRunsOnTheTickUpdatesItsFieldsAndNotifies()
        ' Due is ten minutes before the current hour began, e.g. 13:50 when run at 14:37, so both
        ' items are already due on the first tick.
        Dim due = Today.AddHours(Now.Hour).AddMinutes(-10)
        ' Item 2's address is invalid, so it fails with "ERROR: Invalid to address" and sends the
        ' failure notice.
        WriteSchedule(MailItem("1", "a@example.com", due), MailItem("2", "not-an-address", due))
        Dim engine As New clsScheduleEngine With {.HistoryFile = Folder & "EngineHistory.xml"}
        engine.StartTimer()
        Tick(engine)
        engine.StopTimer()

        Assert.Equal("EMail message sent to a@example.com", ScheduleField("1", "LastRunMsg"))
        Assert.True(IsInternalDateTimeFormat(ScheduleField("1", "LastRun")))
        Assert.Equal("1", ScheduleField("1", "ProcessCount"))
        Assert.Equal("0", ScheduleField("1", "AverageProcessTime"))
        ' A Day(s) item with multiplier 1 moves its next run one day on from its due time, not
        ' from the time it ran.
        Assert.Equal(InternalDateTimeFormat(due.AddDays(1)), ScheduleField("1", "NextRun"))
        Assert.StartsWith("ERROR: Invalid to address", ScheduleField("2", "LastRunMsg"))
        Dim history = HistoryRecords("ScheduleHistory.xml")
        ' Both runs are logged, and the IDs are sorted because the order of the records is not
        ' fixed.
        Assert.Equal({"1", "2"}, history.Select(Function(r) r.Element("ID").Value).OrderBy(Function(i) i))
        Dim mails = Smtp.Messages
        ' {*Today} in the subject is expanded to today's date in dd-MMM-yyyy.
        Assert.Contains(mails, Function(m) m.Contains("<a@example.com>") And m.Contains("Sales for " & Today.ToString("dd-MMM-yyyy")))
        ' {=ScheduleName} in the success message is replaced by the item's name, "Mail 1".
        Assert.Contains(mails, Function(m) m.Contains("Notify Success Message for Schedule Item:1") And m.Contains("Item Mail 1 done"))
        Assert.Contains(mails, Function(m) m.Contains("Notify Failure Message for Schedule Item:2"))
    End Sub

    <Fact>
    Public Sub RemoteCommandFilesRunChangeAndLogAndAreDeleted()
        WriteSchedule(MailItem("1", "a@example.com", Now.AddDays(2)), MailItem("2", "b@example.com", Now.AddDays(2)))
        WriteFile("parameters.xml", "<ScheduleParameterDoc><ParameterRecord ParameterName=""Region"" ScheduleID=""2""><ParameterValue>North</ParameterValue></ParameterRecord></ScheduleParameterDoc>")
        WriteFile("attach.txt", "attached")
        ' Each file in Remote holds one command: run item 1 now, change item 2's EMailTo, set its
        ' Region to South, add a log line, and send a mail with Find/Replace applied to the body
        ' and a file attached.
        WriteFile("Remote\run.xml", "<Remote><RunNowID>1</RunNowID></Remote>")
        WriteFile("Remote\field.xml", "<Remote><GetRpt>2</GetRpt><EMailTo>c@example.com</EMailTo><SaveRpt>2</SaveRpt></Remote>")
        WriteFile("Remote\parm.xml", "<Remote><GetParmRptID>2</GetParmRptID><GetParm>Region</GetParm><ParmValue>South</ParmValue></Remote>")
        WriteFile("Remote\log.xml", "<NewLogEntry><LogReportID>2</LogReportID><LogText>Checked by hand</LogText></NewLogEntry>")
        WriteFile("Remote\mail.xml", "<cViewMAILDoc><To>d@example.com</To><Subject>Remote</Subject><Body>Dear NAME</Body>" &
                  "<Find>NAME</Find><Replace>Ann</Replace><Attach>" & Folder & "attach.txt</Attach></cViewMAILDoc>")
        Dim engine As New clsScheduleEngine With {.HistoryFile = Folder & "EngineHistory.xml"}
        engine.StartTimer()
        Tick(engine)
        engine.StopTimer()

        ' Each command file is deleted once it has been handled.
        Assert.Empty(Directory.GetFiles(Folder & "Remote"))
        Assert.Equal("EMail message sent to a@example.com", ScheduleField("1", "LastRunMsg"))
        Assert.Equal("c@example.com", ScheduleField("2", "EMailTo"))
        Assert.Contains("<ParameterValue>South</ParameterValue>", File.ReadAllText(Folder & "parameters.xml"))
        Dim comments = HistoryRecords("RemoteHistory.xml").Select(Function(r) r.Element("Comment").Value).ToList
        ' The run request is logged under the ID of the item it ran.
        Assert.Equal("1", HistoryRecords("RemoteHistory.xml").Single(Function(r) r.Element("Comment").Value = "Remote Request to Run Report").Element("ID").Value)
        Assert.Contains("Run Item Now on Server.  ScheduleID= 1", File.ReadAllText(Folder & "Web/Remote.html"))
        Assert.Contains("Remote Request to Modify EMailTo", comments)
        Assert.Contains("Checked by hand", comments)
        Assert.Contains(Smtp.Messages, Function(m) m.Contains("<d@example.com>") And m.Contains("Dear Ann") And m.Contains("attach.txt"))

        ' Two empty files are written first, so GetFiles gives real paths whose contents are then
        ' replaced: the first with a log entry, the second with a mail naming an HTML file that
        ' does not exist.
        WriteFile("Remote\a.xml", "")
        WriteFile("Remote\b.xml", "")
        Dim files = Directory.GetFiles(Folder & "Remote")
        File.WriteAllText(files(0), "<NewLogEntry><LogReportID>2</LogReportID><LogText>Done once</LogText></NewLogEntry>")
        File.WriteAllText(files(1), "<cViewMAILDoc><To>d@example.com</To><HTML-File>" & Folder & "missing.html</HTML-File></cViewMAILDoc>")
        ' ProcessFolder throws on the mail that names the missing file; the log entry's file is
        ' deleted, but the mail file stays.
        Assert.ThrowsAny(Of Exception)(Sub() Call New clsRemoteDoc().ProcessFolder(Nothing, Folder & "Remote"))
        Assert.Equal({files(1)}, Directory.GetFiles(Folder & "Remote"))
    End Sub
End Class
