' Shows history records from XML files in the shared folder in a grid, filtered by a chosen source
' file and date range. On load the form restores its saved placement, fills both combos and then
' applies saved column widths. Setting either combo raises its SelectedIndexChanged handler, which
' reloads the grid through LoadDates and LoadGrid and stores the choice with SetUserReg. The grid
' can be exported to CSV, the source file can be sent to an email address through
' clsHistoryProcessing, and window placement and column widths are saved when the form closes.
Imports System.Xml
Imports System.Xml.Linq
Imports System.IO
Imports LanmeLin.AlraTro

Public Class frmViewHistory
    ''' <summary>
    ''' Holds the document for the selected source; LoadGrid replaces it on each reload.
    ''' </summary>
    Dim xLog As XDocument
    ''' <summary>
    ''' StartDate and EndDate are set by LoadDates in InternalDateTimeFormat and compared as text
    ''' against each record's Start value, so the range only works as intended if Start is stored in
    ''' the same format.
    ''' </summary>
    Dim StartDate As String
    Dim EndDate As String

    Private Sub LoadCombos()
        'load current values from settings
        Dim SavedSource As String = GetUserReg("Software\AlraTro\Explorer\History", "Source")
        Dim SavedFilter As String = GetUserReg("Software\AlraTro\Explorer\History", "Filter")


        'load values for combos
        cmbSource.Items.Clear()
        ' A source is offered only when its file exists, and the order of these checks sets which
        ' source is at index 0.
        If File.Exists(SharedFolder() & "History.xml") = True Then
            cmbSource.Items.Add("History")
        End If
        If File.Exists(SharedFolder() & "ViewerHistory.xml") = True Then
            cmbSource.Items.Add("ViewerHistory")
        End If
        If File.Exists(SharedFolder() & "ViewerHistory-" & Environment.UserName & ".xml") = True Then
            cmbSource.Items.Add("ViewerHistory-" & Environment.UserName)
        End If
        If File.Exists(SharedFolder() & "RemoteHistory.xml") = True Then
            cmbSource.Items.Add("RemoteHistory")
        End If
        If File.Exists(SharedFolder() & "BurstHistory.xml") = True Then
            cmbSource.Items.Add("BurstHistory")
        End If
        If File.Exists(SharedFolder() & "BurstDetail.xml") = True Then
            cmbSource.Items.Add("BurstDetail")
        End If
        If File.Exists(SharedFolder() & "ScheduleHistory.xml") = True Then
            cmbSource.Items.Add("ScheduleHistory")
        End If
        If File.Exists(SharedFolder() & "EngineHistory.xml") = True Then
            cmbSource.Items.Add("EngineHistory")
        End If
        If File.Exists(SharedFolder() & "CombinedHistory.xml") = True Then
            cmbSource.Items.Add("CombinedHistory")
        End If
        If File.Exists(SharedFolder() & "ExcelMacro.xml") = True Then
            cmbSource.Items.Add("ExcelMacro")
        End If
        If File.Exists(SharedFolder() & "ExcelDetail.xml") = True Then
            cmbSource.Items.Add("ExcelDetail")
        End If
        If File.Exists(SharedFolder() & "Trace.xml") = True Then
            cmbSource.Items.Add("Trace")
        End If

        If cmbSource.Items.Count > 0 Then

            ' Selecting an item raises cmbSource_SelectedIndexChanged. At this point the filter
            ' combo has not been filled yet, so LoadDates matches no case and leaves the dates
            ' unchanged. The grid loads again once the filter is selected below.
            If SavedSource = "" And cmbSource.Items.Count > 0 Then
                cmbSource.SelectedIndex = 0
            Else
                cmbSource.SelectedItem = SavedSource
            End If
        End If

        cmbFilter.Items.Clear()
        cmbFilter.Items.Add("Today")
        cmbFilter.Items.Add("Yesterday")
        cmbFilter.Items.Add("Previous 7 Days")
        cmbFilter.Items.Add("This Week")
        cmbFilter.Items.Add("All")

        ' Selecting a filter raises cmbFilter_SelectedIndexChanged, which reloads the grid using
        ' the source already chosen above.
        If SavedFilter = "" Then
            cmbFilter.SelectedIndex = 0
        Else
            cmbFilter.SelectedItem = SavedFilter
        End If

    End Sub

    Private Sub LoadDates()
        Dim Dayn As Integer
        'set start and end date for when filter changes
        Select Case cmbFilter.Text
            Case "Today"
                StartDate = InternalDateTimeFormat(Today)
                EndDate = InternalDateTimeFormat(Today.AddDays(1).AddMinutes(-1))
            Case "Yesterday"
                StartDate = InternalDateTimeFormat(Today.AddDays(-1))
                EndDate = InternalDateTimeFormat(Today.AddMinutes(-1))
            Case "Previous 7 Days"
                StartDate = InternalDateTimeFormat(Today.AddDays(-7))
                EndDate = InternalDateTimeFormat(Today.AddDays(1).AddMinutes(-1))
            Case "This Week"
                ' DayOfWeek counts Sunday as 0, so the week starts on Sunday. For example, on a
                ' Wednesday Dayn is 3 and StartDate is three days back; on a Sunday it is today.
                Dayn = Today.DayOfWeek
                StartDate = InternalDateTimeFormat(Today.AddDays(-Dayn))
                EndDate = InternalDateTimeFormat(Today.AddDays(1).AddMinutes(-1))
            Case "All"
                StartDate = InternalDateTimeFormat(DateSerial(2011, 1, 1))
                EndDate = InternalDateTimeFormat(Today.AddDays(1).AddMinutes(-1))
        End Select
    End Sub
    Private Sub LoadGrid()
        ' With no source selected there is no file to read, and the grid keeps whatever it showed
        ' before.
        If cmbSource.Text = "" Then
            Exit Sub
        End If
        xLog = New XDocument
        ' The file name is the combo text plus .xml, matching the names that LoadCombos added.
        xLog = XDocument.Load(SharedFolder() & cmbSource.Text & ".xml")
        LoadDates()

        ' The query is deferred and runs at ToList. The grid columns follow the order of these
        ' named fields, and SaveFormSettings and SetColWidth store column widths by that position.
        Dim Results = From hr In xLog.Descendants("HistoryRecord") _
              Where hr.Elements("Start").Value >= StartDate And hr.Elements("Start").Value <= EndDate _
              Select Machine = hr.Elements("Machine").Value, App = hr.Elements("App").Value, _
                     Task = hr.Elements("Task").Value, User = hr.Elements("User").Value, ID = hr.Elements("ID").Value, _
                     FileName = hr.Elements("FileName").Value, _
                     Start = PresentDateTime(hr.Elements("Start").Value), _
                     Finish = PresentDateTime(hr.Elements("Finish").Value), _
                     Comment = hr.Elements("Comment").Value, _
                     Statistic = hr.Elements("Statistic").Value, StatsField = hr.Elements("StatisticField").Value

        ' Binding a fresh list replaces the rows from any earlier source or filter.
        dgHistory.DataSource = Results.ToList
        dgHistory.Refresh()
    End Sub

    Private Sub frmViewHistory_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SaveFormSettings()
    End Sub

    Private Sub frmViewHistory_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadFormSettings()
        ' LoadCombos runs before SetColWidth so that the grid already has columns when the saved
        ' widths are applied. If no source file exists, there are no columns and no widths are
        ' set.
        LoadCombos()
        SetColWidth()
    End Sub

    Private Sub cmbFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFilter.SelectedIndexChanged
        LoadGrid()
        ' The filter is saved only after the grid has reloaded, so a load that throws leaves the
        ' old saved value in place.
        SetUserReg("Software\AlraTro\Explorer\History", "Filter", cmbFilter.Text)

    End Sub

    Private Sub cmbSource_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSource.SelectedIndexChanged
        LoadGrid()
        SetUserReg("Software\AlraTro\Explorer\History", "Source", cmbSource.Text)
    End Sub
    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        'show dialog for saving file name
        'then export the datagrid

        Dim Response As Windows.Forms.DialogResult
        Dim FD As New SaveFileDialog
        FD.InitialDirectory = SharedFolder()
        ' CSV is the default filter; the second option lets the user pick any file name.
        FD.Filter = "History Export (*.csv)|*.csv|All Files|*.*"

        Response = FD.ShowDialog
        If Response = Windows.Forms.DialogResult.OK Then
            ExportFile(FD.FileName)
        End If

    End Sub
    Private Sub ExportFile(ByVal FileName As String)
        Dim OutLine As String
        Dim nx As Integer

        Try
            ' The file is closed at End Using, before the box that says the export is complete.
            Using sw As New StreamWriter(FileName)
                ' Each grid row becomes one line, with cells written in column order.
                For ny As Integer = 0 To dgHistory.Rows.Count - 1
                    OutLine = ""
                    For nx = 0 To dgHistory.ColumnCount - 1
                        Dim s As String
                        If dgHistory(nx, ny).Value Is Nothing Then
                            s = ""
                        Else
                            s = dgHistory(nx, ny).Value.ToString
                        End If

                        ' Any cell still in the internal date format is rewritten for reading. For
                        ' example, a Start value becomes something like 05-Mar-2020 14:30.
                        If IsInternalDateTimeFormat(s) = True Then
                            Dim d As Date
                            d = DateTimeExtract(s)
                            s = d.ToString("dd-MMM-yyyy HH:mm")
                        End If

                        ' Values that contain a comma, a quote or a line break are wrapped in quotes, and
                        ' their quotes are doubled.
                        If s.IndexOfAny({","c, Chr(34), vbCr(0), vbLf(0)}) >= 0 Then
                            'if quotes are needed then add them
                            s = Chr(34) & s.Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34)
                        End If


                        If OutLine = "" Then
                            OutLine = s
                        Else
                            OutLine = OutLine & "," & s
                        End If
                    Next
                    sw.WriteLine(OutLine)
                Next
            End Using
            MsgBox("Export Completed to " & FileName, vbOKOnly, "History Export")
        Catch ex As Exception
            ' On failure the error is logged and shown, and a partly written file may remain.
            WriteEventError("AlraTro Explorer", "Error writing file=" & FileName & " Error=" & ex.Message)
            MsgBox("Export to " & FileName & " failed: " & ex.Message, vbOKOnly, "History Export Failed")
        End Try
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim HP As New clsHistoryProcessing
        Dim resp As String
        ' InputBox returns an empty string on Cancel, so cancelling and entering nothing both stop
        ' here.
        resp = InputBox("Who do you want to send this log file to", "Send History")
        If resp = "" Then Exit Sub
        If InvalidEmail(resp, False) = True Then
            MsgBox("Invalid Email address", MsgBoxStyle.OkOnly, "Cannot Send to " & resp)
            Exit Sub
        End If
        ' Settings are loaded before sending. The whole source file is sent, not the filtered rows
        ' shown in the grid.
        HP.LoadSettings(SharedFolder() & "HistorySettings.xml")
        HP.SendHistory(SharedFolder & cmbSource.Text & ".xml", resp)

        ' The message is appended, so SendMessage.html builds up across sends.
        File.AppendAllText(SharedFolder() & "SendMessage.html", HP.HistoryMessage.ToString())

    End Sub

    Private Sub SaveFormSettings()
        ' State is always saved. When it is Maximized, LoadFormSettings returns before reading the
        ' saved bounds.
        SetUserReg("Software\AlraTro\Explorer\Forms\History", "State", Me.WindowState.ToString)
        ' A minimized window keeps the last position and size saved.
        If Me.WindowState <> FormWindowState.Minimized Then
            SetUserReg("Software\AlraTro\Explorer\Forms\History", "Top", Me.Top.ToString)
            SetUserReg("Software\AlraTro\Explorer\Forms\History", "Left", Me.Left.ToString)
            SetUserReg("Software\AlraTro\Explorer\Forms\History", "Height", Me.Height.ToString)
            SetUserReg("Software\AlraTro\Explorer\Forms\History", "Width", Me.Width.ToString)
        End If
        'Column widths
        For ncol As Integer = 0 To dgHistory.ColumnCount - 1
            ' Keys are numbered by column position, for example Col000 and Col001, and SetColWidth
            ' reads the same keys back.
            SetUserReg("Software\AlraTro\Explorer\Forms\History", "Col" & ncol.ToString("000"), dgHistory.Columns(ncol).Width.ToString)
        Next ncol

    End Sub
    Public Sub LoadFormSettings()
        Dim State As String
        Dim Val As String
        Dim I As Integer

        State = GetUserReg("Software\AlraTro\Explorer\Forms\History", "State")
        If State = "Maximized" Then
            Me.WindowState = FormWindowState.Maximized
            Exit Sub

        End If
        Val = GetUserReg("Software\AlraTro\Explorer\Forms\History", "Top")
        If Not Val = "" Then
            ' The saved text is converted implicitly to Integer, so a value that is not numeric
            ' throws here.
            I = Val
            Me.Top = I
        End If
        Val = GetUserReg("Software\AlraTro\Explorer\Forms\History", "Left")
        If Not Val = "" Then
            I = Val
            Me.Left = I
        End If
        Val = GetUserReg("Software\AlraTro\Explorer\Forms\History", "Height")
        If Not Val = "" Then
            I = Val
            Me.Height = I
        End If
        Val = GetUserReg("Software\AlraTro\Explorer\Forms\History", "Width")
        If Not Val = "" Then
            I = Val
            Me.Width = I
        End If

    End Sub
    Private Sub SetColWidth()
        Dim val As String
        For ncol As Integer = 0 To dgHistory.ColumnCount - 1
            val = GetUserReg("Software\AlraTro\Explorer\Forms\History", "Col" & ncol.ToString("000"))
            If Not val = "" Then
                ' The saved width is converted implicitly from text; a value that is not numeric
                ' throws.
                dgHistory.Columns(ncol).Width = val
            End If
        Next

    End Sub

    Private Sub btnSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSettings.Click

        ' Each click opens a new settings window without waiting for it to close.
        Dim frm As New frmHistorySettings
        frm.Show()
    End Sub
End Class
