' Runs the scheduling service: a 60-second timer calls TimerTick, which hands each tick to
' ProcessTrigger. ProcessTrigger makes the daily backup, rescans the schedule when asked or when
' due, handles remote requests and history, and then runs every item whose next run time has
' passed. RefreshRunDate reads schedule.xml to find the earliest NextRun and stores it in
' NextScheduleRun and NextRunID, which the trigger loop and the status page both read. StartTimer
' creates the shared report document and the timer and runs the "Scheduler Start" items, and
' StopTimer relies on that timer. Progress is published as HTML pages through SaveWebPage.
Imports System.Text
Imports CrystalDecisions.CrystalReports.Engine
Imports System.IO
Imports System.Timers
Imports System.Xml

Namespace AlraTro
Public Class clsScheduleEngine

    Inherits clsSettingDoc
    ''' <summary>
    ''' Created once in StartTimer and passed to every schedule item, event item and remote request,
    ''' so all of them share one report document.
    ''' </summary>
    Private crDoc As ReportDocument
    Private Timer As Timers.Timer
    ''' <summary>
    ''' TimerTick compares Started with Stopped. Until StopTimer runs, Stopped keeps its default
    ''' minimum value, which is earlier than Started, so ticks go ahead.
    ''' </summary>
    Private Started As DateTime
    Private Stopped As DateTime
    Public Busy As Boolean = False
    Public HistoryFile As String
    Public NextScheduleRun As DateTime
    Public NextRunID As String
    Public ScheduleItemCount As Integer
    ''' <summary>
    ''' Time at which a tick rescans the schedule. It is never more than an hour ahead and never
    ''' later than a pending NextScheduleRun.
    ''' </summary>
    Private RefreshDate As DateTime
    Public LastRefresh As DateTime
    Private HistoryDate As DateTime
    ''' <summary>
    ''' Both start a day in the past, so the first tick after startup makes a backup.
    ''' </summary>
    Private NextBackupDate As DateTime = Now.AddDays(-1)
    Private LastBackupDate As DateTime = Now.AddDays(-1)
    ''' <summary>
    ''' Held by a tick and by StopTimer, so the Stop event never runs beside a tick.
    ''' </summary>
    Private ReadOnly TickLock As New Object

    ''' <summary>
    ''' Finds the earliest NextRun in the schedule by rereading the file on every call. It is called
    ''' at start, after each processed item, and from ProcessTrigger when a reload is requested or
    ''' RefreshDate has passed.
    ''' </summary>
    Public Sub RefreshRunDate()
        Dim SD As New clsScheduleDoc
        Dim xList As XmlNodeList
        Dim xItem As XmlNode
        Dim dTime As DateTime
        Dim haveDateTime As Boolean
        If TraceCommon = "Service" Then
            TraceSave("Calculating New Run Date")
        End If

        SetBusy("Calculating the New Run Date")
        LastRefresh = Now
        SD.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")
        ScheduleItemCount = SD.RecordCount("ScheduleID")
        ' Three years ahead stands in for "nothing found", also when the schedule is empty. The
        ' strict comparison below keeps the first item in document order when several share the
        ' earliest time. NextRun values that are not in the internal date format are ignored.
        NextScheduleRun = Now.AddYears(3)    ' initial values
        NextRunID = ""
        If ScheduleItemCount > 0 Then
            ' GetElementsByTagName matches NextRun elements at any depth, and the ID is read from
            ' the same parent element as the winning time.
            xList = SD.xmlDoc.GetElementsByTagName("NextRun")
            If xList.Count > 0 Then
                For Each xItem In xList
                    If xItem.InnerText <> "" Then
                        haveDateTime = IsInternalDateTimeFormat(xItem.InnerText)
                        If haveDateTime Then
                            dTime = DateTimeExtract(xItem.InnerText)
                            If dTime < NextScheduleRun Then
                                ' found an item to process
                                NextScheduleRun = dTime
                                NextRunID = SearchForTag(xItem.ParentNode, "ScheduleID")
                            End If
                        End If
                    End If
                Next
            End If

        End If
        ' Example: at 08:15 with items due at 09:30 and 10:00, NextScheduleRun is 09:30 and
        ' RefreshDate becomes 09:15. If an item were due at 08:40 instead, RefreshDate would be
        ' pulled back to 08:40.
        RefreshDate = Now.AddHours(1)
        ' When no usable NextRun exists, the three-year value is replaced, so the status page and
        ' the tick both treat the next check as one hour away.
        If NextRunID = "" Then
            ' nothing scheduled, check again in an hour
            NextScheduleRun = Now.AddHours(1)
        Else
            If RefreshDate > NextScheduleRun Then
                RefreshDate = NextScheduleRun
            End If
        End If
        ClearBusy()
        SaveScheduleWebPage("Refresh of Schedule Timer")

        If TraceCommon = "Service" Then
            TraceSave("New Run Date Calculated as " & NextScheduleRun.ToString("dd-MMM-yyyy HH:mm") & " for ScheduleID=" & NextRunID)
            SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
        End If
    End Sub

    ''' <summary>
    ''' Runs every item whose ScheduleFrequency text equals EventName exactly, skipping those
    ''' without a ScheduleID. The status page is rewritten after each item.
    ''' </summary>
    Private Sub ProcessEvent(EventName As String)
        Dim SD As New clsScheduleDoc
        Dim ItemID As String
        Dim xList As XmlNodeList
        Dim xItem As XmlNode

        SD.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")
        xList = SD.GetNodeList("ScheduleFrequency")
        If xList.Count = 0 Then
            Exit Sub
        End If
        For Each xItem In xList
            If xItem.InnerText = EventName Then
                ItemID = SearchForTag(xItem.ParentNode, "ScheduleID")
                If ItemID <> "" Then
                    ' No next run time is calculated here, so an event item's NextRun is left as
                    ' the schedule file has it.
                    ProcessScheduleItem(crDoc, ItemID)
                    SaveScheduleWebPage("Processing Event: " & EventName)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Loads a fresh copy of the schedule and asks it to set the NextRun field of one item. The
    ''' loop in ProcessTrigger calls this before the item runs. Because RefreshRunDate rereads
    ''' schedule.xml, the loop only moves past the item if this update reaches the file.
    ''' </summary>
    Private Sub CalcNextRunTime(ID As String)
        Dim SD As New clsScheduleDoc
        SetBusy("Calculating Next Run time for " & ID)
        SD.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")
        SD.ProcessSetNextRunField(ID)
        ClearBusy()
    End Sub

    ''' <summary>
    ''' Loads the schedule and writes it straight back to the same path, so the file is rewritten
    ''' through SaveDoc.
    ''' </summary>
    Public Sub SaveScheduleFile()
        Dim SD As New clsScheduleDoc
        SD.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")
        SD.SaveDoc(SharedFolder() & "schedule.xml")
    End Sub

    ''' <summary>
    ''' The steps run in a set order. The run date is known before the start event items run, crDoc
    ''' exists before ProcessEvent needs it, and the timer is created last, so no tick can overlap
    ''' the startup work.
    ''' </summary>
    Public Sub StartTimer()
        ' just in case the service failed previously
        If TraceCommon = "Service" Then
            TraceSave("Starting Timer")
        End If
        ClearBusy()
        Started = Now
        RefreshDate = Now
        RefreshRunDate()
        If TraceCommon = "Service" Then
            TraceSave("Next Run Date Refreshed")
        End If
        crDoc = New ReportDocument
        ProcessEvent("Scheduler Start")
        SaveHistoryWebPage()
        If TraceCommon = "Service" Then
            TraceSave("History Web Page Saved")
        End If
        SavePlatformWebPage("Engine.html", "AlraTro Engine Platform Details")
        If TraceCommon = "Service" Then
            TraceSave("Platform Web Page Saved")
        End If
        HistoryDate = CheckHistory(False)
        SaveScheduleWebPage("Starting Schedule")
        If TraceCommon = "Service" Then
            TraceSave("Schedule Web Page Saved")
        End If

        ' The interval is in milliseconds, so this is one minute.
        Timer = New Timers.Timer(60000)
        AddHandler Timer.Elapsed, AddressOf TimerTick
        SaveHistory(HistoryFile, GetConfigTag("Platform", ""), "Engine", "", "", Now, Now, "Started", "", "")
        Timer.Enabled = True
        Timer.AutoReset = True
        If TraceCommon = "Service" Then
            TraceSave("Crystal Document Created")
            SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
        End If
    End Sub

    ''' <summary>
    ''' Any failure, including a timer that StartTimer never created, is caught and written to the
    ''' event log instead of being thrown to the caller.
    ''' </summary>
    Public Sub StopTimer()
        Try
            SyncLock TickLock
                If TraceCommon = "Service" Then
                    TraceSave("Stopping Timer")
                End If
                ' Once this is set, Stopped is at or after Started, and every later tick returns
                ' at once.
                Stopped = Now
                ' Stopped before the Stop event runs, and a running tick is waited for, so no tick can
                ' process the schedule at the same time.
                Timer.Enabled = False
                ProcessEvent("Scheduler Stop")
                SaveScheduleWebPage("Stopping Schedule")
                If TraceCommon = "Service" Then
                    TraceSave("Schedule Web Page Saved")
                End If

                SaveHistory(HistoryFile, GetConfigTag("Platform", ""), "Engine", "", "", Now, Now, "Stopped", "", "")
            End SyncLock

        Catch ex As Exception
            WriteEventError("AlraTro Engine", "Error on Service Stop=" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A tick that finds the engine stopped returns from inside the lock before the Try. That skips
    ''' the Finally, so the timer stays off.
    ''' </summary>
    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Processing can take longer than the 60 second interval. Disabling the timer keeps a
        ' second Elapsed call from starting while this one is still running. A failed tick turns
        ' it on again; a tick after StopTimer leaves it off and does nothing.
        Timer.Enabled = False
        SyncLock TickLock
            If Stopped >= Started Then Exit Sub
            Try
                ProcessTrigger()
            Finally
                Timer.Enabled = True
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Housekeeping runs first and on every tick: the backup, the schedule refresh, remote messages
    ''' and the history check. Schedule items run last, and only while the engine is not suspended.
    ''' </summary>
    Private Sub ProcessTrigger()
        Dim ScheduledItems As Integer = 0
        If Now >= NextBackupDate Then
            ProcessBackup()
        End If

        If EngineRefreshRequest() Then
            ' returns true if schedule file changed
            ' or certain setting changed 
            ' and the schedule will need to be reloaded
            RefreshRunDate()
        End If

        If Now >= RefreshDate Then
            ' time to refresh the schedule information
            RefreshRunDate()
        End If

        ' Remote requests use the same shared report document as scheduled items.
        If ServerMsgCount() > 0 Then
            ' look for other has been scheduled
            ProcessRemote(crDoc)
        End If

        ' check if the History Files contain items
        If Now >= HistoryDate Then
            HistoryDate = CheckHistory(False)
        End If

        ' Suspension holds back only the schedule items. The backup, refresh, remote and history
        ' steps above still run on every tick.
        If IsSuspended() Then
            Exit Sub
        End If

        If Now < NextScheduleRun Then
            ' waiting to run last item
            SaveScheduleWebPage("Checking Schedule. No action required")
            Exit Sub
        End If

        ' Due time reached but no item ID: the next check is pushed an hour ahead, so the page is
        ' not rebuilt as overdue on every tick.
        If NextRunID = "" Then
            ' No Schedule ID. No action to do
            NextScheduleRun = Now.AddHours(1)
            SaveScheduleWebPage("Checking Schedule.  No items scheduled")
            If TraceCommon = "Service" Then
                TraceSave("Nothing in Schedule to check")
            End If
            Exit Sub
        End If

        ' time to process an item or more
        Try
            ' Example: two items are both due at 09:00. The first gets its next run time and runs,
            ' RefreshRunDate then finds the second still due, and the loop runs again. An
            ' exception ends the loop for this tick and is written to Exception.html; any
            ' remaining due items wait for a later tick.
            Do While NextScheduleRun <= Now
                ' check if there is more than one item due on this
                ' time, in case several scheduleitems coincide
                If TraceCommon = "Service" Then
                    TraceSave("About to process schedule item " & NextRunID)
                    SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
                End If

                ' Counts processed items for the closing status message, including an item whose
                ' processing threw.
                ScheduledItems += 1
                SaveScheduleWebPage("Checking Schedule. Processing Item=" & NextRunID)
                CalcNextRunTime(NextRunID)
                ProcessScheduleItem(crDoc, NextRunID)
                RefreshRunDate()
            Loop
        Catch ex As Exception
            SaveWebPage("Exception.html", "Exception during ProcessTrigger", ex.Message & "</p>" & ex.StackTrace, False)
        End Try
        SaveHistoryWebPage()
        If TraceCommon = "Service" Then
            TraceSave("Saved History Web Page")
        End If
        SaveScheduleWebPage("Checking Schedule. " & ScheduledItems.ToString & " items processed")
        If TraceCommon = "Service" Then
            SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
        End If

    End Sub

    ''' <summary>
    ''' Builds the HTML status page from the engine's fields. Activity is matched exactly, so the
    ''' started, stopped and loaded lines appear only when the caller passes one of those exact
    ''' words.
    ''' </summary>
    Public Sub SaveScheduleWebPage(Activity As String)
        Dim strBuilder As New StringBuilder(3000)
        Dim ns() As String
        strBuilder.Append(Activity & "</br>")
        If IsSuspended() Then
            strBuilder.Append("Status: Suspended</br>")
        End If
        strBuilder.Append("Platform: " & GetConfigTag("Platform", "Suspended") & "</br>")
        Select Case Activity
            Case "Active", "Busy"
                strBuilder.Append("Service Started at " & Started.ToString("dd-MMM-yyyy HH:mm") & "</br>")
            Case "Suspended"
                strBuilder.Append("Service Stopped at " & Stopped.ToString("dd-MMM-yyyy HH:mm") & "</br>")
            Case "Load Complete"
                strBuilder.Append("Schedule Details loaded at " & Now.ToString("dd-MMM-yyyy HH:mm") & "</br>")
        End Select
        strBuilder.Append("</br>Items in Schedule: " & ScheduleItemCount.ToString & "</br>")
        If NextRunID = "" Then
            strBuilder.Append("No items set for next run. Will check again at " & NextScheduleRun.ToString("dd-MMM-yyyy HH:mm") & "</br>")
        Else
            ' A next run time already in the past is marked overdue, which happens while the item
            ' waits for the next tick or while the engine is suspended.
            If NextScheduleRun < Now Then
                ns = {"Next Item to Schedule: ", NextRunID, " at ", NextScheduleRun.ToString("dd-MMM-yyyy HH:mm"), " (OverDue)</br>"}
                strBuilder.Append(String.Concat(ns))
            Else
                ns = {"Next Item to Schedule: ", NextRunID, " at ", NextScheduleRun.ToString("dd-MMM-yyyy HH:mm"), "</br>"}
                strBuilder.Append(String.Concat(ns))
            End If
        End If
        strBuilder.Append("Schedule timers refreshed at: " & LastRefresh.ToString("dd-MMM-yyyy HH:mm") & "</br>")
        strBuilder.Append("Schedule timers next refresh due at: " & RefreshDate.ToString("dd-MMM-yyyy HH:mm") & "</br>")
        strBuilder.Append("Backup previously done at: " & LastBackupDate.ToString("dd-MMM-yyyy HH:mm") & "</br>")
        strBuilder.Append("Backup will next occur at: " & NextBackupDate.ToString("dd-MMM-yyyy HH:mm") & "</br>")
        ' Hides the line while HistoryDate still has its unset default value.
        If HistoryDate.Year > 2000 Then
            strBuilder.Append("History Files will next be processed at: " & HistoryDate.ToString("dd-MMM-yyyy HH:mm") & "</br>")
        End If
        SaveWebPage("Schedule.html", "AlraTro Explorer Schedule Details", strBuilder.ToString, False)
    End Sub

    ''' <summary>
    ''' Rebuilds History.html from ScheduleHistory.xml on each call. It is called at start and after
    ''' every tick that reaches the processing loop.
    ''' </summary>
    Private Sub SaveHistoryWebPage()
        Dim HP As New clsHistoryProcessing
        Dim History As String
        History = HP.BuildHistoryHTML(SharedFolder() & "ScheduleHistory.xml", False)
        SaveWebPage("History.html", "Schedule History", History, False)
    End Sub

    ''' <summary>
    ''' Copies schedule.xml and parameters.xml into the Backup folder under the shared folder. The
    ''' next backup is set to the following midnight before any copy is made, so a copy that fails
    ''' is not retried until the next day.
    ''' </summary>
    Private Sub ProcessBackup()
        Dim tDir As String = SharedFolder() & "Backup\"
        Dim SourceFile, TargetFile, SourceSettings, TargetSettings As String
        SourceFile = SharedFolder() & "schedule.xml"
        SourceSettings = SharedFolder() & "parameters.xml"

        ' Names carry only the day of the month, so there are at most 31 of each. A file for that
        ' day written today is left as it is and the method returns; an older one is replaced.
        TargetFile = tDir & "schedule" & Today.ToString("dd") & ".xml"
        TargetSettings = tDir & "parameters" & Today.ToString("dd") & ".xml"
        If TraceCommon = "Service" Then
            TraceSave("Processing Backup")
        End If

        ' Example: a backup at 14:20 on the 5th writes schedule05.xml and parameters05.xml and
        ' sets the next backup for midnight at the start of the 6th.
        NextBackupDate = Today.AddDays(1)
        LastBackupDate = Now
        If Directory.Exists(tDir) = False Then
            Directory.CreateDirectory(tDir)
            SaveHistory(SharedFolder() & "History.xml", "AlraTro Engine", "Backup", "Directory", tDir, Now, Now, "Backup Folder Created", "", "")
        End If
        ' This early return also skips the parameters copy and the closing trace.
        If File.Exists(TargetFile) AndAlso File.GetLastWriteTime(TargetFile).Date = Today Then
            Exit Sub
        End If
        If File.Exists(SourceFile) Then
            File.Copy(SourceFile, TargetFile, True)
            SaveHistory(SharedFolder() & "History.xml", "AlraTro Engine", "Backup", "Save Schedule", TargetFile, Now, Now, "Backup of Schedule.xml Completed", "", "")
        End If

        ' A parameters backup already written today is kept, and the method returns before the
        ' closing trace.
        If File.Exists(TargetSettings) AndAlso File.GetLastWriteTime(TargetSettings).Date = Today Then
            Exit Sub
        End If
        If File.Exists(SourceSettings) Then
            File.Copy(SourceSettings, TargetSettings, True)
            SaveHistory(SharedFolder() & "History.xml", "AlraTro Engine", "Backup", "Save Parameters", TargetSettings, Now, Now, "Backup of Parameter.xml Completed", "", "")
        End If
        If TraceCommon = "Service" Then
            TraceSave("Processing Backup Completed")
            SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
        End If
    End Sub
End Class
End Namespace
