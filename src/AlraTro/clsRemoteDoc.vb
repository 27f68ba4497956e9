Imports CrystalDecisions.CrystalReports.Engine
Imports System.Text
Imports System.Xml
Imports System.IO

Namespace AlraTro
''' <summary>
''' Applies remote command files dropped into a folder. Each XML file can run a schedule item,
''' change a schedule field or parameter value, add a history entry or send a mail message, and each
''' outcome is logged to a web page and a history file.
''' </summary>
Public Class clsRemoteDoc : Inherits clsSettingDoc

    Public RunNow As String
    ''' <summary>
    ''' Selection state lives at class level, so it carries from one element to the next and from
    ''' one file to the next. Only a SaveRpt element clears it; ParmValue is not cleared there.
    ''' </summary>
    Private ScheduleId, ReportProperty, ParmName, ParmValue, PropertyValue As String

    ''' <summary>
    ''' Created only in ProcessFolder, so the other methods that append to it must run through
    ''' ProcessFolder.
    ''' </summary>
    Private RemoteLog As StringBuilder

    ''' <summary>
    ''' Returns silently when the folder is missing or holds no XML files, and in that case no web
    ''' page is written. An exception from processing propagates, leaving that file in place and
    ''' skipping the page.
    ''' </summary>
    Public Sub ProcessFolder(ByRef crDoc As ReportDocument, ByVal myRemoteFolder As String)

        If Not System.IO.Directory.Exists(myRemoteFolder) Then Exit Sub

        Dim remoteFiles() As String = Directory.GetFiles(myRemoteFolder, "*.xml")
        If remoteFiles.Length = 0 Then Exit Sub

        'create new string builder for producing web page
        RemoteLog = New StringBuilder(3000)
        ' Lines end in HTML breaks because the log becomes the body of the Remote.html page.
        RemoteLog.Append("Remote Command Processing: " & Now.ToString("dd-MMM-yyyy HH:mm") & "</br>")
        For Each myFileName As String In remoteFiles
            RemoteLog.Append("Processing File " & myFileName & "</br>")
            ' Files are handled in the order GetFiles returns them, and the class-level selection
            ' fields are shared across them.
            ProcessRemoteFile(crDoc, myFileName)
            'delete each file once processed, so a later failure does not run it again
            File.Delete(myFileName)
        Next
        ' Written once, after every file, so the page holds the whole run's log.
        SaveRemoteWebPage(remoteFiles)

    End Sub

    ''' <summary>
    ''' Walks the loaded document and dispatches on element names. Inside a Remote element the order
    ''' matters: a selection element (GetRpt or GetParmRptID), then a field or parameter element,
    ''' then SaveRpt.
    ''' </summary>
    Private Sub ProcessRemoteFile(ByRef crDoc As ReportDocument, ByVal FileName As String)

        ' One start time is used for every history entry written from this file.
        Dim CommandTime As DateTime = Now
        ' Local, so it resets to True for each file. Once a parameter value is saved, any later
        ' SaveRpt in the same file makes no schedule change.
        Dim DocChanged As Boolean = True

        'load the file
        LoadDoc(FileName, "Remote")

        ' Top-level children include the XML declaration and comments as well as the document
        ' element, which is why those names are ignored below.
        For Each xNode As XmlNode In xmlDoc.ChildNodes
            Select Case xNode.Name

                Case "Remote"
                    For Each yNode As XmlNode In xNode.ChildNodes
                        Select Case yNode.Name
                            Case "RunNowID"
                                RemoteLog.Append("Run Item Now on Server.  ScheduleID= " & yNode.InnerText & "</br>")
                                ' Runs the item immediately, then records the request with start
                                ' and finish times around the run.
                                ProcessScheduleItem(crDoc, yNode.InnerText)
                                SaveHistory(SharedFolder() & "RemoteHistory.xml", "Remote", FileName, yNode.InnerText, "", CommandTime, Now, "Remote Request to Run Report", "", "")
                            Case "GetRpt"
                                RemoteLog.Append("Select an item for changes.  ScheduleID= " & yNode.InnerText & "</br>")
                                ScheduleID = yNode.InnerText
                            Case "GetParmRptID"
                                RemoteLog.Append("Select an item parameter for changes.  ScheduleID= " & yNode.InnerText & "</br>")
                                ScheduleID = yNode.InnerText
                            Case "GetParm"
                                RemoteLog.Append("Select an item parameter for changes.  Parameter= " & yNode.InnerText & "</br>")
                                ParmName = yNode.InnerText
                            Case "ParmValue"
                                RemoteLog.Append("Parameter New Value= " & yNode.InnerText & "</br>")
                                ParmValue = yNode.InnerText
                                ' Uses whatever ScheduleID and ParmName were set earlier, possibly
                                ' by an earlier file. The returned message, success or error,
                                ' becomes the history detail.
                                Dim MessageDetail As String = SaveParameterValue(ScheduleID, ParmName, ParmValue)
                                SaveHistory(SharedFolder() & "RemoteHistory.xml", "Remote", "Remote Folder Processing", ScheduleID, FileName, CommandTime, Now, MessageDetail, "", "")
                                DocChanged = False
                            Case "SaveRpt"
                                If DocChanged Then
                                    ' Example: GetRpt 12, Title X, then SaveRpt 12 saves Title=X
                                    ' on item 12. SaveRpt 13 instead writes an error history
                                    ' entry. An unset ReportProperty compares equal to an empty
                                    ' string here.
                                    If ScheduleID = yNode.InnerText And ReportProperty <> "" Then
                                        'must still be the same item - otherwise ignore
                                        SaveScheduleField(ScheduleID, ReportProperty, PropertyValue)
                                        SaveHistory(SharedFolder() & "RemoteHistory.xml", "Remote", FileName, ScheduleID, ReportProperty & "=" & PropertyValue, CommandTime, Now, "Remote Request to Modify " & ReportProperty, "", "")
                                    Else
                                        SaveHistory(SharedFolder() & "RemoteHistory.xml", "Remote", FileName, ScheduleID, ReportProperty & "=" & PropertyValue, CommandTime, Now, "Error Processing Remote Request", "", "")

                                    End If
                                End If
                                ' Cleared whether or not the save happened, so the next change
                                ' needs a fresh selection.
                                ScheduleID = ""
                                ReportProperty = ""
                                PropertyValue = ""
                                ParmName = ""
                            ' Any element name not matched above counts as a schedule field name.
                            ' If several appear before SaveRpt, only the last is saved.
                            Case Else
                                'all other fields will contain the report property
                                RemoteLog.Append("Modify Field.  Property= " & yNode.Name & "Value=" & yNode.InnerText & "</br>")
                                'save reportProperty and value
                                ReportProperty = yNode.Name
                                PropertyValue = yNode.InnerText

                        End Select
                    Next
                Case "NewLogEntry"
                    ProcessLogEntry(xNode)

                Case "cViewMAILDoc"
                    ProcessMailEntry(xNode)
                Case "#comment", "xml"
                    'ignore

                Case Else
                    ' Any unrecognised top-level element is recorded as an error but does not stop
                    ' the remaining elements.
                    SaveHistory(SharedFolder() & "RemoteHistory.xml", "Remote", FileName, ScheduleID, "Document=" & xNode.Name, CommandTime, Now, "Error Processing Remote Document", "", "")

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Builds one history entry from child elements. Each value has a default, so missing children
    ''' are allowed.
    ''' </summary>
    Private Sub ProcessLogEntry(ByVal xNode As XmlNode)
        Dim myLogReportID As String = ""
        Dim myLogStartTime As DateTime = Now
        Dim myLogFinishTime As DateTime = Now
        Dim myLogText As String = ""
        Dim myLogPages As String = ""
        ' The default target is the shared RemoteHistory.xml. A HistoryFile child overrides it
        ' with any path.
        Dim myLogPath As String = SharedFolder() & "RemoteHistory.xml"
        Dim myLogTask As String = "Remote"

        RemoteLog.Append("Run Item Now on Server.  ScheduleID= " & xNode.InnerText & "</br>")

        For Each xNode1 As XmlNode In xNode.ChildNodes
            Select Case xNode1.Name
                ' Two alternative element names are accepted for most values. When both appear,
                ' the later one wins.
                Case "LogReportID", "ID"
                    myLogReportID = xNode1.InnerText
                Case "LogDate", "HistoryDate"
                    ' A date that fails the format check leaves the default of the current time
                    ' rather than raising an error.
                    If IsInternalDateTimeFormat(xNode1.InnerText) Then myLogStartTime = DateTimeExtract(xNode1.InnerText)
                Case "LogFinish", "HistoryFinish"
                    If IsInternalDateTimeFormat(xNode1.InnerText) Then myLogFinishTime = DateTimeExtract(xNode1.InnerText)
                Case "LogText", "HistoryText"
                    myLogText = xNode1.InnerText
                Case "LogPages"
                    myLogPages = xNode1.InnerText
                Case "HistoryFile"
                    myLogPath = xNode1.InnerText
                Case "HistoryTask"
                    myLogTask = xNode1.InnerText
            End Select
        Next

        ' The detail column takes the class-level ReportProperty and PropertyValue as they
        ' currently stand, set by a Remote element's field and cleared by SaveRpt.
        SaveHistory(myLogPath, "AlraTro Scheduler", myLogTask, myLogReportID, Me.ReportProperty & "=" & Me.PropertyValue, myLogStartTime, myLogFinishTime, myLogText, myLogPages, "")

    End Sub

    ''' <summary>
    ''' Assembles one mail message from child elements in document order and sends it once at the
    ''' end. Elements may appear directly or inside an Extras element, and both are treated the
    ''' same. ToList is read but not passed to SendMessage.
    ''' </summary>
    Private Sub ProcessMailEntry(ByVal xNode As XmlNode)
        Dim myFrom As String = ""
        Dim MyTo As String = ""
        Dim myToList As String = ""
        Dim myToCc As String = ""
        Dim myToBcc As String = ""
        Dim mySubject As String = ""
        Dim myBody As String = ""
        Dim myAttach As String = ""
        Dim IsHTML As Boolean = False

        ' Pairs each Find with the next Replace. The replacement applies only to the body built so
        ' far, so Body must come before its Find/Replace pairs. A later Body element discards
        ' earlier replacements.
        Dim FindStr As String = ""
        For Each xNode1 As XmlNode In xNode.ChildNodes
            Select Case xNode1.Name
                Case "From"
                    myFrom = xNode1.InnerText
                Case "To"
                    MyTo = xNode1.InnerText
                Case "ToList"
                    myToList = xNode1.InnerText

                Case "ToCC"
                    myToCc = xNode1.InnerText
                Case "ToBCC"
                    myToBcc = xNode1.InnerText
                Case "Subject"
                    mySubject = xNode1.InnerText
                Case "Body"
                    myBody = xNode1.InnerText
                Case "Extras"
                    For Each xNode2 As XmlNode In xNode1.ChildNodes
                        Select Case xNode2.Name
                            Case "Find"
                                FindStr = xNode2.InnerText
                            Case "Replace"
                                'if find previously defined
                                If FindStr <> "" Then myBody = myBody.Replace(FindStr, xNode2.InnerText)
                                FindStr = ""
                            Case "HTML-File"
                                ' Appends the file's text to the body and marks the message as
                                ' HTML. A missing file throws out of the whole file's processing.
                                myBody = myBody & File.ReadAllText(xNode2.InnerText)
                                IsHTML = True
                            ' Example: Attach a.pdf then Attach b.pdf gives "a.pdf;b.pdf".
                            Case "Attach"
                                'this may be a list and will require special processing
                                Dim myAttachTest As String = xNode2.InnerText
                                If myAttach = "" Then
                                    myAttach = myAttachTest
                                Else
                                    myAttach = myAttach & ";" & myAttachTest
                                End If
                        End Select
                    Next
                Case "Find"
                    FindStr = xNode1.InnerText
                Case "Replace"
                    'if find previously defined
                    If FindStr <> "" Then myBody = myBody.Replace(FindStr, xNode1.InnerText)
                    FindStr = ""
                Case "HTML-File"
                    myBody = myBody & File.ReadAllText(xNode1.InnerText)
                    IsHTML = True
                Case "Attach"
                    'this may be a list and will require special processing
                    Dim myAttachTest As String = xNode1.InnerText
                    If myAttach = "" Then
                        myAttach = myAttachTest
                    Else
                        myAttach = myAttach & ";" & myAttachTest
                    End If
            End Select

        Next

        ' Empty strings are passed for any elements that were absent.
        SendMessage(myFrom, MyTo, myToCc, myToBcc, mySubject, myBody, myAttach, IsHTML)

    End Sub

    ''' <summary>
    ''' Loads schedule.xml, changes one field and writes it back, so each call rereads and rewrites
    ''' the whole file.
    ''' </summary>
    Private Sub SaveScheduleField(ByVal RecordKey As String, ByVal FieldName As String, ByVal FieldValue As String)
        Dim SourceDoc As New LanmeLin.AlraTro.clsScheduleDoc
        SourceDoc.LoadDoc(SharedFolder() & "schedule.xml", "Schedule")
        SourceDoc.SaveField("Schedule", "ScheduleRecord", "ScheduleID", RecordKey, FieldName, FieldValue)
        SourceDoc.SaveDoc(SharedFolder() & "schedule.xml")
    End Sub

    ''' <summary>
    ''' Returns a message in every case instead of throwing. The caller stores it as history detail.
    ''' </summary>
    Private Function SaveParameterValue(ByVal myID As String, ByVal myName As String, ByVal myValue As String) As String
        'get parameter record and save value
        Dim xMyDoc As New XmlDocument
        Dim xMyNode As XmlNode
        Dim xMyNodeList As XmlNodeList
        Dim myNodeMatch, myNodeMatchName As Boolean
        Dim myParmFile As String = SharedFolder() & "parameters.xml"
        Try
            If File.Exists(myParmFile) Then
                xMyDoc.Load(myParmFile)
                'try to find a matching node
                xMyNodeList = xMyDoc.GetElementsByTagName("ParameterRecord")
                If xMyNodeList Is Nothing Then
                    Return "No parameter values found"
                Else
                    ' Names and IDs match case-insensitively. The match test runs inside the
                    ' attribute loop, so it succeeds as soon as both attributes have been seen on
                    ' the record.
                    For Each xMyNode In xMyNodeList
                        'may be more than one name
                        myNodeMatch = False
                        myNodeMatchName = False
                        'check if name matches
                        For Each xMyattribute As XmlAttribute In xMyNode.Attributes
                            If xMyattribute.Name = "ParameterName" And xMyattribute.Value.ToLower = myName.ToLower Then
                                myNodeMatchName = True
                            End If
                            If xMyattribute.Name = "ScheduleID" And xMyattribute.Value.ToLower = myID.ToLower Then
                                myNodeMatch = True
                            End If
                            If myNodeMatch And myNodeMatchName Then
                                For Each xMyNode2 As XmlNode In xMyNode.ChildNodes
                                    'do the save here
                                    If xMyNode2.Name = "ParameterValue" Then
                                        xMyNode2.InnerText = myValue
                                        ' Saves and returns at the first ParameterValue child of
                                        ' the first matching record, so any later duplicate
                                        ' records stay unchanged.
                                        xMyDoc.Save(myParmFile)
                                        Return "Parameter value changed to " & myValue & " for ID=" & myID & " and Name=" & myName
                                    End If
                                Next
                            End If
                        Next
                    Next
                    ' Reached when no record has both a matching ScheduleID and ParameterName, or
                    ' when a matching record has no ParameterValue child.
                    Return "Parameter Node Not Found. ID= " & myID & " Name=" & myName
                End If
            Else
                Return "Cannot Find " & myParmFile
            End If
        Catch ex As Exception
            Return "Error during SaveParameterValue: " & ex.Message
        End Try
        Return "Unusual exit from SaveParameterValue"
    End Function

    ''' <summary>
    ''' Publishes the accumulated log as Remote.html through SaveWebPage.
    ''' </summary>
    Private Sub SaveRemoteWebPage(ByVal RemoteFiles() As String)
        SaveWebPage("Remote.html", "AlraTro Explorer Remote Processing", RemoteLog.ToString, False)
    End Sub

End Class
End Namespace
