' Keeps a queue of scheduled jobs as XML records and runs them: Crystal reports, mail messages,
' disk commands, external programs and clusters of other items. Each run goes through ProcessItem,
' which marks the item as current, passes the work by application type from ProcessDetail to one
' handler, then records timing, writes history, sends notices and rewrites a status web page.
' Handlers return a message string, and a leading "ERR" is the only sign of failure that
' ProcessNotify and ProcessCluster check. Report parameter names and values live apart from the
' schedule, in a parameters.xml file in the shared folder, keyed by schedule ID. The last-run
' fields and CurrentlyProcessing are shared state that the status page reads.
Imports System.IO
Imports System.Xml
Imports CrystalDecisions.CrystalReports.Engine

Namespace AlraTro
''' <summary>
''' Schedule records are ScheduleRecord elements keyed by a ScheduleID child. Reads and writes go
''' through the inherited GetField, SaveField, LoadDoc and SaveDoc against xmlFile.
''' </summary>
Public Class clsScheduleDoc
    Inherits clsRecordDoc

    ' Sub class to hold Schedule Queue

    Public LineCounter As Integer = 0    ' Number of lines sent out e.g. emails
    ''' <summary>
    ''' Passed with LineCounter as the unit label for the history count.
    ''' </summary>
    Public LineMeasure As String = ""           ' What a line means.
    ''' <summary>
    ''' Set by ProcessItem from ProcessDetail's result and shown by SaveProcessingWebPage as the
    ''' previous item's message.
    ''' </summary>
    Public ProcessResult As String = ""             ' Result of last process
    ''' <summary>
    ''' Set by ProcessNotify at the end of each run. SaveProcessingWebPage shows the previous-item
    ''' block only while this is non-empty.
    ''' </summary>
    Public LastProcessID As String = ""             ' item for persistant global
    ''' <summary>
    ''' Set together with LastProcessID and printed on the status page as dd-MMM-yyyy HH:mm.
    ''' </summary>
    Public LastProcessDate As Date          ' Date and time of last process date and time
    Public LastProcessName As String                    ' Name of last processed item
    Public LastFrequency As String              ' Frequency for last item
    ''' <summary>
    ''' Each destination branch writes a readable summary here, such as the output path or a
    ''' no-records note. The status page shows it.
    ''' </summary>
    Public LastDestination As String                    ' Destination for last item

    ''' <summary>
    ''' Holds an ID only while ProcessDetail is running a handler, so the status page written during
    ''' the run shows it. ProcessItem clears it before the final page is written.
    ''' </summary>
    Public CurrentlyProcessing As String = ""

    ''' <summary>
    ''' Shared parameter holder. LoadCrystalParameters fills it, and the notify and email address
    ''' expansion hand it to ProcessFields. The methods that declare a local xParms do not touch it.
    ''' </summary>
    Private xParms As New clsReportParameters

#Region "Maintenance for Document"

    ' Add in new record
    Public Function AddItem(ByVal ItemName As String, ByVal Application As String, ByVal Workgroup As String) As String
        ' The ID is taken before any field is saved, so all of the SaveField calls below create or
        ' extend the same new record.
        Dim NewID As String = NewItemID().ToString
        SaveField("Schedule", "ScheduleRecord", "ScheduleID", NewID, "Application", Application)
        ' Crystal reports and processes keep the full path in ScheduleFile and the bare name as
        ' ScheduleName. For example, "Sales.rpt" becomes "Sales".
        If Application = "Crystal Report" Then
            SaveField("Schedule", "ScheduleRecord", "ScheduleID", NewID, "ScheduleFile", ItemName)
            SaveField("Schedule", "ScheduleRecord", "ScheduleID", NewID, "ScheduleName", Path.GetFileNameWithoutExtension(ItemName))
            If Workgroup <> "" Then SaveField("Schedule", "ScheduleRecord", "ScheduleID", NewID, "WorkGroup", Workgroup)
            ' Seeds parameters.xml with this report's parameter names, with empty values, under
            ' the new ID, so they can be edited before the first run.
            LoadCrystalParameters(NewID, ItemName)
        ElseIf Application = "Process" Then
            SaveField("Schedule", "ScheduleRecord", "ScheduleID", NewID, "ScheduleFile", ItemName)
            SaveField("Schedule", "ScheduleRecord", "ScheduleID", NewID, "ScheduleName", Path.GetFileNameWithoutExtension(ItemName))
            If Workgroup <> "" Then SaveField("Schedule", "ScheduleRecord", "ScheduleID", NewID, "WorkGroup", Workgroup)
        Else
            ' Any other application stores the given text as the display name only, with no file.
            SaveField("Schedule", "ScheduleRecord", "ScheduleID", NewID, "ScheduleName", ItemName)
        End If
        ' Only this call persists the new record. The SaveField calls above only change the
        ' in-memory document.
        SaveDoc(xmlFile)
        Return NewID
    End Function

    ''' <summary>
    ''' Replaces the shared xParms with a new, empty instance, dropping any names loaded by an
    ''' earlier LoadCrystalParameters call.
    ''' </summary>
    Public Sub CreateParameterDoc(ByVal myDoc As ReportDocument)

        xParms = New clsReportParameters

    End Sub

    ' Get Next Document ID
    Private Function NewItemID() As Integer
        'Get the highest id and return ID + 1
        Dim xNodes As XmlNodeList
        Dim xNode As XmlNode
        Dim CurrentID As Integer
        ' Returns one more than the largest ScheduleID in the document. For IDs 3, 7 and 5, the
        ' loop raises MaxID to 4, then 8, and 5 does not change it, so the result is 8.
        Dim MaxID As Integer = 1     ' Min number for ID
        xNodes = xmlDoc.GetElementsByTagName("ScheduleID")
        If xNodes.Count = 0 Then Return 1
        ' Each ScheduleID text must convert with CInt. The search runs over the whole document,
        ' not over one record.
        For Each xNode In xNodes
            CurrentID = CInt(xNode.InnerText)
            If CurrentID >= MaxID Then MaxID = CurrentID + 1
        Next
        Return MaxID
    End Function

    ' Remove an Item and the associated parameters
    Public Sub RemoveItem(ByVal ItemID As String)
        ' The schedule record and its parameter entries are stored in separate files, so both must
        ' be removed to leave no entries keyed by the old ID.
        RemoveRecord("Schedule", "ScheduleID", ItemID)
        RemoveParameters(ItemID)
    End Sub
    Private Sub RemoveParameters(ByVal ItemID As String)
        ' This local holder shadows the class field, so the shared xParms is left as it was.
        Dim xParms As New clsReportParameters
        xParms.LoadDoc(SharedFolder() & "parameters.xml", "ScheduleParameterDoc")
        xParms.RemoveParametersFromReport("ScheduleParameterDoc", ItemID)
    End Sub

#End Region

