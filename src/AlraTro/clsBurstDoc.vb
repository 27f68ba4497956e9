' Runs one Crystal report once for each line in a range of a burst file, feeding that line's
' parameter value into the report and sending the result to disk, e-mail or a printer.
' ProcessBursting loads the report once and then works through lines SelectFrom to SelectTo. For
' each line it reloads the schedule's parameter values, applies the line's own value, logs on to
' the database and then acts on the line's destination field. Before the call the caller must fill
' sFileLines, xReportParameters, the range and the e-mail and tag fields. Progress goes to
' BurstHistory.xml for the whole run and to BurstDetail.xml for each line, and an HTML trace is
' rewritten to Bursting.html. RecordPaused, RecordCompleted and RecordError report progress to the
' caller.
Option Strict Off
Option Explicit On

Imports System.IO
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Namespace AlraTro
Public Class clsBurstDoc
    Public Event RecordCompleted(ByVal Sender As Object, ByVal e As EventArgs)
    Public Event RecordError(ByVal Sender As Object, ByVal e As EventArgs)
    Public Event RecordPaused(ByVal Sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' SelectFrom and SelectTo are inclusive indexes into sFileLines, so 3 to 7 processes five
    ''' lines; an index outside the array throws inside the main Try and ends the run.
    ''' </summary>
    Public SelectFrom As Integer
    Public SelectTo As Integer
    Public ReportName As String
    Public BurstCount As Integer
    Public BurstParameter As String
    ''' <summary>
    ''' Paused is only checked at the start of each line to raise RecordPaused; the loop itself does
    ''' not wait on it.
    ''' </summary>
    Public Paused As Boolean
    ''' <summary>
    ''' CurrentRecord is set to the line index before any event is raised, so handlers can read
    ''' which line is in progress.
    ''' </summary>
    Public CurrentRecord As Integer
    Public EMailFile As String
    Public EMailMsg As String
    Public TagFile As String
    ''' <summary>
    ''' BurstSender and BurstAttach are tag fields; they are resolved through TagFile, except that
    ''' BurstSender is used as it stands when TagFile is empty.
    ''' </summary>
    Public BurstSender As String = ""
    Public BurstAttach As String = ""
    Public BurstNoRecords As String
    Public xReportParameters As clsReportParameters
    Public NoRecords As String
    ''' <summary>
    ''' Each burst line is expected to hold six comma-separated fields: parameter name, parameter
    ''' value, destination, export type, target (disk path, e-mail address or printer) and e-mail
    ''' subject.
    ''' </summary>
    Public sFileLines() As String
    Public CurrentParameter As String
    ''' <summary>
    ''' A recipient that fails validation is replaced by this address; if it is empty as well, the
    ''' line is logged as an error and nothing is sent.
    ''' </summary>
    Public ErrorAddress As String = ""
    ''' <summary>
    ''' ErrorMessage is only set when an exception ends the run, so callers can check it after
    ''' ProcessBursting returns.
    ''' </summary>
    Public ErrorMessage As String
    Public CurrentMessage As String
    ''' <summary>
    ''' LineCounter counts lines handled in this run and is reported in the completion entry; e-mail
    ''' lines with no records are taken back off it.
    ''' </summary>
    Public LineCounter As Integer
    Public xSchedule As clsScheduleDoc ' Get schedule data from ScheduleDoc object
    ''' <summary>
    ''' BurstTrace collects an HTML trace using &lt;/br&gt; separators and is created anew by each
    ''' ProcessBursting call.
    ''' </summary>
    Private BurstTrace As System.Text.StringBuilder

    ' ProcessBursting handles the whole running of the Burst file. It invokes other routines to set the report setup, send the reports and handle outputs
    Public Function ProcessBursting(ByVal crdoc As ReportDocument, ByVal xmlScheduleFile As String, ByVal ItemID As String) As String
        Dim BurstHistoryFile As String
        Dim BurstDetailFile As String
        Dim RunCount As Integer
        Dim ProcessParameters As String
        Dim DiskFile As String
        Dim HasRecords As Boolean
        Dim ImageList As String = ""
        Dim AttachFolder As String
        Dim SendInBody As Boolean
        Dim CurrentItem As String
        Dim EmailMessage As String
        Dim ParameterValue As String
        Dim BurstFields() As String
        Dim DestinationField As String
        Dim ParameterName As String
        Dim ExportResult As String
        Dim ExportType As String
        Dim EMailTo As String
        Dim EMailFrom As String
        Dim AttachFile As String
        Dim sMessage As String
        Dim RealAttach As String
        Dim isInvalid As Boolean
        Dim IsHTML As Boolean
        Dim BurstSubject As String
        Dim BurstBody As String = ""
        Dim EmptyOptions As String = "Send Empty Report"
        Dim HTMLOptions As String = "One Page"
        Dim InBody As String = ""
        Dim NoRecordsNotifyTo As String = ""
        Dim NoRecordsNotifyMessage As String = ""
        Dim TimeStarted As Date
        Dim TimeWaited As Date

        ' get extra options for the item from schedule.xml; the file given holds its parameter values
        Dim schedDoc As New clsScheduleDoc
        ' With no file given, the defaults above stay in force. This means empty reports are
        ' still sent and nobody is notified about them.
        If Not xmlScheduleFile = "" Then
            ' schedule.xml is always read from the shared folder; xmlScheduleFile only decides
            ' whether these options are looked up, and each default below matches the value set
            ' above.
            schedDoc.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")
            EmptyOptions = schedDoc.GetField("ScheduleID", ItemID, "NoRecords", "Send Empty Report")
            NoRecordsNotifyTo = schedDoc.GetField("ScheduleID", ItemID, "NoRecordsNotifyTo", "")
            NoRecordsNotifyMessage = schedDoc.GetField("ScheduleID", ItemID, "NoRecordsNotifyMessage", "")
            HTMLOptions = schedDoc.GetField("ScheduleID", ItemID, "HTMLOptions", "One Page")
            InBody = schedDoc.GetField("ScheduleID", ItemID, "InBody", "")
        End If

        ' Counters, trace and burst folder are reset at the start of each run so nothing carries
        ' over from a previous call on the same object.
        LineCounter = 0
        BurstTrace = New System.Text.StringBuilder
        EmptyBurstFolder()
        BurstHistoryFile = SharedFolder() + "BurstHistory.xml"
        BurstDetailFile = SharedFolder() + "BurstDetail.xml"
        ' For example, SelectFrom 0 and SelectTo 9 give RunCount 10, which is logged as the
        ' expected item count.
        RunCount = (SelectTo - SelectFrom) + 1
        TimeStarted = Now
        BurstTrace.AppendLine("Bursting Run Trace for Item:" & ItemID)
        SaveHistory(BurstHistoryFile, "AlraTro Bursting", "Processing", ItemID, ReportName, _
            TimeStarted, Now, "Report Bursting Run Started (" & SelectFrom.ToString & " to " & SelectTo.ToString & ")", RunCount.ToString, _
            "Items")


        Try
            BurstTrace.AppendLine("</br>--------------------</br>" & _
                "Processing Burst " & SelectFrom.ToString & " to " & SelectTo.ToString & "</br>")
            'Open report
            crdoc.Load(ReportName)
            BurstTrace.AppendLine("Document Load: " & ReportName & "</br>")
            ' A report saved with data is refreshed so the bursts run against current data and not
            ' the stored data.
            If crdoc.HasSavedData Then
                crdoc.Refresh()
                BurstTrace.AppendLine("Saved Data Found.  Refresh Completed</br>")
            End If
            'Load report parameters for report
            xReportParameters.LoadNamesFromDoc(crdoc)
            ' Parameter names must be loaded from the report before any values can be matched to
            ' them inside the loop.
            BurstTrace.AppendLine("Parameters Loaded From Document</br>" & xReportParameters.TraceString.ToString & "</br>")

            For i = SelectFrom To SelectTo
                BurstTrace.AppendLine("</br>--------------------</br>Processing Burst Item " & i.ToString & "</br>")
                BurstTrace.AppendLine("BurstLine=" & sFileLines(i) & "</br>")
                TimeWaited = Now
                CurrentRecord = i
                'Check if report is to be paused
                If Paused Then
                    ' The event is raised synchronously, so any handler runs to completion before
                    ' this line is processed.
                    RaiseEvent RecordPaused(Me, EventArgs.Empty)
                End If

                'Load the parameters with all the values from the schedule file that is the root for this bursting file
                xReportParameters.LoadValuesFromXML(xmlScheduleFile, "Schedule", ItemID)
                ' Schedule values are reloaded on every pass, before the line's own value is
                ' applied, so each line starts from the schedule's settings.
                BurstTrace.AppendLine("Parameters Loaded from XML</br>")
                'Load report parameters into report and process the parameters that change the output (Language, Print Destination etc)
                'need to process them here just before actual run starts
                ProcessParameters = LoadParameter(crdoc, ItemID, xReportParameters, "", "")

                'Process Logon
                LoginToDatabase(crdoc, SharedFolder() + "database.xml")
                BurstTrace.AppendLine("LoginToDatabase</br>")

                ' The counter is increased for every line, including badly formed lines and those
                ' with an unknown destination.
                LineCounter = LineCounter + 1
                If ItemID = "" Then
                    CurrentItem = i.ToString
                Else
                    CurrentItem = ItemID & "/" & i.ToString
                End If
                'Get the Burst Parameter values
                BurstFields = Split(sFileLines(i), ",")
                If BurstFields.Count > 4 Then
                    CurrentMessage = i.ToString & ": " & StripQuotes(BurstFields(1)) & " - " & StripQuotes(BurstFields(4))
                Else
                    CurrentMessage = i.ToString & ": " & sFileLines(i)
                End If
                ' Split does not treat quotes specially, so a comma inside a quoted value creates
                ' extra fields and the line fails this exact six-field check.
                If BurstFields.Count = 6 Then
                    'Get the Destination and Format
                    ParameterName = StripQuotes(BurstFields(0))
                    ParameterValue = StripQuotes(BurstFields(1))
                    BurstTrace.AppendLine("Burst Parameter " & ParameterName & "=" & ParameterValue & "</br>")
                    ' "*ALL*" means field 1 holds several parameters as a burst string; otherwise
                    ' field 0 names a single parameter. In both cases LoadParameter is run again
                    ' so the report receives the new value.
                    If ParameterName = "*ALL*" Then
                        xReportParameters.LoadValuesFromBurstString(ParameterValue)
                        ProcessParameters = LoadParameter(crdoc, ItemID, xReportParameters, "", "")
                    Else
                        xReportParameters.LoadValueByName(ParameterName, ParameterValue)
                        ProcessParameters = LoadParameter(crdoc, ItemID, xReportParameters, "", "")
                    End If
                    BurstTrace.AppendLine("Burst Parameters Loaded into Report</br>")

                    DestinationField = StripQuotes(BurstFields(2))
                    BurstTrace.AppendLine("Processing for Destination=" & DestinationField & "</br>")
                    ' Matching is an exact, case-sensitive string comparison, so only "Disk",
                    ' "EMail" and "Printer" are recognised.
                    Select Case DestinationField
                        Case Is = "Disk"
                            ExportType = StripQuotes(BurstFields(3))
                            ' Field 4 may contain placeholders, which ProcessFields resolves into
                            ' the final output path using the report parameters and TagFile.
                            DiskFile = ProcessFields(StripQuotes(BurstFields(4)), ItemID, xReportParameters, TagFile, "")
                            ' Before we write out the report to disk, we must make sure that
                            ' the folders actually exist. Check them
                            ' out and create them if they are not there... 
                            BuildFolder(DiskFile)
                            ' The return value of the export is logged as the output description
                            ' in both the trace and the detail history.
                            ExportResult = ExportReportToDisk(crdoc, DiskFile, ExportType)
                            BurstTrace.AppendLine("Report sent to Disk=" & ExportResult & "</br>")
                            ' The record count comes from the report rows after the export, which
                            ' gives the number of records in this burst.
                            SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                            TimeWaited, Now, ExportResult & " Burst for {?" & BurstParameter & "}=" & StripQuotes(BurstFields(1)), _
                                            crdoc.Rows.Count.ToString, "Records")

                        Case Is = "EMail"
                            EMailTo = ProcessFields(StripQuotes(BurstFields(4)), ItemID, xReportParameters, TagFile, "")
                            sMessage = "Report Burst Send Email to " & EMailTo & " for {?" & BurstParameter & "}=" & StripQuotes(BurstFields(1))
                            ExportType = StripQuotes(BurstFields(3))
                            ' The attachment name is built from the EMailFile template, the line
                            ' index and the export type, which gives each line its own file.
                            AttachFile = BurstFileName(ProcessFields(EMailFile, ItemID, xReportParameters, TagFile, ""), i, ExportType)
                            ' Before we write out the report to disk, we must make sure that
                            ' the folders for the attachment actually exist. Check them
                            ' out and create them if they are not there... 
                            BuildFolder(AttachFile)
                            ' The recipient is checked with False and the sender later with True;
                            ' the Boolean changes how InvalidEmail judges the address.
                            isInvalid = InvalidEmail(EMailTo, False)
                            If isInvalid = True Then
                                SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                            TimeWaited, Now, "ERROR- " & sMessage & " so redirecting to " & ErrorAddress, _
                                            "", "")
                                ' After the redirect the original recipient appears only in the
                                ' error history text.
                                EMailTo = ErrorAddress
                            End If
                            ' Reached when the recipient was empty to begin with, or was invalid
                            ' and ErrorAddress is also empty.
                            If EMailTo = "" Then
                                SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                            TimeWaited, Now, "ERROR- " & sMessage, _
                                            "", "")
                            Else
                                'process attachment fields that are normally are used to determine types of attachments or not
                                If BurstAttach = "" Then
                                    ' With BurstAttach resolving to "terms.pdf", RealAttach
                                    ' becomes "<AttachFile>;terms.pdf", a semicolon-separated list
                                    ' that SendMessage receives.
                                    RealAttach = AttachFile
                                Else
                                    RealAttach = AttachFile & ";" & ProcessTagField(BurstAttach, TagFile)
                                End If

                                ' The export runs before the records check, so the attachment file
                                ' is written even when the message is later skipped for having no
                                ' records.
                                ExportResult = ExportReportToDisk(crdoc, AttachFile, ExportType)
                                BurstTrace.AppendLine("Report sent to Disk=" & ExportResult & "</br>")

                                'Get Sender for email message if supplied
                                If Not BurstSender = "" And Not TagFile = "" Then
                                    ' The sender may differ per line because it is read through
                                    ' the tag file.
                                    EMailFrom = ProcessTagField(BurstSender, TagFile)
                                Else
                                    EMailFrom = BurstSender
                                End If
                                isInvalid = InvalidEmail(EMailFrom, True)
                                ' An invalid sender is cleared to an empty string and is not
                                ' replaced by ErrorAddress.
                                If isInvalid Then EMailFrom = ""
                                ' The subject comes from field 5 and goes through the same
                                ' placeholder resolution as the other fields.
                                BurstSubject = ProcessFields(StripQuotes(BurstFields(5)), ItemID, xReportParameters, TagFile, "")

                                Try
                                    ' If HasRecords throws, the report is treated as having no
                                    ' records, so the empty-report option decides what happens
                                    ' next.
                                    HasRecords = crdoc.HasRecords
                                Catch exRecords As Exception
                                    HasRecords = False
                                End Try

                                ' Send the message only if records were found or empty reports are to be sent
                                If HasRecords Or EmptyOptions = "Send Empty Report" Then
                                    ' ApplyInBody uses the InBody option and the export type to
                                    ' decide whether the exported file becomes the message body
                                    ' instead of an attachment.
                                    SendInBody = ApplyInBody(InBody, ExportType)
                                    If SendInBody Then
                                        ' The exported file is read back so its contents can
                                        ' become the message body.
                                        BurstBody = File.ReadAllText(AttachFile)
                                        If ExportType.IndexOf("HTML") >= 0 Then
                                            IsHTML = True
                                            AttachFolder = System.IO.Path.GetDirectoryName(AttachFile)
                                            ' ImageList starts with the exported file's path, and
                                            ' whatever GetHTMLImages returns for the file's folder
                                            ' is appended directly after it.
                                            ImageList = AttachFile & GetHTMLImages(BurstBody, AttachFolder)
                                            BurstBody = ModHTMLFile(BurstBody)
                                            ' The modified HTML is written back over the exported
                                            ' file, so the file on disk matches the body that was
                                            ' sent.
                                            File.WriteAllText(AttachFile, BurstBody)
                                        Else
                                            IsHTML = False
                                            ImageList = ""
                                        End If
                                        SendMessage(EMailFrom, EMailTo, "", "", BurstSubject, BurstBody, ImageList, IsHTML)
                                        BurstTrace.AppendLine("Message sent to EMail=" & EMailTo & "</br>")
                                        SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                            TimeWaited, Now, sMessage & " as message " & AttachFile, _
                                            crdoc.Rows.Count.ToString, "Records")
                                    Else
                                        ' For attachments, the body comes from the EMailMsg
                                        ' template and RealAttach supplies every file to attach.
                                        SendMessage(EMailFrom, EMailTo, "", "", BurstSubject, ProcessFields(EMailMsg, ItemID, xReportParameters, TagFile, ""), RealAttach, False)
                                        BurstTrace.AppendLine("Message sent to EMail=" & EMailTo & "</br>")
                                        SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                            TimeWaited, Now, sMessage & " with attachment " & AttachFile, _
                                            crdoc.Rows.Count.ToString, "Records")
                                    End If
                                Else
                                    ' "Send Notify Message" sends a text notice to
                                    ' NoRecordsNotifyTo; any other option except "Send Empty
                                    ' Report" just logs that the line was ignored.
                                    If EmptyOptions = "Send Notify Message" Then
                                        EMailTo = ProcessFields(NoRecordsNotifyTo, ItemID, xReportParameters, TagFile, "")
                                        isInvalid = InvalidEmail(EMailTo, False)
                                        If isInvalid Then
                                            SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                                TimeWaited, Now, sMessage & ". NO RECORDS-Cant send notify message to " & EMailTo, _
                                                "", "")
                                            BurstTrace.AppendLine("No Records - Cant send notify message to " & EMailTo & "</br>")
                                        Else
                                            EmailMessage = ProcessFields(NoRecordsNotifyMessage, ItemID, xReportParameters, TagFile, "")
                                            ' The notice reuses the burst subject and sender and
                                            ' has no attachment.
                                            SendMessage(EMailFrom, EMailTo, "", "", BurstSubject, EmailMessage, "", False)
                                            SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                                TimeWaited, Now, sMessage & ". NO RECORDS-send notify message to " & EMailTo, _
                                                "", "")
                                            BurstTrace.AppendLine("No Records - Send notify message to " & EMailTo & "</br>")
                                        End If
                                    Else
                                        SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                            TimeWaited, Now, sMessage & ". NO RECORDS-Ignored", _
                                            "", "")
                                        BurstTrace.AppendLine("No Records - Ignored</br>")
                                    End If
                                    ' A line with no records is taken off LineCounter, so the
                                    ' completion entry counts only e-mail lines that produced a
                                    ' send.
                                    LineCounter = LineCounter - 1
                                End If
                            End If
                        Case Is = "Printer"
                            'Output report - Print the report
                            DiskFile = PrintReport(crdoc, StripQuotes(BurstFields(4)), "")
                            ' The value PrintReport returns is logged as the print destination
                            ' description.
                            BurstTrace.AppendLine("Report sent to Printer=" & DiskFile & "</br>")
                            SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                    TimeWaited, Now, DiskFile & " Burst Print for {?" & BurstParameter & "}=" & StripQuotes(BurstFields(1)), _
                                    crdoc.Rows.Count.ToString, "Records")
                            Threading.Thread.Sleep(200)
                        ' An unknown destination produces no output, but the line still counts in
                        ' LineCounter and still raises RecordCompleted.
                        Case Else
                            SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                                    TimeWaited, Now, "ERROR: Report Burst Invalid Destination=" & StripQuotes(BurstFields(2)), _
                                    "", "")
                    End Select
                Else
                    SaveHistory(BurstDetailFile, "AlraTro Bursting", "Processing", CurrentItem, ReportName, _
                            TimeWaited, Now, "ERROR: Line is incorrect format", _
                            "", "")
                End If
                ' RecordCompleted is raised after every line, whatever the outcome, including
                ' badly formed lines.
                RaiseEvent RecordCompleted(Me, EventArgs.Empty)
                ' The trace page is rewritten after each line, so progress can be followed while
                ' the run is still going.
                SaveWebPage("Bursting.html", "Bursting Trace Run", BurstTrace.ToString, False)
            Next
            ' The completion entry reports LineCounter, not RunCount, as its item count.
            SaveHistory(BurstHistoryFile, "AlraTro Bursting", "Completed", ItemID, ReportName, _
                        TimeStarted, Now, "Report Bursting Run Completed", LineCounter.ToString, "Items")
        Catch ex As Exception
            ' Any exception skips all remaining lines; the stack trace goes to
            ' Diagnostics\CallStack.txt in the shared folder.
            File.WriteAllText(SharedFolder() & "Diagnostics\CallStack.txt", ex.StackTrace.ToString)
            ErrorMessage = "Error during burst processing: " & ex.Message
            BurstTrace.AppendLine("Error in Report " & ex.Message & "</br>")
            SaveWebPage("Bursting.html", "Bursting Trace Run", BurstTrace.ToString, False)
            ' The error entry reports BurstCount as its item count, a value the caller sets and
            ' not one counted by this run.
            SaveHistory(BurstHistoryFile, "AlraTro Bursting", "ERROR", ItemID, ReportName, _
                        TimeStarted, Now, "Report Bursting Error: " & ex.Message, _
                        BurstCount.ToString, "Items")
            RaiseEvent RecordError(Me, EventArgs.Empty)
        End Try

        ' The same completion string is returned whether or not an error occurred, so callers must
        ' check ErrorMessage or handle RecordError to detect a failure.
        SaveWebPage("Bursting.html", "Bursting Trace Run", BurstTrace.ToString, False)
        ' Finally finished, return that all completed...
        Return "Bursting Completed: " & SelectFrom.ToString & " to " & SelectTo.ToString
    End Function
    ''' <summary>
    ''' Returns field 1, the parameter value, of a burst line; an index outside sFileLines or a line
    ''' that does not have exactly six fields gives an empty string.
    ''' </summary>
    Private Function ExtractParameterFromLine(ByVal LineNo As Integer) As String
        Dim BurstFields() As String
        If LineNo < 0 Or LineNo > sFileLines.Count - 1 Then Return ""
        BurstFields = Split(sFileLines(LineNo), ",")
        If BurstFields.Count = 6 Then
            Return StripQuotes(BurstFields(1))
        Else
            Return ""
        End If
    End Function

End Class


End Namespace
