Imports System.IO
Imports System.Text

Namespace AlraTro
''' <summary>
''' The history settings (HistorySettings.xml, root HistorySettingsDoc) and the processing of the
''' history files of the shared folder: records from before RemoveBefore (1 January of the current
''' year unless set) are deleted, moved to the archive file, or moved and the rest merged into one
''' combined file.
''' </summary>
Public Class clsHistoryProcessing
    Inherits clsSettingDoc

    Public Frequency As String = "Monthly"
    Public Action As String = ""
    Public EmailTo As String = ""
    Public ArchiveFile As String = ""
    Public MergeFile As String = ""
    Public LockPassword As String = ""
    Public NextRun As Date = Now
    ''' <summary>A later year than today means the files were never processed.</summary>
    Public LastRun As Date = DateSerial(Today.Year + 1, 1, 1)
    ''' <summary>The cut-off of processing; it is not saved.</summary>
    Public RemoveBefore As Date = DateSerial(Today.Year, 1, 1)
    Public HistoryMessage As New StringBuilder

    ''' <summary>
    ''' The history files present in the shared folder: ViewerHistory*.xml by pattern, then the
    ''' others by exact name.
    ''' </summary>
    Public Shared Function HistoryFiles() As List(Of String)
        Dim Files As New List(Of String)(Directory.GetFiles(SharedFolder(), "ViewerHistory*.xml"))
        For Each sName As String In {"BurstHistory.xml", "ScheduleHistory.xml", "EngineHistory.xml", "History.xml"}
            If File.Exists(SharedFolder() & sName) Then Files.Add(SharedFolder() & sName)
        Next
        Return Files
    End Function

    ''' <summary>A missing file leaves the defaults.</summary>
    Public Sub LoadSettings(ByVal FileName As String)
        LoadDoc(FileName, "HistorySettingsDoc")
        Frequency = GetSettingNode("Frequency", Frequency)
        Action = GetSettingNode("Action", Action)
        EmailTo = GetSettingNode("EmailTo", EmailTo)
        ArchiveFile = GetSettingNode("ArchiveFile", ArchiveFile)
        MergeFile = GetSettingNode("MergeFile", MergeFile)
        LockPassword = GetSettingNode("LockPassword", LockPassword)
        If IsInternalDateTimeFormat(GetSettingNode("NextRun", "")) Then NextRun = DateTimeExtract(GetSettingNode("NextRun", ""))
        If IsInternalDateTimeFormat(GetSettingNode("LastRun", "")) Then LastRun = DateTimeExtract(GetSettingNode("LastRun", ""))
    End Sub

    ''' <summary>
    ''' Writes to the file LoadSettings read, or to HistorySettings.xml in the shared folder for a
    ''' fresh object. A LastRun never set (the settings window's fresh object) keeps the stored one.
    ''' </summary>
    Public Sub SaveSettings()
        If xmlDoc Is Nothing Then LoadDoc(SharedFolder() & "HistorySettings.xml", "HistorySettingsDoc")
        SaveSettingNode("Frequency", Frequency)
        SaveSettingNode("Action", Action)
        SaveSettingNode("EmailTo", EmailTo)
        SaveSettingNode("ArchiveFile", ArchiveFile)
        SaveSettingNode("MergeFile", MergeFile)
        SaveSettingNode("LockPassword", LockPassword)
        SaveSettingNode("NextRun", InternalDateTimeFormat(NextRun))
        If LastRun.Year <= Today.Year Then SaveSettingNode("LastRun", InternalDateTimeFormat(LastRun))
        SaveFile(xmlFile)
    End Sub

    ''' <summary>
    ''' Scheduled processing waits for NextRun and then moves it on by the frequency. A blank
    ''' action changes no file. The archive and the merged file are written before any log, so
    ''' that a failure leaves every log whole.
    ''' </summary>
    Public Sub ProcessHistory(ByVal Scheduled As Boolean)
        If Scheduled And NextRun > Now Then Exit Sub

        Dim CutOff As String = InternalDateTimeFormat(RemoveBefore)
        Dim Archive As New XDocument(New XElement("HistoryDoc"))
        If File.Exists(ArchiveFile) Then Archive = XDocument.Load(ArchiveFile)
        Dim Merged As New XDocument(New XElement("HistoryDoc"))
        Dim Summary As New StringBuilder
        Dim ChangedLogs As New Dictionary(Of String, XDocument)
        Summary.AppendLine("History Processing (" & Action & ") of records before " & PresentDateTime(CutOff))

        For Each sFile As String In HistoryFiles()
            Dim xLog As XDocument = XDocument.Load(sFile)
            Dim OldRecords = (From hr In xLog.Descendants("HistoryRecord") Where hr.Elements("Start").Value < CutOff).ToList
            If Action = "Delete" Or Action = "Move" Or Action = "Merge" Then
                If Not Action = "Delete" Then Archive.Root.Add(OldRecords)
                OldRecords.Remove()
                ChangedLogs.Add(sFile, xLog)
            End If
            If Action = "Merge" Then Merged.Root.Add(xLog.Descendants("HistoryRecord"))
            Summary.AppendLine(Path.GetFileName(sFile) & ": " & OldRecords.Count.ToString & " records processed")
        Next
        If Action = "Move" Or Action = "Merge" Then Archive.Save(ArchiveFile)
        If Action = "Merge" Then Merged.Save(MergeFile)
        For Each Log In ChangedLogs
            Log.Value.Save(Log.Key)
        Next

        LastRun = Now
        If Scheduled Then
            Do Until NextRun > Now
                Select Case Frequency
                    Case "Daily" : NextRun = NextRun.AddDays(1)
                    Case "Weekly" : NextRun = NextRun.AddDays(7)
                    Case Else : NextRun = NextRun.AddMonths(1)
                End Select
            Loop
        End If
        SaveSettings()

        If EmailTo <> "" Then
            HistoryMessage.Append(Summary.ToString)
            SendMessage("", EmailTo, "", "", "History Processing Summary", Summary.ToString, "", False)
        End If
    End Sub

    ''' <summary>Sends the whole log as an HTML table and keeps the HTML in HistoryMessage.</summary>
    Public Sub SendHistory(ByVal FileName As String, ByVal Address As String)
        Dim Body As String = BuildHistoryHTML(FileName, True)
        SendMessage("", Address, "", "", "History Log " & Path.GetFileNameWithoutExtension(FileName), Body, "", True)
        HistoryMessage.Append(Body)
    End Sub

    ''' <summary>
    ''' The records of the file as an HTML table, newest first; with AllRecords False only those
    ''' started today.
    ''' </summary>
    Public Function BuildHistoryHTML(ByVal FileName As String, ByVal AllRecords As Boolean) As String
        If Not File.Exists(FileName) Then Return "<p class=""cell"">No history file " & FileName & "</p>"
        Dim FromDate As String = If(AllRecords, "", InternalDateTimeFormat(Today))
        Dim Records = From hr In XDocument.Load(FileName).Descendants("HistoryRecord")
                      Where hr.Elements("Start").Value >= FromDate
                      Order By hr.Elements("Start").Value Descending
        Dim Fields() As String = {"Machine", "App", "Task", "User", "ID", "FileName", "Start", "Finish", "Comment", "Statistic", "StatisticField"}
        Dim Html As New StringBuilder("<table border=""1""><tr>")
        For Each sField As String In Fields
            Html.Append("<td class=""boldcell"">" & sField & "</td>")
        Next
        Html.AppendLine("</tr>")
        For Each hr As XElement In Records
            Html.Append("<tr>")
            For Each sField As String In Fields
                Html.Append("<td class=""cell"">" & Net.WebUtility.HtmlEncode(PresentDateTime(hr.Elements(sField).Value)) & "</td>")
            Next
            Html.AppendLine("</tr>")
        Next
        Html.Append("</table>")
        Return Html.ToString
    End Function
End Class
End Namespace