#Region "Maintenance of Parameters"
    Public Sub LoadCrystalParameters(ByVal Id As String, ByVal ReportFileName As String)
        'Add in initial parameters (empty values)
        Dim myDoc As New ReportDocument
        ' A fresh ReportDocument is passed with the file name, and the parameter names are read
        ' from that file into the shared xParms.
        xParms.LoadNamesFromReportFile(myDoc, ReportFileName)
        ' Writes the names into the ScheduleParameterDoc root of parameters.xml, keyed by the
        ' schedule ID.
        xParms.SaveAllParametersInDoc(SharedFolder() & "parameters.xml", "ScheduleParameterDoc", Id)
    End Sub

    ' Prepare a list of parameters for the manual run GUI

    Public Function ParameterList(ByVal ScheduleID As String) As String()

        ' Append individual line values into a string with divider |
        Dim xParms As New clsRecordDoc
        ' This local xmlFile and the local xParms shadow the inherited members, so the schedule
        ' document and its save target stay untouched.
        Dim xmlFile As String
        Dim ParameterString As String = ""
        xmlFile = SharedFolder() & "parameters.xml"
        xParms.LoadDoc(xmlFile, "ScheduleParameterDoc")

        'Fetch the parameters for this schedule item 
        Dim xNodes As XmlNodeList
        Dim xNode As XmlNode
        ' Every ParameterID in the parameter file is scanned. The values of all schedule items are
        ' stored there, mixed together.
        xNodes = xParms.xmlDoc.GetElementsByTagName("ParameterID")

        ' Check if there are no values and force empty list
        If xNodes.Count = 0 Then Return Split(ParameterString, "|")

        ' Entries whose ExtractPrefix by ":" equals ScheduleID contribute their ExtractSuffix. The
        ' results are joined with "|" so that Split returns one element per matching entry, in
        ' document order.
        For Each xNode In xNodes
            ' cycle through to add in a | seperator (to prevent empty sub string)
            If ExtractPrefix(xNode.InnerText, ":") = ScheduleID Then
                If ParameterString = "" Then
                    ParameterString = ExtractSuffix(xNode.InnerText, ":")
                Else
                    ParameterString = ParameterString & "|" & ExtractSuffix(xNode.InnerText, ":")
                End If
            End If
        Next

        ' When nothing matched, ParameterString is still empty, and Split returns a one-element
        ' array holding an empty string rather than an empty array.
        Return Split(ParameterString, "|")

    End Function
#End Region

