Imports CrystalDecisions.CrystalReports.Engine
Namespace AlraTro
    Public Class clsBatchFile
        Public BatchFile As String
        Public ReportFile As String
        Public LogFile As String
        Private LogString As Text.StringBuilder
        Public ParseError As String
        Public Comment As String
        Public Output As String
        Public Format As String
        Public PrinterName As String
        Public EMailTo As String
        Public EmailCC As String
        Public EmailBCC As String
        Public EmailSubject As String
        Public EmailFile As String
        Public EmailMessage As String
        Public LogTo As String
        Public DiskFile As String
        Public BurstFile As String
        Public ExportFile As String
        Public ExportFolder As String
        Public TagFile As String
        ' Parameter Fields
        Public xParameterFields As clsReportParameters
        ' Formulas
        Public xFormulas As clsReportFormulas
        Public xMapping As clsReMap
        ' Viewer Settings
        Public ViewerState As String
        Public ViewerLeft As Integer
        Public ViewerTop As Integer
        Public ViewerWidth As Integer
        Public ViewerHeight As Integer
        Public ViewerSplit As Integer
        Public ViewerGroupTree As String
        Public ViewerExportToolbar As String
        Public ViewerHideMenu As String
        Public ViewerHideToolbar As String
        Public ViewerHideExportButton As String
        Public ViewerHideParameterButton As String
        Public ViewerNavigator As String
        Public ViewerSettings As Boolean = False
        Private crDoc As ReportDocument
        ''' <summary>
        ''' Clear runs first, so a second call never merges two batch files; if the path does not
        ''' exist the object stays in its cleared state, with BatchFile empty and no ParseError
        ''' recorded.
        ''' </summary>
        Public Sub LoadFile(ByVal FileName As String)
            Me.Clear()
            If IO.File.Exists(FileName) Then
                Me.BatchFile = FileName
                Dim ReadContents() As String = IO.File.ReadAllLines(FileName)
                Me.ParseFile(ReadContents)
            End If
        End Sub
        ''' <summary>
        ''' Output falls back to "viewer" when no output-setting line is parsed, and the parameter,
        ''' formula and mapping collections are replaced with fresh empty instances. Of the viewer
        ''' fields, only the ViewerSettings flag is reset here.
        ''' </summary>
        Public Sub Clear()
            BatchFile = ""
            ReportFile = ""
            LogFile = ""
            ParseError = ""
            Comment = ""
            Output = "viewer"
            Format = ""
            PrinterName = ""
            EMailTo = ""
            EmailCC = ""
            EmailBCC = ""
            EmailSubject = ""
            EmailFile = ""
            EmailMessage = ""
            DiskFile = ""
            BurstFile = ""
            LogTo = ""
            ViewerSettings = False
            xParameterFields = New clsReportParameters
            xFormulas = New clsReportFormulas
            xMapping = New clsReMap
        End Sub
        ''' <summary>
        ''' Each line is split at its first "=", so values may themselves contain "=". The first two
        ''' characters of the key pick the handler, and this check is case-sensitive. Keys without
        ''' one of those brace prefixes go to ParseLine.
        ''' </summary>
        Private Sub ParseFile(LineArray() As String)
            Dim AtPosition As Integer
            Dim aKey As String
            Dim aValue As String
            Dim MyLine As String
            For Each MyLine In LineArray
                AtPosition = MyLine.IndexOf("=")
                ' IndexOf returns -1 when there is no "=" and 0 when the line starts with one;
                ' both cases are logged as errors. Every error line is prefixed with a line break,
                ' so a non-empty ParseError starts with vbCrLf.
                If AtPosition < 1 Then
                    ParseError = ParseError & vbCrLf & "Error processing line=" & MyLine
                Else
                    aKey = MyLine.Substring(0, AtPosition)
                    aValue = MyLine.Substring(AtPosition + 1)
                    If Left(aKey, 2) = "{?" Then
                        Me.xParameterFields.LoadValueByName(aKey, aValue)
                    ElseIf Left(aKey, 2) = "{@" Then
                        Me.xFormulas.NewEntry(aKey, aValue)
                    ElseIf Left(aKey, 2) = "{:" Then
                        ' The mapping key loses the two-character "{:" prefix and its final
                        ' character. For example, "{:Orders}" has length 9, and Substring(2, 6)
                        ' gives "Orders".
                        Me.xMapping.NewEntry(aKey.Substring(2, aKey.Length - 3), aValue)
                    Else
                        ParseLine(aKey, aValue)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Keys are matched only after lowercasing, with no trimming, so "Report =x" yields the key
        ''' "report " and matches nothing. Keys that match no case are silently ignored.
        ''' </summary>
        Private Sub ParseLine(ByVal myKey As String, ByVal myVal As String)
            Select Case myKey.ToLower
                Case "comment"
                    ' Repeated comment lines accumulate, each joined with a leading line break.
                    Comment = Comment & vbCrLf & myVal
                Case "report"
                    ReportFile = myVal
                    ' A new ReportDocument is created for every report line, and the parameter
                    ' names are read from that report file into xParameterFields.
                    crDoc = New ReportDocument
                    xParameterFields.LoadNamesFromReportFile(crDoc, ReportFile)
                Case "logfile"
                    LogFile = myVal
                Case "printer"
                    ' The printer, email, disk and burst keys each set Output as a side effect,
                    ' and an explicit output line also sets it. Whichever of these lines comes
                    ' last in the file decides Output.
                    Output = "printer"
                    PrinterName = myVal
                Case "email"
                    Output = "email"
                    EMailTo = myVal
                Case "emailcc"
                    EmailCC = myVal
                Case "emailbcc"
                    EmailBCC = myVal
                Case "emailsubject"
                    EmailSubject = myVal
                Case "emailmessage"
                    EmailMessage = myVal
                Case "logto"
                    LogTo = myVal
                Case "disk"
                    Output = "disk"
                    DiskFile = myVal
                Case "format"
                    Format = myVal
                Case "burst"
                    Output = "burst"
                    BurstFile = myVal
                Case "output"
                    Output = myVal
                Case "viewerstate"
                    ViewerState = myVal
                    ViewerSettings = True
                Case "viewerleft"
                    ' The value is assigned only when it passes IsNumeric, and is converted
                    ' implicitly to Integer, so "12.6" becomes 13. A non-numeric value leaves the
                    ' field unchanged, but ViewerSettings is still set.
                    If IsNumeric(myVal) Then ViewerLeft = myVal
                    ViewerSettings = True
                Case "viewertop"
                    If IsNumeric(myVal) Then ViewerTop = myVal
                    ViewerSettings = True
                Case "viewerwidth"
                    If IsNumeric(myVal) Then ViewerWidth = myVal
                    ViewerSettings = True
                Case "viewerheight"
                    If IsNumeric(myVal) Then ViewerHeight = myVal
                    ViewerSettings = True
                Case "viewersplit"
                    If IsNumeric(myVal) Then ViewerSplit = myVal
                    ViewerSettings = True
                Case "viewergrouptree"
                    ViewerGroupTree = myVal
                    ViewerSettings = True
                Case "viewerexporttoolbar"
                    ViewerExportToolbar = myVal
                    ViewerSettings = True
                Case "viewerhidetoolbar"
                    ViewerHideToolbar = myVal
                    ViewerSettings = True
                Case "viewerhidemenu"
                    ViewerHideMenu = myVal
                    ViewerSettings = True
                Case "viewerhideparameterbutton"
                    ViewerHideParameterButton = myVal
                    ViewerSettings = True
                Case "viewerhideexportbutton"
                    ViewerHideExportButton = myVal
                    ViewerSettings = True
                Case "viewernavigator"
                    ViewerNavigator = myVal
                    ViewerSettings = True
            End Select

        End Sub
        ''' <summary>
        ''' The work runs in a fixed order: read the SMTP error address, load the report, apply the
        ''' table mappings, log in to the database, apply parameters and then formulas, send the
        ''' output, and finally record history. Every step appends a timestamped line to LogString.
        ''' The log file is written even when the error address check stops processing.
        ''' </summary>
        Public Sub ProcessCommand()
            Dim newDoc As New ReportDocument
            Dim PrintResults As String
            Dim ExportResults As String
            Dim StartTime As DateTime = Now
            Dim SMTPSettings As New clsSMTPSettings
            Dim LogEmail As String = ""
            ' The history file is kept per Windows user, in the shared folder.
            Dim HistoryFile As String = SharedFolder() & "ViewerHistory-" & Environment.UserName & ".xml"
            Dim myParameters As clsReportParameters
            LogString = New Text.StringBuilder(2000)
            LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Batch Processing started with " & Me.BatchFile)
            SMTPSettings.LoadFile(SharedFolder() & "SMTPSetting.xml")
            LogEmail = SMTPSettings.ErrorAddress
            ' When the error address is invalid, no report is loaded or sent. Only the error line
            ' and the opening line reach the log file.
            If InvalidEmail(LogEmail, True) Then
                LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Error Email address is invalid- cannot process command line")
            Else
                SMTPSettings = Nothing
                newDoc.Load(Me.ReportFile)
                LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " " & Me.ReportFile & " Loaded into Crystal Report Document")
                LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Record Selection Formula=" & newDoc.DataDefinition.RecordSelectionFormula)
                ' Table remapping is applied before LoginToDatabase runs, so the login is made
                ' against the remapped tables.
                If xMapping.MapCount > 0 Then
                    xMapping.ModifyDB(newDoc)
                    LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Table Mapping Completed")
                End If
                LoginToDatabase(newDoc, SharedFolder() & "database.xml")
                LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Database Login Completed")
                myParameters = New clsReportParameters()
                myParameters.LoadNamesFromDoc(newDoc)
                ' Batch parameter values are applied only when the batch file supplied at least
                ' one. The log line after this block is written either way and reports the count,
                ' including zero.
                If Me.xParameterFields.ParameterCount > 0 Then
                    LoadParameter(newDoc, "", Me.xParameterFields, "", "")
                End If
                LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Parameter Processing Completed (" & Me.xParameterFields.ParameterCount.ToString & " values)")
                If xFormulas.FormulaCount > 0 Then
                    ' The record selection formula is logged again after the formulas are
                    ' modified, so the log shows it both before and after the change.
                    xFormulas.ModifyFormulas(newDoc)
                    LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " " & xFormulas.FormulaCount.ToString & " formulas modified")
                    LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Record Selection Formula=" & newDoc.DataDefinition.RecordSelectionFormula)
                End If
                ' Only "printer", "disk" and "email" are handled, compared without regard to case.
                ' The default "viewer", "burst" and any other value fall to Case Else, which only
                ' writes a log line.
                Select Case Me.Output.ToLower
                    Case "printer"
                        PrintResults = PrintReport(newDoc, PrinterName, "")
                        LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Command Send to Printer=" & Me.PrinterName & " (" & newDoc.Rows.Count.ToString & " Records)")
                    Case "disk"
                        ExportResults = ExportReportToDisk(newDoc, Me.DiskFile, Me.Format)
                        LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Command Save to Disk=" & Me.DiskFile & " (" & newDoc.Rows.Count.ToString & " records)")
                    Case "email"
                        Dim Msg = " Command Line Send Email to " & Me.EMailTo
                        ' An invalid recipient is replaced by the SMTP error address, which has
                        ' already passed validation. The empty check that follows then catches a
                        ' recipient that is still blank.
                        If InvalidEmail(Me.EMailTo, False) Then
                            LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " ERROR- " & Msg & " so redirecting to " & LogEmail)
                            Me.EMailTo = LogEmail
                        End If
                        If Me.EMailTo = "" Then
                            LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " ERROR- " & Msg)
                        Else
                            ' For email, the report is first exported to DiskFile in the chosen
                            ' Format, and that same DiskFile path is then passed to SendMessage.
                            ExportResults = ExportReportToDisk(newDoc, Me.DiskFile, Me.Format)
                            SendMessage("", Me.EMailTo, Me.EmailCC, Me.EmailBCC, Me.EmailSubject, Me.EmailMessage, Me.DiskFile, False)
                            LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & Msg & " with attachment " & Me.EmailFile & " (" & newDoc.Rows.Count.ToString & " records)")
                        End If
                    Case Else
                        LogString.AppendLine(Now.ToString("dd-MMM-yyyy HH:mm") & " Cannot Process Output=" & Me.Output)
                End Select
                If Me.LogTo = "" Then
                Else
                    ' The mailed log holds only the lines written up to this point, so anything
                    ' appended later is not included.
                    SendMessage("", Me.LogTo, "", "", "Log File from Command Line Processing", LogString.ToString, "", False)
                End If
                ' The row count from the loaded document is stored as the record count in the
                ' history entry.
                SaveHistory(HistoryFile, "AlraTro Explorer", "View Report", "", ReportFile, StartTime, Now, "Processed Report via command line=" & Me.BatchFile, newDoc.Rows.Count.ToString, "Records")
            End If
            If Me.LogFile = "" Then
                ' With no logfile line, the log goes beside the batch file, for example
                ' "C:\jobs\daily.txt" becomes "C:\jobs\daily.log". AppendAllText adds to an
                ' existing file, so repeated runs build up in the same log.
                Me.LogFile = IO.Path.ChangeExtension(Me.BatchFile, "log")
            End If
            IO.File.AppendAllText(Me.LogFile, LogString.ToString)
        End Sub
        Public Function GetFormula() As clsReportFormulas
            Return xFormulas
        End Function
        Public Function GetFormulaCount() As Integer
            Return xFormulas.FormulaCount
        End Function
        ''' <summary>
        ''' The returned reference is the object ProcessCommand uses, so changes made through it
        ''' affect the next run unless LoadFile or Clear replaces it.
        ''' </summary>
        Public Function GetTableMappings() As clsReMap
            Return xMapping
        End Function
        Public Function GetMappingCount() As Integer
            Return xMapping.MapCount
        End Function
    End Class
End Namespace
