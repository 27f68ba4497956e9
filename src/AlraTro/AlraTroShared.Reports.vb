' Sets up Crystal Reports documents and maintains the shared XML files under SharedFolder(). The
' report helpers connect a report and its subreports to databases, fill its parameters from a
' schedule's parameter list, and export or print it. LoginToDatabase and LoadParameter change the
' same ReportDocument that ExportReportToDisk and PrintReport then render. Export and print return
' failures as text beginning "ERROR:" instead of throwing. The schedule, config and busy helpers
' reload their file from disk on each call, so no document state is kept between calls.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Security

Namespace AlraTro
Partial Public Class AlraTroShared

    ''' <summary>
    ''' Applies logon details to every table of the main report and then to every table of each
    ''' subreport found in any section. It builds an HTML diagnostic listing each table's server,
    ''' database and security mode, and hands it to SaveWebPage as Database.html. Only the security
    ''' mode is written to the diagnostic, never the user or password. The subreport loop repeats
    ''' the main-report block, so a change to how credentials are chosen must be made in both
    ''' places.
    ''' </summary>
    Public Shared Sub LoginToDatabase(ByRef CrystalDoc As ReportDocument, ByVal DatabaseDoc As String)

        Dim myDoc As New clsDatabaseDoc
        Dim logonInfo As CrystalDecisions.Shared.TableLogOnInfo
        Dim myTables As CrystalDecisions.CrystalReports.Engine.Table
        Dim myObj As CrystalDecisions.CrystalReports.Engine.ReportObject
        Dim myObjects As CrystalDecisions.CrystalReports.Engine.Section
        Dim Desc As StringBuilder
        Desc = New StringBuilder
        ' The database document is loaded once; FindPassword is then called per table with the
        ' same path, and its results are read back through myDoc's properties.
        myDoc.LoadDoc(DatabaseDoc, "DatabaseDoc")

        Desc.AppendLine("<B>Database Diagnostics for " & CrystalDoc.FileName & "</b></p>")

        For Each myTables In CrystalDoc.Database.Tables

            Desc.AppendLine("[Main Report] Table=" & myTables.Name & "</br>")

            ' LogOnInfo is edited as a local object, and nothing reaches the table until
            ' ApplyLogOnInfo is called below.
            logonInfo = myTables.LogOnInfo

            ' FindPassword is given the table's current connection, so the User, Password,
            ' UseTrusted and location values read next can differ from table to table.
            myDoc.FindPassword(DatabaseDoc, logonInfo.ConnectionInfo)

            If myDoc.UseTrusted = True Then
                logonInfo.ConnectionInfo.IntegratedSecurity = True
            Else
                logonInfo.ConnectionInfo.IntegratedSecurity = False
                logonInfo.ConnectionInfo.UserID = myDoc.User
                logonInfo.ConnectionInfo.Password = myDoc.Password
            End If

            ' The server and database are replaced only when relocation is on and the new value is
            ' non-empty. For example, a blank NewServer with NewDatabase "Sales" keeps the
            ' report's server and switches only the database.
            If myDoc.SetLocation = True Then
                If Not myDoc.NewServer = "" Then
                    logonInfo.ConnectionInfo.ServerName = myDoc.NewServer
                End If

                If Not myDoc.NewDatabase = "" Then logonInfo.ConnectionInfo.DatabaseName = myDoc.NewDatabase

            End If

            myTables.ApplyLogOnInfo(logonInfo)

            Desc.AppendLine("Server=" & logonInfo.ConnectionInfo.ServerName & "</br>")
            Desc.AppendLine("Database=" & logonInfo.ConnectionInfo.DatabaseName & "</br>")
            If logonInfo.ConnectionInfo.IntegratedSecurity Then
                Desc.AppendLine("Integrated Security used</p>")
            Else
                Desc.AppendLine("User/Password Security used</p>")
            End If

        Next

        ' Subreports are not reached through CrystalDoc.Database, so each section's report objects
        ' are scanned and every SubreportObject is opened to reach its own tables.
        For Each myObjects In CrystalDoc.ReportDefinition.Sections
            For Each myObj In myObjects.ReportObjects
                If myObj.Kind = ReportObjectKind.SubreportObject Then
                    Dim Subreport As CrystalDecisions.CrystalReports.Engine.SubreportObject
                    Subreport = myObj
                    Dim mySubDoc As ReportDocument = Subreport.OpenSubreport(Subreport.SubreportName)

                    For Each myTables In mySubDoc.Database.Tables

                        Desc.AppendLine("[" & Subreport.SubreportName & "] Table=" & myTables.Name & "</br>")

                        logonInfo = myTables.LogOnInfo

                        myDoc.FindPassword(DatabaseDoc, logonInfo.ConnectionInfo)

                        If myDoc.UseTrusted = True Then
                            logonInfo.ConnectionInfo.IntegratedSecurity = True
                        Else
                            logonInfo.ConnectionInfo.IntegratedSecurity = False
                            logonInfo.ConnectionInfo.UserID = myDoc.User
                            logonInfo.ConnectionInfo.Password = myDoc.Password
                        End If

                        If myDoc.SetLocation = True Then
                            If Not myDoc.NewServer = "" Then
                                logonInfo.ConnectionInfo.ServerName = myDoc.NewServer
                            End If
                            If Not myDoc.NewDatabase = "" Then logonInfo.ConnectionInfo.DatabaseName = myDoc.NewDatabase
                        End If

                        myTables.ApplyLogOnInfo(logonInfo)

                        Desc.AppendLine("Server=" & logonInfo.ConnectionInfo.ServerName & "</br>")
                        Desc.AppendLine("Database=" & logonInfo.ConnectionInfo.DatabaseName & "</br>")
                        If logonInfo.ConnectionInfo.IntegratedSecurity Then
                            Desc.AppendLine("Integrated Security used</p>")
                        Else
                            Desc.AppendLine("User/Password Security used</p>")
                        End If

                    Next
                End If

            Next

        Next
        ' The diagnostic is saved only after both the main report and all subreports have been
        ' processed.
        SaveWebPage("Database.html", "Database Diagnostics", Desc.ToString, False)


    End Sub
    ''' <summary>
    ''' Sets the current values of each main-report parameter from the named values in ParameterList
    ''' and returns an HTML trace of what it did. Parameters fall into three branches: multi-value,
    ''' range, or single discrete. Date and DateTime parameters get converted dates. Other kinds get
    ''' the raw text unless it parses as a date with year 2000 or later.
    ''' </summary>
    Public Shared Function LoadParameter(ByRef CrystalDoc As ReportDocument, ByVal ScheduleID As String, ByVal ParameterList As clsReportParameters, ByVal myTagFile As String, ByVal myTimeZone As String) As String

        ' nb - loading parameter will be done into the definition rather than the instance
        Dim msg As New StringBuilder
        msg.Append("LoadParameter" & "</br>")
        Dim iCount As Integer
        ' A report without parameters returns early with a two-line trace and nothing applied.
        If CrystalDoc.DataDefinition.ParameterFields.Count = 0 Then
            msg.Append("No Parameters in Report" & "</br>")
            Return msg.ToString
        End If
        Dim myparamname As String
        Dim mydate As Date
        Dim myRangeVals As ParameterRangeValue
        Dim myParameters As ParameterValues
        Dim myValue As String
        Dim myDiscVals As ParameterDiscreteValue
        Dim myStart, myEnd As String
        Dim myArray() As String
        myParameters = New ParameterValues

        For iCount = 0 To CrystalDoc.DataDefinition.ParameterFields.Count - 1
            ' myParameters is shared by every iteration, so it is cleared first to stop one
            ' parameter's values from being applied to the next.
            myParameters.Clear()

            myparamname = CrystalDoc.DataDefinition.ParameterFields(iCount).Name
            msg.Append("Processing Parameter " & iCount.ToString & " (" & myparamname & ") in Report" & "</br>")
            msg.Append("Report Name=" & CrystalDoc.DataDefinition.ParameterFields(iCount).ReportName & "</br>")

            ' Parameters with a non-empty ReportName belong to a subreport and are skipped; only
            ' the trace lines above are written for them.
            If CrystalDoc.DataDefinition.ParameterFields(iCount).ReportName = "" Then

                If CrystalDoc.DataDefinition.ParameterFields(iCount).EnableAllowMultipleValue = True Then

                    ' Handle Multiple Values
                    Dim myParamVals As ParameterDiscreteValue
                    Dim myParam As ParameterFieldDefinition
                    Dim myMultiValues As String
                    Dim myVal As String
                    ' clear values
                    myParam = CrystalDoc.DataDefinition.ParameterFields(iCount)
                    ' Old current values are cleared so the new list replaces them rather than
                    ' adding to them.
                    myParam.CurrentValues.Clear()
                    myParameters.Clear()
                    myMultiValues = ParameterList.GetValuebyName(CrystalDoc.DataDefinition.ParameterFields(iCount).Name)
                    msg.Append("Investigating MultiValues=" & myMultiValues & "</br>")
                    ' The value text is split on "|" into one discrete value per piece. For
                    ' example, "North|South" yields two values, and a value with no "|" yields
                    ' one.
                    myArray = Split(myMultiValues, "|")
                    For Each myVal In myArray
                        myParamVals = New ParameterDiscreteValue
                        If CrystalDoc.DataDefinition.ParameterFields(iCount).ParameterValueKind = ParameterValueKind.DateTimeParameter _
                        Or CrystalDoc.DataDefinition.ParameterFields(iCount).ParameterValueKind = ParameterValueKind.DateParameter Then
                            myParamVals.Value = GetDateValueField(myVal)
                        Else
                            mydate = GetDateValueField(myVal)
                            ' For non-date parameters, a parsed year before 2000 is taken to mean
                            ' the text is not a date, so the original text is kept. A later year
                            ' makes the value the date's default string form.
                            If mydate.Year < 2000 Then
                                myParamVals.Value = myVal
                            Else
                                myParamVals.Value = mydate.ToString
                            End If
                        End If
                        ' now add properly formatted multi value to parameter
                        myParameters.Add(myParamVals)
                    Next

                    myParam.ApplyCurrentValues(myParameters)

                ElseIf CrystalDoc.DataDefinition.ParameterFields(iCount).DiscreteOrRangeKind = DiscreteOrRangeKind.RangeValue Then

                    ' Handle Range Values
                    Dim myParam As ParameterFieldDefinition
                    myParam = CrystalDoc.DataDefinition.ParameterFields(iCount)
                    myRangeVals = New ParameterRangeValue
                    ' check for range and handle
                    Dim myValue2 As String = ParameterList.GetValuebyName(CrystalDoc.DataDefinition.ParameterFields(iCount).Name)
                    ' GetStartRange and GetEndRange split the single stored string into the two
                    ' ends of the range, and each end is then converted separately by the same
                    ' year-2000 rule.
                    myStart = GetStartRange(myValue2)
                    myEnd = GetEndRange(myValue2)
                    msg.Append("Investigating Range: " & myStart & " to " & myEnd & "</br>")

                    If CrystalDoc.DataDefinition.ParameterFields(iCount).ParameterValueKind = ParameterValueKind.DateTimeParameter _
                    Or CrystalDoc.DataDefinition.ParameterFields(iCount).ParameterValueKind = ParameterValueKind.DateParameter Then
                        myRangeVals.StartValue = GetDateValueField(myStart)
                        myRangeVals.EndValue = GetDateValueField(myEnd)
                    Else
                        mydate = GetDateValueField(myStart)
                        If mydate.Year < 2000 Then
                            myRangeVals.StartValue = myStart
                        Else
                            myRangeVals.StartValue = mydate.ToString
                        End If
                        mydate = GetDateValueField(myEnd)
                        If mydate.Year < 2000 Then
                            myRangeVals.EndValue = myEnd
                        Else
                            myRangeVals.EndValue = mydate.ToString
                        End If
                    End If
                    ' A range parameter receives exactly one ParameterRangeValue.
                    myParameters.Add(myRangeVals)
                    myParam.ApplyCurrentValues(myParameters)

                Else

                    Dim myParam As ParameterFieldDefinition = CrystalDoc.DataDefinition.ParameterFields(iCount)
                    myDiscVals = New ParameterDiscreteValue
                    myValue = ParameterList.GetValuebyName(CrystalDoc.DataDefinition.ParameterFields(iCount).Name)
                    If CrystalDoc.DataDefinition.ParameterFields(iCount).ParameterValueKind = ParameterValueKind.DateTimeParameter _
                    Or CrystalDoc.DataDefinition.ParameterFields(iCount).ParameterValueKind = ParameterValueKind.DateParameter Then
                        myDiscVals.Value = GetDateValueField(myValue)
                    Else
                        If CrystalDoc.DataDefinition.ParameterFields(iCount).ParameterValueKind = ParameterValueKind.BooleanParameter Then
                            ' Only the exact text "True" gives True; "true", "1" or an empty value
                            ' all give False.
                            If myValue = "True" Then
                                myDiscVals.Value = True
                            Else
                                myDiscVals.Value = False
                            End If
                        Else
                            ' An empty value is passed through unchanged rather than being parsed.
                            If myValue = "" Then
                                myDiscVals.Value = myValue
                            Else
                                ' Text starting with a digit is kept as typed. For example, "42"
                                ' or "2024-01-05" is never reformatted by this branch.
                                If IsNumeric(myValue.Substring(0, 1)) Then
                                    myDiscVals.Value = myValue
                                Else
                                    Dim myVal = GetDateValueField(myValue)
                                    ' Text that does not parse to a year of 2000 or later goes
                                    ' through ProcessFields with the schedule, tag file and time
                                    ' zone, so its result can depend on those inputs.
                                    If myVal.Year < 2000 Then
                                        ' now handle some specific terms occurring in parameter values. Certain parameters can have text values
                                        myDiscVals.Value = ProcessFields(myValue, ScheduleID, ParameterList, myTagFile, myTimeZone)
                                        msg.Append("Investigating Single Value=" & myValue & "</br>")
                                    Else
                                        ' A recognised date is sent as dd-MMM-yyyy text, because
                                        ' the parameter itself is not a date type.
                                        myDiscVals.Value = myVal.ToString("dd-MMM-yyyy")
                                        msg.Append("Investigating Single Date Value=" & myVal.ToString("dd-MMM-yyyy") & "</br>")
                                    End If
                                End If
                            End If
                        End If
                    End If
                    myParameters.Add(myDiscVals)
                    myParam.ApplyCurrentValues(myParameters)

                End If

            End If


        Next

        Return msg.ToString

    End Function
    ''' <summary>
    ''' Exports the report to FileName in the format named by FileFormat, which is matched
    ''' case-insensitively. The name is always returned with a status text and no exception escapes.
    ''' </summary>
    Public Shared Function ExportReportToDisk(ByRef CrystalDoc As ReportDocument, ByVal FileName As String, ByVal FileFormat As String) As String

        Try
            Select Case FileFormat.ToLower
                Case "acrobat file"
                    CrystalDoc.ExportToDisk(ExportFormatType.PortableDocFormat, FileName)
                Case "crystal report"
                    CrystalDoc.ExportToDisk(ExportFormatType.CrystalReport, FileName)
                Case "rptr locked crystal report"
                    CrystalDoc.ExportToDisk(ExportFormatType.RPTR, FileName)
                Case "excel"
                    CrystalDoc.ExportToDisk(ExportFormatType.Excel, FileName)
                ' Two names lead to the same ExcelRecord export.
                Case "excel record", "excel data only"
                    CrystalDoc.ExportToDisk(ExportFormatType.ExcelRecord, FileName)
                Case "excel workbook"
                    CrystalDoc.ExportToDisk(ExportFormatType.ExcelWorkbook, FileName)
                Case "rich text"
                    CrystalDoc.ExportToDisk(ExportFormatType.RichText, FileName)
                Case "editable rich text"
                    CrystalDoc.ExportToDisk(ExportFormatType.EditableRTF, FileName)
                Case "text file"
                    CrystalDoc.ExportToDisk(ExportFormatType.Text, FileName)
                Case "csv file"
                    CrystalDoc.ExportToDisk(ExportFormatType.CharacterSeparatedValues, FileName)
                Case "tab file"
                    CrystalDoc.ExportToDisk(ExportFormatType.TabSeperatedText, FileName)
                Case "html document"
                    CrystalDoc.ExportToDisk(ExportFormatType.HTML32, FileName)
                Case "dhtml document"
                    CrystalDoc.ExportToDisk(ExportFormatType.HTML40, FileName)
                Case "ms word"
                    CrystalDoc.ExportToDisk(ExportFormatType.WordForWindows, FileName)
                Case "xml"
                    CrystalDoc.ExportToDisk(ExportFormatType.Xml, FileName)
                Case Else
                    ' An unknown format name is thrown here only so the Catch below turns it into
                    ' an "ERROR:" return string, like any export failure.
                    Throw New ArgumentException("Unknown export format")
            End Select
            Return "Disk Export to " & FileName
        Catch ex As Exception
            Return "ERROR:" & ex.Message & " with export to " & FileName & ", format=" & FileFormat
        End Try

    End Function
    ''' <summary>
    ''' Sends the report to the named printer and returns a status string; failures are returned as
    ''' "ERROR:" plus the exception message.
    ''' </summary>
    Public Shared Function PrintReport(ByRef CrystalDoc As ReportDocument, ByVal PrinterName As String, ByVal Orientation As String) As String

        Try

            ' The printer is set before PrintToPrinter, so the job goes to that printer rather
            ' than the report's saved one.
            CrystalDoc.PrintOptions.PrinterName = PrinterName
            ' A blank or other orientation keeps the report's own.
            If Orientation = "Landscape" Then CrystalDoc.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            If Orientation = "Portrait" Then CrystalDoc.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            ' One copy, collated, pages 1 to 9999, which in effect covers the whole report for any
            ' shorter document.
            CrystalDoc.PrintToPrinter(1, True, 1, 9999)

            Return "Printed to " & PrinterName

        Catch ex As Exception

            Return "ERROR:" & ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Validates a burst From/To range against ListCount and returns an empty string when it is
    ''' valid, or the message to show otherwise. Blank or non-numeric values fall back to 0 for From
    ''' and ListCount for To. For example, "", "" with ListCount 5 becomes 0 to 5 and is valid,
    ''' while "3", "2" returns the "equal to or larger than 3" message.
    ''' </summary>
    Public Shared Function CheckBurstRange(ByVal FromVal As String, ByVal ToVal As String, ByVal ListCount As Integer) As String

        Dim iFrom, iTo As Integer

        If FromVal = "" Then FromVal = "0"
        If ToVal = "" Then ToVal = ListCount.ToString

        If Not IsNumeric(FromVal) Then FromVal = "0"
        If Not IsNumeric(ToVal) Then ToVal = ListCount.ToString
        iFrom = CInt(FromVal)

        ' From is checked before To, so only the first problem found is reported.
        If iFrom < 0 Or iFrom > ListCount Then
            Return "'From' Value Must be between 0 and " & ListCount.ToString
        End If
        iTo = CInt(ToVal)
        If iTo < 0 Or iTo > ListCount Then
            Return "'To' Value Must be between 0 and " & ListCount.ToString
        End If
        If iTo < iFrom Then
            Return "'To' Value Must be equal to or larger than " & iFrom.ToString
        End If

        Return ""

    End Function
    Public Shared Function AttributeString(ByVal myInfo As ConnectionInfo) As String

        Dim myBuilder As New StringBuilder
        Dim myAttribute As NameValuePairs2
        Dim i As Integer

        For i = 0 To myInfo.Attributes.Collection.Count - 1
            myAttribute = myInfo.Attributes.Collection(i)
            myBuilder.AppendLine("<Item>")
            myBuilder.AppendLine("</Item>")
        Next

        Return myBuilder.ToString

    End Function
    ''' <summary>
    ''' Returns True only for the exact option "In Body" combined with one of the six text-based
    ''' format names. Unlike ExportReportToDisk, these comparisons are case-sensitive.
    ''' </summary>
    Public Shared Function ApplyInBody(ByVal myOption As String, ByVal myFormat As String) As Boolean

        If myOption = "In Body" And (myFormat = "Text File" Or myFormat = "CSV File" Or myFormat = "Tab File" _
        Or myFormat = "HTML Document" Or myFormat = "DHTML Document" Or myFormat = "XML") Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns the inner text of the first direct child whose name equals sTag, or "" when there is
    ''' none. Deeper descendants are not searched, and "" cannot be told apart from a matching
    ''' element whose text is empty.
    ''' </summary>
    Public Shared Function SearchForTag(ByVal xNode As XmlNode, ByVal sTag As String) As String

        Dim tNode As XmlNode

        For Each tNode In xNode.ChildNodes

            If tNode.Name = sTag Then
                Return tNode.InnerText
            End If

        Next

        Return ""

    End Function
    ''' <summary>
    ''' Creates an element, appends it as the last child of ParentNode, and returns it so callers
    ''' can nest further elements under it.
    ''' </summary>
    Public Shared Function AddXMLElement(ByRef xmlDoc As XmlDocument, ByRef ParentNode As XmlNode, _
    ByVal ElementName As String, ByVal ElementText As String) As XmlElement

        Dim xmlEle As XmlElement

        xmlEle = xmlDoc.CreateElement(ElementName)
        ParentNode.AppendChild(xmlEle)

        ' With empty text the element stays empty, which suits containers that will receive
        ' children.
        If Not ElementText = "" Then

            xmlEle.InnerText = ElementText

        End If

        Return xmlEle

    End Function
    ''' <summary>
    ''' Works like SearchForTag but returns the first matching direct child node itself, or Nothing,
    ''' so callers must check for Nothing before use.
    ''' </summary>
    Public Shared Function SearchForNode(ByVal xNode As XmlNode, ByVal sTag As String) As XmlNode

        Dim tNode As XmlNode

        For Each tNode In xNode.ChildNodes

            If tNode.Name = sTag Then
                Return tNode
            End If
        Next


        Return Nothing

    End Function
    ''' <summary>
    ''' Builds the text of a new XML document: a UTF-8 declaration, comment lines naming the
    ''' application, its file version, the current year, the creation time and FileName, then an
    ''' empty RootDoc element.
    ''' </summary>
    Public Shared Function XMLHeader(ByVal FileName As String, ByVal RootDoc As String) As String
        Dim myReturn As String

        ' The version comes from the file version resource of the assembly that contains this
        ' code.
        Dim MyVersion As String = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion

        myReturn = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>" & vbCrLf & _
                   "<!-- XML File Created by " & ApplicationName() & " -->" & vbCrLf & _
                   "<!--  Developed by AlraTro Ltd -->" & vbCrLf & _
                   "<!-- (c) " & Now.Year.ToString & " AlraTro Ltd -->" & vbCrLf & _
                   "<!-- " & ApplicationName() & " version " & MyVersion & " -->" & vbCrLf & _
                   "<!-- www.alratro.com for further details -->" & vbCrLf & _
                   "<!-- Created " & Now.ToString("dd-MMM-yyyy HH:mm") & " -->" & vbCrLf & _
                   "<!-- Original XML File Name is " & FileName & " -->" & vbCrLf & _
                   "<" & RootDoc & ">" & vbCrLf & _
                   "</" & RootDoc & ">" & vbCrLf

        Return myReturn

    End Function
    ''' <summary>
    ''' Reads schedule.xml from the shared folder with root "Schedule" and returns GetFieldList's
    ''' result for the WorkGroup field.
    ''' </summary>
    Public Shared Function WorkGroupList() As String()

        Dim sDoc As New clsRecordDoc

        sDoc.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")

        Return sDoc.GetFieldList("WorkGroup")

    End Function
    ''' <summary>
    ''' Same as WorkGroupList, but for the ScheduleFrequency field.
    ''' </summary>
    Public Shared Function FrequencyList() As String()

        Dim sDoc As New clsRecordDoc

        sDoc.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")

        Return sDoc.GetFieldList("ScheduleFrequency")

    End Function
    ''' <summary>
    ''' Returns the ScheduleID of every ScheduleRecord whose WorkGroup equals GroupName. A blank
    ''' group, a missing schedule.xml or no matches all return a one-element array holding "", never
    ''' an empty array.
    ''' </summary>
    Public Shared Function GetWorkGroupMembers(ByVal GroupName As String) As String()

        Dim xdoc As XDocument
        Dim iCount As Integer

        Dim path As String = SharedFolder() & "schedule.xml"
        If GroupName = "" Then
            Dim myArray(0) As String
            myArray(0) = ""
            Return myArray
        End If

        If File.Exists(path) Then
            xdoc = XDocument.Load(path)
        Else
            Dim myArray(0) As String
            myArray(0) = ""
            Return myArray
        End If

        ' Members is a deferred LINQ query, so each Count and ElementAtOrDefault call below runs
        ' it again over the loaded document.
        Dim Members = From x2 In xdoc.Descendants("ScheduleRecord") _
                    Where x2.Elements("WorkGroup").Value() = GroupName _
                    Select New With {.ID = x2.Element("ScheduleID").Value()}

        If Members.Count < 1 Then
            Dim myArray(0) As String
            myArray(0) = ""
            Return myArray
        End If

        Dim MemberIDs(Members.Count - 1) As String

        For iCount = 0 To Members.Count - 1
            ' Each entry is the ScheduleID of a schedule record whose WorkGroup element equals
            ' the group name exactly.
            MemberIDs(iCount) = Members.ElementAtOrDefault(iCount).ID
        Next

        Return MemberIDs

    End Function
    ''' <summary>
    ''' Writes one field value into every schedule of a work group. The file is loaded once, each
    ''' member record is updated, and the file is saved once at the end.
    ''' </summary>
    Public Shared Sub ApplyWorkGroupField(ByVal WorkGroupName As String, ByVal FieldName As String, ByVal FieldValue As String)

        Dim mySchedules() As String = GetWorkGroupMembers(WorkGroupName)
        Dim sSchedule As String
        Dim ScheduleDoc As New clsRecordDoc

        ' An empty FieldValue makes the whole call do nothing, so this route cannot blank a field.
        If FieldValue = "" Then Exit Sub

        ScheduleDoc.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")
        For Each sSchedule In mySchedules
            ScheduleDoc.SaveField("Schedule", "ScheduleRecord", "ScheduleID", sSchedule, FieldName, FieldValue)
        Next
        ScheduleDoc.SaveDoc(SharedFolder() & "schedule.xml")

    End Sub
    ''' <summary>
    ''' Appends one history entry recording the machine name and the current Windows account along
    ''' with the given task details.
    ''' </summary>
    Public Shared Sub SaveHistory(ByVal HistoryFile As String, ByVal myApp As String, ByVal myTask As String, ByVal myID As String, _
    ByVal FileRef As String, ByVal myStart As Date, ByVal myEnd As Date, ByVal myComment As String, _
    ByVal StatsVal As String, ByVal StatsField As String)
        ' instruction to save the history if necessary
        Dim myHistory As New clsHistory
        ' An empty history file name turns history off for the call.
        If HistoryFile = "" Then Exit Sub
        ' A name with no backslash is treated as relative to the shared folder. For example,
        ' "hist.xml" becomes SharedFolder() & "hist.xml", while a path such as "C:\Logs\hist.xml"
        ' is used as given.
        If HistoryFile.IndexOf("\") < 0 Then HistoryFile = SharedFolder() & HistoryFile
        myHistory.AddItem(HistoryFile, My.Computer.Name, myApp, myTask, myID, System.Security.Principal.WindowsIdentity.GetCurrent().Name, FileRef, myStart, myEnd, myComment, StatsVal, StatsField)
        myHistory = Nothing

    End Sub
    ''' <summary>
    ''' Reads one setting from config.xml in the shared folder, reloading the file on each call.
    ''' </summary>
    Public Shared Function GetConfigTag(ByVal Tag As String, ByVal myDefault As String) As String

        ' found in config document

        Dim mySettings As New clsSettingDoc
        Dim myReturn As String

        mySettings.LoadDoc(SharedFolder() & "config.xml", "ConfigDoc")
        myReturn = mySettings.GetSettingNode(Tag, myDefault)
        ' A stored empty value also falls back to the default, so an empty string cannot be
        ' returned as a setting unless myDefault is empty.
        If myReturn = "" Then myReturn = myDefault
        Return myReturn

    End Function
    ''' <summary>
    ''' Loads config.xml, sets one setting node, and writes the document back to the file path that
    ''' the setting document reports.
    ''' </summary>
    Public Shared Sub SetConfigTag(ByVal TagName As String, ByVal TagValue As String)

        Dim myReport As New clsSettingDoc

        myReport.LoadDoc(SharedFolder() & "config.xml", "ConfigDoc")
        myReport.SaveSettingNode(TagName, TagValue)
        myReport.SaveFile(myReport.xmlFile)
        myReport = Nothing

    End Sub
    ''' <summary>
    ''' The busy flag is simply whether Busy.xml exists in the shared folder; its contents are not
    ''' read.
    ''' </summary>
    Public Shared Function IsBusy() As Boolean

        If File.Exists(SharedFolder() & "Busy.xml") Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Starts a fresh BusyDoc holding only the message and writes it to Busy.xml, replacing any
    ''' earlier busy message. IsBusy reports True from then on, as long as the file exists.
    ''' </summary>
    Public Shared Sub SetBusy(ByVal BusyMessage As String)

        Dim BusyDoc As New clsSettingDoc

        BusyDoc.ClearXML("BusyDoc")
        BusyDoc.SetNodeValue("BusyDoc", "BusyMessage", BusyMessage)
        BusyDoc.SaveFile(SharedFolder() & "Busy.xml")

    End Sub

End Class
End Namespace