#Region "Schedule Processing"

    ''' <summary>
    ''' Clusters call this method again for each member item, with the cluster's ID as ClusterID.
    ''' Each member therefore gets the full marking, statistics and notify steps of its own.
    ''' </summary>
    Public Function ProcessItem(ByRef crDoc As ReportDocument, ByVal ItemID As String, ByVal ClusterID As String) As String

        ' Process a schedule item - returns the result of the processing in msg
        ' This routine is either: called from the command line asynchronously for 'Run Now' as elapsed time -> 
        ' or applied from the interactive directly by the service, as asynchronous

        Dim StartTime As Date = Now()
        If TraceCommon = "Service" Then 'TraceOutput
            TraceSave("ProcessItem: " & ItemID)
            SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
        End If

        ' Writes the Current.<ID> marker file before any work starts. Other processes can see it
        ' through the shared folder.
        SetCurrent(ItemID)
        ProcessResult = ProcessDetail(crDoc, ItemID, ClusterID)
        ' Cleared before the statistics and notify steps, so the page written below lists this
        ' item as previous rather than current.
        CurrentlyProcessing = ""
        ' Run time is measured from the StartTime captured above to the moment after ProcessDetail
        ' returns, so the trace writes are included.
        ProcessUpdateFields(ItemID, StartTime, Now(), ProcessResult)
        ' ProcessNotify sets LastProcessID and LastProcessDate. It must run before
        ' SaveProcessingWebPage, or the page would still describe the earlier item.
        ProcessNotify(ItemID, StartTime, ProcessResult)
        ' Removing the marker last means Current.<ID> exists for the whole run, including the
        ' statistics and mail steps.
        SaveProcessingWebPage()
        SetCurrent("") ' Remove current item

        Return ProcessResult

    End Function

    ''' <summary>
    ''' Called by ProcessItem. Any exception raised while reading fields or inside a handler becomes
    ''' an "ERROR: " message instead of being thrown to the caller.
    ''' </summary>
    Public Function ProcessDetail(ByRef crDoc As ReportDocument, ByVal ItemID As String, ByVal ClusterID As String) As String
        'Process a schedule item to the output destination
        Dim ScheduleFile As String
        Dim MappedDrive As String
        Dim Msg As String
        Dim Application As String
        If TraceCommon = "Service" Then
            TraceSave("ProcessDetail: " & ItemID)
            SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
        End If
        Try
            Application = GetField("ScheduleID", ItemID, "Application", "")
            ' Set before the drive mapping and the page write below, so the status page shows this
            ' item while its handler runs.
            CurrentlyProcessing = ItemID

            ' Check for and map drive if required
            MappedDrive = GetField("ScheduleID", ItemID, "MappedDrive", "")
            ' MappedDrive holds the arguments that follow "Use" on the net command line.
            If MappedDrive <> "" Then
                Try
                    ' Process.Start only launches the command and does not wait for it. Only a
                    ' failure to start is caught here, and it stops the item with an ERROR
                    ' message.
                    Process.Start("Net", "Use " & MappedDrive)
                Catch ex As Exception
                    Msg = "ERROR while creating mapped drive: " & ex.Message
                    Return Msg
                End Try
            End If

            SaveProcessingWebPage()

            ' The Application field chooses the handler. Each handler returns its own status
            ' string.
            Select Case Application
                Case "Crystal Report"
                    Msg = ProcessCrystal(crDoc, ItemID, ClusterID)
                Case "Mail Message"
                    Msg = ProcessMailMessage(ItemID, ClusterID)
                Case "Disk Command"
                    Msg = ProcessFileCommand(ItemID, ClusterID)
                Case "Cluster"
                    Msg = ProcessCluster(crDoc, ItemID)
                Case "Process"
                    ScheduleFile = GetField("ScheduleID", ItemID, "ScheduleFile", "")
                    Msg = ProcessFile(ItemID, ScheduleFile)
                ' Unknown types return text without the "ERR" prefix, so ProcessNotify treats them
                ' as successful runs.
                Case Else
                    Msg = "Processing " & Application & " currently not available"
            End Select
        Catch ex As Exception
            Msg = "ERROR: " & ex.Message
        End Try
        Return Msg

    End Function


    ''' <summary>
    ''' Adds this run to the item's counters, stores the last-run time and message, and saves the
    ''' document. SetBusy and ClearBusy bracket the work.
    ''' </summary>
    Private Sub ProcessUpdateFields(ByVal Id As String, ByVal Startdt As Date, ByVal Finishdt As Date, ByVal ResultMsg As String)

        SetBusy("Updating Fields after Processing " & Id)

        ' Reloads the schedule file first, so the fields saved below are written over the copy
        ' currently on disk, not over an older copy in memory.
        LoadDoc(xmlFile, RootNode)

        ' Calculate processing time stats
        Dim TimeNum As Long = DateDiff(DateInterval.Second, Startdt, Finishdt)
        ' Although the variable is named LastAverage, it reads the running total of seconds,
        ' TotalProcessTime. Missing or non-numeric counters start again from the current run.
        Dim LastAverage As String = GetField("ScheduleID", Id, "TotalProcessTime", "0")
        Dim LastCount As String = GetField("ScheduleID", Id, "ProcessCount", "0")
        Dim NewCount As Integer
        ' For example, with a stored ProcessCount of 2, TotalProcessTime of 30 and a run of 12
        ' seconds, NewCount becomes 3, TotalTime becomes 42 and the saved average becomes 14.
        If IsNumeric(LastCount) Then
            NewCount = CInt(LastCount) + 1
        Else
            NewCount = 1
        End If
        ' The new count is saved before the average is worked out, so the count and the total
        ' always move together.
        SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "ProcessCount", NewCount.ToString)
        Dim TotalTime As Long
        ' TotalTime is held as a whole number of seconds, because DateDiff by second truncates any
        ' part second.
        If IsNumeric(LastAverage) Then
            TotalTime = CLng(LastAverage) + TimeNum
        Else
            TotalTime = TimeNum
        End If
        Dim AverageTime As Double

        ' Prevent a zero divide error
        If NewCount = 0 Then
            AverageTime = 0
        Else
            ' The average is rounded to two places. For example, a total of 10 over 3 runs gives
            ' 3.33.
            AverageTime = Math.Round(TotalTime / NewCount, 2)
        End If
        SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "TotalProcessTime", TotalTime.ToString)
        SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "AverageProcessTime", AverageTime.ToString)

        'Save latest run time
        SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "LastRun", InternalDateTimeFormat(Finishdt))
        ' The result message is stored as given, so an "ERROR" result is kept as the item's
        ' last-run message.
        SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "LastRunMsg", ResultMsg)
        SaveDoc(xmlFile)
        ClearBusy()

    End Sub

    ' Set Next Run Time 
    Public Sub ProcessSetNextRunField(ByVal Id As String)
        ' Works out the next run time from the frequency settings and stores it in NextRun. A
        ' blank NextRun means the item is not scheduled again.
        Dim oReportNext As New clsReportNextRun
        Dim Formula As String = ""
        Dim Freq As String = ""
        Dim Mult As String
        Dim LastRunTime As String

        ' Reloads the schedule file so that the frequency settings are current before the next
        ' time is derived.
        LoadDoc(xmlFile, RootNode)

        ' A record with no ScheduleFrequency is treated as "Not Scheduled".
        Freq = GetField("ScheduleID", Id, "ScheduleFrequency", "Not Scheduled")

        ' Overload Check
        Mult = GetField("ScheduleID", Id, "FrequencyMultiplier", "1")
        ' A blank multiplier is replaced by "1" and written back. It reaches disk with whichever
        ' SaveDoc call below runs.
        If Mult = "" Then
            Mult = "1"
            SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "FrequencyMultiplier", "1")
        End If

        ' The next run is derived from the previous scheduled NextRun, not from the time the run
        ' finished.
        LastRunTime = GetField("ScheduleID", Id, "NextRun", "")
        ' A "Once" item is turned into "Not Scheduled" after it runs. The next branch uses a
        ' substring search of the list text, so any Freq found inside it, such as "Scheduler
        ' Stop", also clears NextRun.
        If Freq = "Once" Then
            SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "NextRun", "")
            SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "ScheduleFrequency", "Not Scheduled")
            SaveDoc(xmlFile)

        ElseIf "Scheduler Start,Scheduler Stop,Not Scheduled".IndexOf(Freq) >= 0 Then
            SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "NextRun", "")
            SaveDoc(xmlFile)

        Else
            ' Fixed intervals use the frequency name and CInt of the multiplier. Only the
            ' frequencies checked below need extra data.
            oReportNext.Clear()
            oReportNext.ReportFrequency = Freq
            oReportNext.FreqTimes = CInt(Mult)

            ' Days of Week reads the DaysOfWeek field as the formula.
            If oReportNext.ReportFrequency = "Days of Week" Then
                Formula = GetField("ScheduleID", Id, "DaysOfWeek", "")
            End If

            ' Both month-based frequencies take their formula from the DaysOfMonth field.
            If Freq = "Days of Month" Or Freq = "Working Days of Month" Then
                Formula = GetField("ScheduleID", Id, "DaysOfMonth", "")
            End If

            ' A custom calendar passes a calendar file instead of a formula.
            If Freq = "Custom Calendar" Then
                oReportNext.CustomCalendarFile = GetField("ScheduleID", Id, "CustomCalendar", "")
            End If

            Dim NewRunDate As Date
            ' The stored NextRun text is parsed before the calculator moves it forward.
            NewRunDate = DateTimeExtract(LastRunTime)
            NewRunDate = oReportNext.CalcReportNewRunTime(NewRunDate, Formula)

            ' A result year before 2000 is treated as no valid next time, and NextRun is cleared.
            If NewRunDate.Year < 2000 Then
                SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "NextRun", "")
            Else
                SaveField("Schedule", "ScheduleRecord", "ScheduleID", Id, "NextRun", InternalDateTimeFormat(NewRunDate))
            End If
            SaveDoc(xmlFile)
        End If

    End Sub
#End Region

#Region "Schedule Processing Services"
    ' All processing routines follow a common format 
    ' Name is ProcesName(CrystalID, ItemID)
    ' Each routine returns a status result message.

    Private Sub ProcessNotify(ByVal ItemID As String, ByVal StartTime As Date, ByVal StatusMsg As String)
        ' Add history detail and send out notify messages
        Dim ScheduleName As String
        ' Writes one history entry per run to ScheduleHistory.xml in the shared folder. Notice
        ' mail is then chosen by the first three characters of the status.
        Dim NotifyFailureTo As String
        Dim NotifySuccessTo As String
        Dim NotifyMessage As String

        ' The schedule name is read so the history entry shows it next to the ID.
        ScheduleName = GetField("ScheduleID", ItemID, "ScheduleName", "")
        ' The end time is Now, so the history covers the statistics update as well as the run.
        SaveHistory(SharedFolder() & "ScheduleHistory.xml", "AlraTro Scheduler", "Schedule", ItemID, ScheduleName, StartTime, Now, StatusMsg, LineCounter.ToString, LineMeasure)

        ' The comparison ignores case, so "ERROR:" and "Error Sending Message" both take the
        ' failure branch. Messages such as "Cannot find file=" do not.
        If StatusMsg.Substring(0, 3).ToUpper = "ERR" Then
            'Send Notification on Failure
            NotifyFailureTo = GetField("ScheduleID", ItemID, "Notify-Fail", "")
            ' In the failure branch the recipient list is expanded through ProcessFields, and the
            ' message is sent as stored.
            NotifyFailureTo = ProcessFields(NotifyFailureTo, ItemID, xParms, "", "")
            If NotifyFailureTo <> "" Then
                NotifyMessage = GetField("ScheduleID", ItemID, "Notify-FailMessage", "")
                'email
                SendMessage("", NotifyFailureTo, "", "", "Notify Failure Message for Schedule Item:" & ItemID, NotifyMessage, "", False)
            End If
        Else
            'Send Notification on Successful run
            NotifySuccessTo = GetField("ScheduleID", ItemID, "Notify-Success", "")
            ' In the success branch the recipient is used as stored, and only the message text is
            ' expanded.
            If NotifySuccessTo <> "" Then
                NotifyMessage = GetField("ScheduleID", ItemID, "Notify-SuccessMessage", "")
                NotifyMessage = ProcessFields(NotifyMessage, ItemID, xParms, "", "")
                'email
                SendMessage("", NotifySuccessTo, "", "", "Notify Success Message for Schedule Item:" & ItemID, NotifyMessage, "", False)
            End If
        End If

        'Set up details for console message
        LastProcessID = ItemID
        ' Together with LastProcessID, this marks the run as finished for the status page.
        LastProcessDate = Now

    End Sub

    ' Crystal Report Processing

    Private Function ProcessCrystal(ByRef crDoc As ReportDocument, ByVal ItemID As String, ByVal ClusterID As String) As String
        ' Loads and runs one Crystal report, then sends it to disk, email, a printer or burst
        ' output. The Destination field chooses which.
        Dim Msg As String

        '1. Load report definition file
        Dim ScheduleFile As String
        Dim ItemParameters As New clsReportParameters
        Dim Destination As String = ""
        Dim SaveRetainedData As Boolean
        Dim OutputFile As String
        Dim OutputFormat As String
        Dim OutputPrinter As String
        Dim XTagFile As String
        Dim CTagFile As String
        Dim Timezone As String
        Dim EMailTo As String
        Dim EMailCC As String
        Dim EMailBCC As String
        Dim EMailFrom As String
        Dim EMailSubject As String
        Dim EMailMessage As String
        Dim EMailAttach As String
        Dim EMailHavingRecs As Boolean
        Dim NoRecords As String
        Dim NoRecordsNotifyMsg As String
        Dim NoRecordsNotifyTo As String
        Dim InBody As String
        Dim EMailHTMLFiles As String
        Dim EMailHTML As String
        Dim EMailisHTML As Boolean
        Dim ModifyRecordSelection As String
        Dim ModifyGroupSelection As String
        Dim ModifyDataSelection As String

        ' Bursting
        Dim BurstOn As String
        Dim strFrom As String
        Dim strTo As String

        ' All settings are read before the report is loaded, so a bad value shows up only when
        ' that setting is used.
        ScheduleFile = GetField("ScheduleID", ItemID, "ScheduleFile", "")
        Destination = GetField("ScheduleID", ItemID, "Destination", "")
        OutputFile = GetField("ScheduleID", ItemID, "OutputFile", "")
        OutputFormat = GetField("ScheduleID", ItemID, "OutputFormat", "")
        OutputPrinter = GetField("ScheduleID", ItemID, "Printer", "")
        XTagFile = GetField("ScheduleID", ItemID, "TagFile", "")    ' If the item has a list of tags
        ' The tag file is read from the record named by ClusterID, so a cluster can supply tags to
        ' every member report.
        CTagFile = GetField("ScheduleID", ClusterID, "TagFile", "") ' If the Cluster has a list of tags
        Timezone = GetField("ScheduleID", ItemID, "Timezone", "")    'Specific Time Zone for this schedule item only

        ' Each Modify field must be exactly "Yes" for its formula to replace the one in the
        ' report.
        ModifyRecordSelection = GetField("ScheduleID", ItemID, "ModifyRecordSelection", "No")
        ModifyGroupSelection = GetField("ScheduleID", ItemID, "ModifyGroupSelection", "No")
        ModifyDataSelection = GetField("ScheduleID", ItemID, "ModifyDataSelection", "No")
        Msg = ""
        BurstOn = ""
        EMailHTMLFiles = ""
        EMailAttach = ""
        SaveRetainedData = True

        ' The default, "Send Empty Report", mails the report even when it returns no records.
        NoRecords = GetField("ScheduleID", ItemID, "NoRecords", "Send Empty Report")
        NoRecordsNotifyTo = GetField("ScheduleID", ItemID, "NoRecordsNotifyTo", "")
        NoRecordsNotifyMsg = GetField("ScheduleID", ItemID, "NoRecordsNotifyMessage", "")
        EMailHTML = GetField("ScheduleID", ItemID, "HTMLOptions", "One Page")
        InBody = GetField("ScheduleID", ItemID, "InBody", "")

        ' A stored "True" sets the local flag to False. The report then runs on its saved data,
        ' with no database login, no formula changes and no parameters.
        Dim GetSaveData As String = GetField("ScheduleID", ItemID, "SaveRetainedData", "")
        If GetSaveData = "True" Then SaveRetainedData = False

        If TraceCommon = "Service" Then
            TraceSave("ProcessCrystal: " & ItemID)
            SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
        End If

        'Combine Tags for report 
        If CTagFile <> "" Then
            ' Cluster tags come first and item tags are appended after a ";". For example, cluster
            ' "c.tag" and item "i.tag" give "c.tag;i.tag".
            If XTagFile = "" Then
                XTagFile = CTagFile
            Else
                XTagFile = CTagFile & ";" & XTagFile
            End If
        End If

        Try
            ' Loaded into the caller's ReportDocument, which is passed ByRef and shared across
            ' cluster members and bursting.
            crDoc.Load(ScheduleFile)

            '2. Set report parameters 
            '   2a. set up database connections
            If SaveRetainedData Then
                ' Saved data is refreshed before the login, so the report runs against live data.
                If crDoc.HasSavedData Then crDoc.Refresh()
                ' Connection details come from database.xml in the shared folder.
                LoginToDatabase(crDoc, SharedFolder() & "database.xml")
                If TraceCommon = "Service" Then
                    TraceSave("Database Login Completed")
                    SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
                End If

                ' The replacement formulas are set after the login and before the parameters, so
                ' they apply to the refreshed run.
                If ModifyRecordSelection = "Yes" Then
                    crDoc.DataDefinition.RecordSelectionFormula = GetField("ScheduleID", ItemID, "NewRecordSelection", "")
                End If

                If ModifyGroupSelection = "Yes" Then
                    crDoc.DataDefinition.GroupSelectionFormula = GetField("ScheduleID", ItemID, "NewGroupSelection", "")
                End If

                If ModifyDataSelection = "Yes" Then
                    crDoc.DataDefinition.SavedDataSelectionFormula = GetField("ScheduleID", ItemID, "NewDataSelection", "")
                End If

                '   2b. Set report parameters
                ItemParameters.LoadNamesFromDoc(crDoc)
                ' Names come from the loaded report and values from parameters.xml for this item.
                ' LoadParameter then applies them with the tags and the time zone.
                ItemParameters.LoadValuesFromXML(SharedFolder() & "parameters.xml", "ScheduleParameterDoc", ItemID)
                LoadParameter(crDoc, ItemID, ItemParameters, XTagFile, Timezone)

                If TraceCommon = "Service" Then
                    TraceSave("Parameter Load Completed")
                    TraceSave("Processing Report to " & Destination)
                    SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
                End If

            Else
                If TraceCommon = "Service" Then
                    TraceSave("Use Saved Data is Assigned")
                    TraceSave("No Database Login or Report Parameters are set")
                    SaveWebPage("ServiceTrace.html", "Service Trace Run", TraceString.ToString, False)
                End If
            End If

            ' EMailFrom stays empty unless the EMail branch reads it, so the no-records notice can
            ' go out with an empty sender.
            EMailFrom = ""
            EMailHavingRecs = False
            EMailSubject = GetField("ScheduleID", ItemID, "EMailSubject", "")
            EMailMessage = GetField("ScheduleID", ItemID, "EMailMessage", "")

            ' Check for output to Disk
            Select Case Destination
                ' Email output is always exported to disk first. The mail branch sends or reads
                ' that same file.
                Case "Disk", "EMail"

                    ' The output path may contain fields that ProcessFields expands from this
                    ' item's parameters, tags and time zone before any folder is built.
                    OutputFile = ProcessFields(OutputFile, ItemID, ItemParameters, XTagFile, Timezone)
                    ' BuildFolder and the images folder created below are both prepared before the
                    ' export, so HTML output has a place for its images.
                    BuildFolder(OutputFile)

                    'Must create image folder is HTML

                    Dim BaseDir2 As String = Path.GetDirectoryName(OutputFile)
                    CreateEmptyFolder(BaseDir2 & "\images\", "*.*")

                    ' The export result becomes the item message unless the mail steps replace it.
                    Msg = ExportReportToDisk(crDoc, OutputFile, OutputFormat)
                    ' A failed export is not mailed.
                    If Left(Msg, 6) = "ERROR:" Then Return Msg


                    ' The plain export destination is recorded here. The mail branch overwrites it
                    ' with the recipient.
                    LastDestination = OutputFile

                    If Destination = "EMail" Then
                        Try
                            ' HasRecords is read inside its own Try, because an exception there is
                            ' treated as having no records rather than failing the item.
                            If crDoc.HasRecords Then EMailHavingRecs = True
                        Catch e As Exception
                            EMailHavingRecs = False
                        End Try

                        EMailTo = GetField("ScheduleID", ItemID, "EMailTo", "")
                        ' The address fields are expanded with the shared xParms, while the
                        ' subject and body use ItemParameters.
                        EMailTo = ProcessFields(EMailTo, ItemID, xParms, XTagFile, Timezone)
                        ' Only the To address is checked with False. The CC, BCC and sender checks
                        ' pass True.
                        If InvalidEmail(EMailTo, False) Then Return "ERROR: Invalid Email Address=" & EMailTo
                        EMailCC = GetField("ScheduleID", ItemID, "EMailCC", "")
                        EMailCC = ProcessFields(EMailCC, ItemID, xParms, XTagFile, Timezone)
                        If InvalidEmail(EMailCC, True) Then Return "ERROR: Invalid CC Email Address=" & EMailCC
                        EMailBCC = GetField("ScheduleID", ItemID, "EMailBCC", "")
                        EMailBCC = ProcessFields(EMailBCC, ItemID, xParms, XTagFile, Timezone)
                        If InvalidEmail(EMailBCC, True) Then Return "ERROR: Invalid BCC Email Address=" & EMailBCC
                        EMailFrom = GetField("ScheduleID", ItemID, "EMailFrom", "")
                        ' Any invalid address stops the item before anything is sent.
                        If InvalidEmail(EMailFrom, True) Then Return "ERROR: Invalid Sender Email Address=" & EMailFrom

                        ' The report is mailed when it has records or when empty reports are
                        ' allowed. Otherwise the NoRecords setting chooses between a notice and
                        ' sending nothing.
                        If EMailHavingRecs Or NoRecords = "Send Empty Report" Then

                            'Single Line Subject
                            'Check if HTML Body

                            If ApplyInBody(InBody, OutputFormat) = True Then


                                ' In-body output uses the exported file text as the message body.
                                EMailHTMLFiles = File.ReadAllText(OutputFile)
                                ' For HTML formats the body is marked as HTML and the exported
                                ' file is added to the attachment string.
                                If OutputFormat.IndexOf("HTML") >= 0 Then
                                    EMailisHTML = True

                                    Dim DirName As String = Path.GetDirectoryName(OutputFile)
                                    ' The attachment string is the output path followed by
                                    ' whatever GetHTMLImages returns for the body and its folder.
                                    EMailAttach = OutputFile & GetHTMLImages(EMailHTMLFiles, DirName)

                                    ' The body is changed by ModHTMLFile and written back over the
                                    ' exported file, so the file on disk matches what was mailed.
                                    EMailHTMLFiles = ModHTMLFile(EMailHTMLFiles)
                                    File.WriteAllText(OutputFile, EMailHTMLFiles)

                                Else
                                    EMailisHTML = False
                                End If

                                ' In-body mail sends no separate body text, and the subject is
                                ' expanded with the item parameters.
                                SendMessage(EMailFrom, EMailTo, EMailCC, EMailBCC, ProcessFields(EMailSubject, ItemID, ItemParameters, XTagFile, Timezone), EMailHTMLFiles, EMailAttach, EMailisHTML)
                            Else

                                'Plain Text
                                SendMessage(EMailFrom, EMailTo, EMailCC, EMailBCC, ProcessFields(EMailSubject, ItemID, ItemParameters, XTagFile, Timezone), ProcessFields(EMailMessage, ItemID, ItemParameters, XTagFile, Timezone), OutputFile, False)

                            End If
                            ' Success messages begin with " - " so they read as a suffix after the
                            ' "Processing Completed: " prefix added at the end.
                            Msg = " - EMail Report to " & EMailTo
                            LastDestination = OutputFile & " sent to " & EMailTo
                        Else
                            ' "Send Notify Message" sends the notice text to its own address list.
                            ' The subject is the report's EMailSubject.
                            If NoRecords = "Send Notify Message" Then
                                EMailTo = GetField("ScheduleID", ItemID, "NoRecordsNotifyTo", "")
                                EMailTo = ProcessFields(EMailTo, ItemID, xParms, XTagFile, Timezone)
                                If InvalidEmail(EMailTo, False) Then Return "ERROR: Invalid Notify on No Records Email Address=" & EMailTo
                                EMailMessage = GetField("ScheduleID", ItemID, "NoRecordsNotifyMessage", "")
                                EMailMessage = ProcessFields(EMailMessage, ItemID, xParms, XTagFile, Timezone)
                                ' The notice goes with no CC or BCC and no attachment.
                                SendMessage(EMailFrom, EMailTo, "", "", ProcessFields(EMailSubject, ItemID, ItemParameters, XTagFile, Timezone), EMailMessage, "", False)
                                Msg = " - No Records, Notify Message Sent to " & EMailTo
                                LastDestination = "No Records, Notify Message Sent to " & EMailTo
                            Else
                                ' Any other NoRecords value ends the run successfully with nothing
                                ' sent.
                                Msg = " - No Records, Nothing Sent"
                                LastDestination = "No Records, Nothing Sent"
                            End If
                        End If
                    End If

                ' The print result is used as both the item message and the destination text.
                Case "Printer"
                    ' The third argument is passed empty.
                    Msg = PrintReport(crDoc, OutputPrinter, "")
                    LastDestination = Msg

                ' Bursting reads one control line per entry from a text file. All output and mail
                ' are left to clsBurstDoc.ProcessBursting.
                Case "Bursting"

                    '4b. Burst to disk
                    Dim oBurst As New clsBurstDoc
                    Dim burstFile As String

                    ' The control file must be named and must exist, or the item ends with an
                    ' ERROR message.
                    burstFile = GetField("ScheduleID", ItemID, "BurstFile", "")

                    If burstFile = "" Then Return "ERROR: No Burst Control File"
                    If File.Exists(burstFile) = False Then Return "ERROR: Cannot File Control File=" & burstFile


                    ' By default every line from 0 to the last index is processed. "Select Range"
                    ' narrows this.
                    BurstOn = GetField("ScheduleID", ItemID, "BurstSelect", "")
                    oBurst.ReportName = ScheduleFile
                    oBurst.sFileLines = File.ReadAllLines(burstFile)
                    oBurst.SelectFrom = 0
                    oBurst.SelectTo = oBurst.sFileLines.GetUpperBound(0)

                    ' The range is clamped to the file. With 10 lines, so an upper bound of 9, a
                    ' From of -3 becomes 0 and a To of 15 becomes 9.
                    If BurstOn = "Select Range" Then

                        strFrom = GetField("ScheduleID", ItemID, "BurstSelectFrom", "")
                        If IsNumeric(strFrom) And strFrom <> "" Then oBurst.SelectFrom = CInt(strFrom)
                        If oBurst.SelectFrom < 0 Then oBurst.SelectFrom = 0

                        strTo = GetField("ScheduleID", ItemID, "BurstSelectTo", "")
                        If IsNumeric(strTo) And strTo <> "" Then oBurst.SelectTo = CInt(strTo)
                        If oBurst.SelectTo > oBurst.sFileLines.GetUpperBound(0) Then oBurst.SelectTo = oBurst.sFileLines.GetUpperBound(0)
                        ' A From after To collapses the range to the single From line. For
                        ' example, From 7 and To 4 gives 7 to 7.
                        If oBurst.SelectFrom > oBurst.SelectTo Then oBurst.SelectTo = oBurst.SelectFrom
                    End If

                    ' The combined tag list and the loaded item parameters are handed on, so burst
                    ' output expands fields the same way as normal output.
                    oBurst.TagFile = XTagFile
                    oBurst.xReportParameters = ItemParameters
                    oBurst.BurstParameter = GetField("ScheduleID", ItemID, "BurstParameter", "")
                    oBurst.EMailFile = GetField("ScheduleID", ItemID, "BurstExportFile", "")
                    oBurst.EMailMsg = GetField("ScheduleID", ItemID, "BurstMessage", "")

                    oBurst.BurstSender = GetField("ScheduleID", ItemID, "BurstSender", "")
                    oBurst.BurstAttach = GetField("ScheduleID", ItemID, "BurstAttach", "")

                    ' The burst result is returned with the same prefix rules as the other
                    ' destinations.
                    Msg = oBurst.ProcessBursting(crDoc, SharedFolder() & "parameters.xml", ItemID)

                ' An empty or unknown destination returns before anything is exported.
                Case ""
                    Return "ERROR: No destination specified"

                Case Else
                    Return "ERROR: Invalid Destination=" & Destination

            End Select

        Catch ex1 As Exception

            ' An exception here is recorded in the two diagnostics files and returned as a failure.
            Dim StackMsg As String = ex1.StackTrace.ToString
            ' Both files are overwritten on each failure, so they hold only the latest exception.
            IO.File.WriteAllText(SharedFolder() & "Diagnostics\CrystalStack.txt", StackMsg)
            IO.File.WriteAllText(SharedFolder() & "Diagnostics\CrystalDetail.txt", "Error Processing Crystal Report=" & ScheduleFile)
            Return "ERROR:" & ex1.Message
        End Try
        ' Every other path gets this prefix, so ProcessNotify treats it as success. "ERROR:"
        ' returns, including a failed print, skip the prefix and count as failures.
        If Left(Msg, 6) = "ERROR:" Then Return Msg
        Return "Processing Completed: " & Msg
    End Function

    ' Send Mail Message

    Private Function ProcessMailMessage(ByVal ItemID As String, ByVal ClusterID As String) As String
        ' "Address File" treats EMailTo as the path of a file of addresses. Any other value sends
        ' one message to the address fields.
        Dim EMailAddressType As String
        EMailAddressType = GetField("ScheduleID", ItemID, "EMailAddressType", "")
        If EMailAddressType = "Address File" Then
            Return ProcessMailMessageFile(ItemID, ClusterID)
        Else
            Return ProcessMailMessageItem(ItemID, ClusterID)
        End If
    End Function

    ' Send Mail Message to a specific email
    Private Function ProcessMailMessageItem(ByVal ItemID As String, ByVal ClusterID As String) As String

        ' Sends one plain-text message. The recipients, subject and attachment are expanded
        ' through ProcessFields, but the body text is sent as stored.
        Dim EMailTo As String
        Dim EMailCC As String
        Dim EMailBCC As String
        Dim EMailFrom As String
        Dim EMailSubject As String
        Dim EMailMessage As String
        Dim EMailAttach As String
        Dim XTagFile As String
        Dim Timezone As String

        ' All settings come from this item's own record, so a cluster's tags do not apply to mail
        ' messages.
        EMailTo = GetField("ScheduleID", ItemID, "EMailTo", "")
        EMailCC = GetField("ScheduleID", ItemID, "EMailCC", "")
        EMailBCC = GetField("ScheduleID", ItemID, "EMailBCC", "")
        EMailFrom = GetField("ScheduleID", ItemID, "EMailFrom", "")
        EMailSubject = GetField("ScheduleID", ItemID, "EMailSubject", "")
        EMailMessage = GetField("ScheduleID", ItemID, "EMailMessage", "")
        EMailAttach = GetField("ScheduleID", ItemID, "EMailAttach", "")
        XTagFile = GetField("ScheduleID", ItemID, "TagFile", "")
        Timezone = GetField("ScheduleID", ItemID, "Timezone", "")

        ' CC and BCC are expanded only when set. The To address is always expanded and then
        ' validated.
        EMailTo = ProcessFields(EMailTo, ItemID, xParms, XTagFile, Timezone)
        If EMailCC <> "" Then EMailCC = ProcessFields(EMailCC, ItemID, xParms, XTagFile, Timezone)
        If EMailBCC <> "" Then EMailBCC = ProcessFields(EMailBCC, ItemID, xParms, XTagFile, Timezone)
        EMailSubject = ProcessFields(EMailSubject, ItemID, xParms, XTagFile, Timezone)
        EMailAttach = ProcessFields(EMailAttach, ItemID, xParms, XTagFile, Timezone)

        If InvalidEmail(EMailTo, False) Then Return "ERROR: Invalid to address " & EMailTo

        ' A send failure returns "Error Sending Message: ", which ProcessNotify still counts as a
        ' failure through the "ERR" test.
        Try
            SendMessage(EMailFrom, EMailTo, EMailCC, EMailBCC, EMailSubject, EMailMessage, EMailAttach, False)
        Catch ex As Exception
            Return "Error Sending Message: " & ex.Message
        End Try

        ' The destination is set only after a send that did not throw.
        LastDestination = "Message Sent to " & EMailTo
        Return "EMail message sent to " & EMailTo
    End Function

    ' Send Mail message with a list of addresses on file
    Private Function ProcessMailMessageFile(ByVal ItemID As String, ByVal ClusterID As String) As String

        ' Sends the same message to every line of the address file, one message per line, and
        ' returns counts instead of failing on a single bad address.
        Dim EMailTo As String
        Dim EMailCC As String
        Dim EMailBCC As String
        Dim EMailFrom As String
        Dim EMailSubject As String
        Dim EMailMessage As String
        Dim EMailAttach As String
        Dim XTagFile As String
        Dim Timezone As String

        ' Here EMailTo holds the path of the address file, not an address.
        EMailTo = GetField("ScheduleID", ItemID, "EMailTo", "")
        EMailCC = GetField("ScheduleID", ItemID, "EMailCC", "")
        EMailBCC = GetField("ScheduleID", ItemID, "EMailBCC", "")
        EMailFrom = GetField("ScheduleID", ItemID, "EMailFrom", "")
        EMailSubject = GetField("ScheduleID", ItemID, "EMailSubject", "")
        EMailMessage = GetField("ScheduleID", ItemID, "EMailMessage", "")
        EMailAttach = GetField("ScheduleID", ItemID, "EMailAttach", "")
        XTagFile = GetField("ScheduleID", ItemID, "TagFile", "")
        Timezone = GetField("ScheduleID", ItemID, "Timezone", "")

        ' The counts are reported in the result message. The item result has no "ERR" prefix even
        ' when every send fails.
        Dim CountSuccess As Integer = 0
        Dim CountFailure As Integer = 0

        ' CHECK IF FILE EXIST
        If Not File.Exists(EMailTo) Then Return "ERROR: Cannot Find File=" & EMailTo

        ' The shared fields are expanded once before the loop and reused for every recipient.
        If EMailCC <> "" Then EMailCC = ProcessFields(EMailCC, ItemID, xParms, XTagFile, Timezone)
        If EMailBCC <> "" Then EMailBCC = ProcessFields(EMailBCC, ItemID, xParms, XTagFile, Timezone)
        EMailSubject = ProcessFields(EMailSubject, ItemID, xParms, XTagFile, Timezone)
        EMailAttach = ProcessFields(EMailAttach, ItemID, xParms, XTagFile, Timezone)

        Dim EMailAddress As String
        ' Each line is one recipient, so a blank line is treated as an address and checked like
        ' any other.
        Dim EMailAddresses As String() = File.ReadAllLines(EMailTo)

        For Each element As String In EMailAddresses
            EMailAddress = element

            ' Each address is expanded on its own, so a line may contain fields.
            EMailAddress = ProcessFields(EMailAddress, ItemID, xParms, XTagFile, Timezone)

            ' An invalid address is written to history but does not add to CountFailure. Only send
            ' exceptions are counted.
            If InvalidEmail(EMailAddress, False) Then
                SaveHistory(SharedFolder() & "ScheduleHistory.xml", "AlraTro Scheduler", "Schedule", ItemID, EMailSubject, Now, Now, "Error Sending Message to  " & EMailAddress, LineCounter.ToString, LineMeasure)
            Else
                ' Each send gets its own Try, so one failure does not stop the rest of the list.
                Try
                    SendMessage(EMailFrom, EMailAddress, EMailCC, EMailBCC, EMailSubject, EMailMessage, EMailAttach, False)
                    SaveHistory(SharedFolder() & "ScheduleHistory.xml", "AlraTro Scheduler", "Schedule", ItemID, EMailSubject, Now, Now, "Message Sent to " & EMailAddress, "", "")
                    CountSuccess = CountSuccess + 1
                Catch ex As Exception
                    CountFailure = CountFailure + 1
                    SaveHistory(SharedFolder() & "ScheduleHistory.xml", "AlraTro Scheduler", "Schedule", ItemID, EMailSubject, Now, Now, "Error Sending Message to  " & EMailAddress & " " & ex.Message, LineCounter.ToString, LineMeasure)
                End Try
            End If
        Next

        ' For example, a 5-line file with one send error gives "(4 Messages Sent, 1 Errors)".
        Return "Message Sent using file= " & EMailTo & " (" & CountSuccess.ToString & " Messages Sent, " & CountFailure.ToString & " Errors)"

    End Function

    ' Run a Disk command
    Private Function ProcessFileCommand(ByVal ItemID As String, ByVal ClusterID As String) As String
        ' Sends the item to one disk helper according to DiskAction. DiskRule goes only to the
        ' copy, move and rename actions.
        Dim DiskAction As String
        Dim DiskRule As String
        Dim DiskFrom As String
        Dim DiskTo As String
        ' DiskFrom and DiskTo are read raw, with no ProcessFields expansion.
        DiskAction = GetField("ScheduleID", ItemID, "DiskAction", "")
        DiskRule = GetField("ScheduleID", ItemID, "DiskRule", "")
        DiskFrom = GetField("ScheduleID", ItemID, "DiskFrom", "")
        DiskTo = GetField("ScheduleID", ItemID, "DiskTo", "")

        ' Each matching action returns from inside the Select, so control only reaches the final
        ' line for an unknown action.
        Select Case DiskAction
            Case "Copy File"
                Return ProcessCopyCommand(DiskFrom, DiskTo, DiskRule)
            Case "Move File"
                Return ProcessMoveCommand(DiskFrom, DiskTo, DiskRule)
            Case "Rename File"
                Return ProcessRenameCommand(DiskFrom, DiskTo, DiskRule)
            Case "Delete File"
                Return ProcessDeleteCommand(DiskFrom)
            Case "List Directory"
                Return SendDirectory(DiskFrom, DiskTo)
        End Select

        ' An empty or unknown action returns this ERROR message.
        Return "ERROR: Do not recognise file command=" & DiskAction
    End Function

    ' Process a cluster
    Private Function ProcessCluster(ByRef crDoc As ReportDocument, ByVal ItemID As String) As String
        ' Runs each listed item in turn through ProcessItem and counts the results that start with
        ' "ERR".
        Dim ClusterList As String
        Dim ListArray() As String
        Dim Msg As String
        Dim SingleItemID As String
        Dim StartTime As Date
        Dim ErrCount As Integer

        ' ClusterList holds schedule IDs separated by ";". For example, "4;9;12" runs items 4, 9
        ' and 12 in that order.
        ClusterList = GetField("ScheduleID", ItemID, "ClusterList", "")
        ErrCount = 0

        ' An empty list fails the cluster item itself.
        If ClusterList = "" Then Return "ERROR: No Items in the Cluster"

        ListArray = Split(ClusterList, ";")

        For Each SingleItemID In ListArray
            StartTime = Now
            ' Passing this ID as ClusterID lets members take the cluster's tag file. Each member
            ' run also replaces and then removes the Current marker and records its own history
            ' and statistics.
            Msg = ProcessItem(crDoc, SingleItemID, ItemID)
            ' Called after the member's own ProcessItem notices, so a member can notify twice.
            ClusterNotify(SingleItemID, StartTime, Msg)
            ' StartsWith is case-sensitive, so "Error Sending Message" counts here, as it also
            ' does in ProcessNotify.
            If Msg.StartsWith("ERR") Then ErrCount = ErrCount + 1
        Next
        ' ListArray.Count includes empty entries. For example, "4;;9" counts 3 items.
        If ErrCount = 0 Then
            Return "Cluster Processing Completed: " & ListArray.Count.ToString & " items processed"
        End If
        Return "Cluster Processing Completed: " & ListArray.Count.ToString & " items processed. " & ErrCount.ToString & " Errors"
    End Function

    ' Process a file
    Private Function ProcessFile(ByVal ItemID As String, ByVal CommandFile As String) As String
        'Run a file 
        If Not File.Exists(CommandFile) Then Return "Cannot find file=" & CommandFile
        Process.Start(CommandFile)
        ' Process.Start does not wait, so this message means only that the program was launched. A
        ' missing file returns a message without "ERR", so it counts as success.
        Return "Process Completed"

    End Function

    ' Clusters 
    Private Sub ClusterNotify(ByVal ItemID As String, ByVal StartTime As Date, ByVal StatusMsg As String)
        ' Sends the cluster notice for one member, using that member's Notify-Burst address and
        ' message.
        Dim ScheduleName As String
        Dim NotifyTo As String
        Dim NotifyMsg As String

        ' The member's name is read for the history entry written below.
        ScheduleName = GetField("ScheduleID", ItemID, "ScheduleName", "")

        ' Just use the Notify-Burst option, for the moment

        NotifyTo = GetField("ScheduleID", ItemID, "Notify-Burst", "")
        ' With no Notify-Burst address there is no notice and no extra history entry.
        If NotifyTo = "" Then Exit Sub
        ' Send Notification
        SaveHistory(SharedFolder() & "ScheduleHistory.xml", "AlraTro Scheduler", "Schedule", ItemID, ScheduleName, StartTime, Now, StatusMsg, LineCounter.ToString, LineMeasure)
        ' The notice text is sent as stored, with no field expansion.
        NotifyMsg = GetField("ScheduleID", ItemID, "Notify-BurstMessage", "")
        ' The notice goes with no sender, CC, BCC or attachment.
        SendMessage("", NotifyTo, "", "", "Notify Cluster Message for Schedule Item: " & ItemID, NotifyMsg, "", False)

    End Sub

    ''' <summary>
    ''' Rebuilds Processing.html from the shared fields. It is called while an item starts and again
    ''' after it finishes.
    ''' </summary>
    Public Sub SaveProcessingWebPage()
        Dim sb As New Text.StringBuilder(3000)

        ' Each line ends with the HTML break tag written in the page text.
        If CurrentlyProcessing <> "" Then sb.Append("Currently Processing: " & CurrentlyProcessing & "</br>")

        ' The previous-run block appears only after ProcessNotify has set LastProcessID once
        ' during this object's life.
        If LastProcessID <> "" Then
            sb.Append("Previous Schedule Item was " & LastProcessID & "</br>")
            sb.Append("Processing Message: " & ProcessResult & "</br>")
            sb.Append("Processing Completed at " & LastProcessDate.ToString("dd-MMM-yyyy HH:mm") & "</br>")
            sb.Append("Output sent to " & LastDestination & "</br>")
        End If
        ' The last argument passed to SaveWebPage is False.
        SaveWebPage("Processing.html", "Scheduler Processing Details", sb.ToString, False)
    End Sub

    ''' <summary>
    ''' Keeps at most one Current.* marker file in the shared folder. Passing "" removes the marker
    ''' without writing a new one.
    ''' </summary>
    Private Sub SetCurrent(ByVal Id As String)
        'Mark the item that is currently being processed
        Try
            ' Clean out old current markers
            Dim files() As String
            ' Every existing marker is deleted first, whatever item it names, so a marker left by
            ' an earlier run is cleared as well.
            files = Directory.GetFiles(SharedFolder(), "Current.*")
            If files.Length > 0 Then
                For Each strFile As String In files
                    File.Delete(strFile)
                Next
            End If
            ' Clearing stops here, so ProcessItem's final call leaves no marker.
            If Id = "" Then Exit Sub ' we have deleted the current file.

            'Mark the Scheduler Service .NET is currently processing this item
            File.WriteAllText(SharedFolder() & "Current." & Id, Now.ToString("dd-MMM-yyyy HH:mm") & " Currently Processing " & Id)
        Catch ex As Exception
            ' Failures are written to the event log and not rethrown, so a marker problem never
            ' stops the item from running.
            WriteEventError("AlraTro Common", "Error durring Processing of item " & Id & "; " & ex.Message)
        End Try
    End Sub

#End Region

End Class
End Namespace
