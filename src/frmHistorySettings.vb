' Windows form for editing the history-processing settings and running that processing on demand.
' On load it fills the two combo boxes, then reads the settings file from the shared folder into
' the controls, asking for the lock password when one is set. Each save builds a new settings
' object from the current control values. Both process buttons save first and then reload that
' file, so the run uses what is on screen.
Imports System.IO
Public Class frmHistorySettings
    ''' <summary>
    ''' Holds the lock password between load, lock and save; an empty value means no password is
    ''' written on save.
    ''' </summary>
    Private FormLockPassword As String

    Private Sub frmHistorySettings_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        LoadCombos()
        LoadSettings()
    End Sub

    Private Sub LoadCombos()
        cmbFrequency.Items.Clear()
        cmbFrequency.Items.Add("Daily")
        cmbFrequency.Items.Add("Weekly")
        cmbFrequency.Items.Add("Monthly")

        cmbAction.Items.Clear()
        cmbAction.Items.Add("Delete")
        cmbAction.Items.Add("Move")
        cmbAction.Items.Add("Merge")
    End Sub

    Private Sub LoadFileList(ByVal StartMessage As String)
        Dim FileList As New System.Text.StringBuilder

        FileList.Append(StartMessage & vbCrLf)

        FileList.Append("History Files Present [" & AlraTro.AlraTroShared.SharedFolder & "]" & vbCrLf)
        ' Lists only file names, one per line under the header, without their folder.
        For Each sFile As String In AlraTro.clsHistoryProcessing.HistoryFiles()
            FileList.Append(vbCrLf & Path.GetFileName(sFile))
        Next
        lLogFiles.Text = FileList.ToString
    End Sub

    Private Sub LoadSettings()
        Dim HistorySettings As AlraTro.clsHistoryProcessing = New AlraTro.clsHistoryProcessing
        Dim StartMessage As New System.Text.StringBuilder

        HistorySettings.LoadSettings(AlraTro.AlraTroShared.SharedFolder & "HistorySettings.xml")
        ' The prompt appears only when the loaded settings carry a non-empty password.
        If HistorySettings.LockPassword <> "" Then
            FormLockPassword = HistorySettings.LockPassword
            Dim sPass As String = InputBox("Enter the Password for the History Settings", "History Settings Security")

            ' A cancelled prompt returns an empty string, which never matches a non-empty
            ' password, so cancelling also closes the form.
            If sPass <> HistorySettings.LockPassword Then
                MsgBox("Invalid Password")
                Me.Close()
            End If
        End If
        ' The removal date always starts at 1 January of the current year; it is not taken from
        ' the settings.
        dtRemove.Value = DateSerial(Today.Year, 1, 1)
        dtNext.Value = HistorySettings.NextRun
        ' Setting SelectedItem to a value not among the added items leaves the combo with no
        ' selection.
        cmbFrequency.SelectedItem = HistorySettings.Frequency
        cmbAction.SelectedItem = HistorySettings.Action
        txtEmail.Text = HistorySettings.EmailTo
        txtArchive.Text = HistorySettings.ArchiveFile
        txtMerge.Text = HistorySettings.MergeFile
        ' Runs after the action combo is set, so the panels shown match the loaded action.
        CheckServer()
        ' A last-run year later than the current year is reported as no previous processing.
        If HistorySettings.LastRun.Year > Today.Year Then
            StartMessage.Append("No Previous Processing of History Files" & vbCrLf)
        Else
            StartMessage.Append("Previous Processing of History Files: " & HistorySettings.LastRun.ToString("dd-MMM-yyyy HH:mm") & vbCrLf)
        End If

        LoadFileList(StartMessage.ToString)

        lUser.Text = "Current User: " & Environment.UserName
    End Sub

    ''' <summary>
    ''' Move shows only the archive controls, Merge shows archive and merge controls, and any other
    ''' text, including Delete or a blank, hides both.
    ''' </summary>
    Private Sub CheckServer()
        If cmbAction.Text = "Move" Then
            lArchive.Visible = True
            txtArchive.Visible = True
            btnBrowse.Visible = True
            txtMerge.Visible = False
            lMerge.Visible = False
            btnBrowseMerge.Visible = False
        ElseIf cmbAction.Text = "Merge" Then
            lArchive.Visible = True
            txtArchive.Visible = True
            btnBrowse.Visible = True

            txtMerge.Visible = True
            lMerge.Visible = True
            btnBrowseMerge.Visible = True
        Else
            lArchive.Visible = False
            txtArchive.Visible = False
            btnBrowse.Visible = False

            txtMerge.Visible = False
            lMerge.Visible = False
            btnBrowseMerge.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The object is not loaded first, so every saved value comes from the form controls or the
    ''' form's password field.
    ''' </summary>
    Private Sub SaveSettings()
        Dim HistorySettings As AlraTro.clsHistoryProcessing = New AlraTro.clsHistoryProcessing

        ' With no password held, LockPassword is not assigned and keeps the new object's own
        ' value.
        If FormLockPassword <> "" Then
            HistorySettings.LockPassword = FormLockPassword
        End If
        HistorySettings.Action = cmbAction.Text
        HistorySettings.NextRun = dtNext.Value
        HistorySettings.Frequency = cmbFrequency.Text
        HistorySettings.EmailTo = txtEmail.Text
        HistorySettings.ArchiveFile = txtArchive.Text
        HistorySettings.MergeFile = txtMerge.Text
        HistorySettings.SaveSettings()

    End Sub
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SaveSettings()
        Me.Close()
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click, btnBrowseMerge.Click
        Dim fd As New SaveFileDialog()
        ' One handler serves both browse buttons, and the sender picks which text box receives the
        ' chosen path.
        Dim txtFile As TextBox = If(sender Is btnBrowseMerge, txtMerge, txtArchive)

        If txtFile.Text <> "" Then
            ' An existing path opens the dialog in that file's folder; an empty box falls back to
            ' the shared folder.
            fd.InitialDirectory = Path.GetDirectoryName(txtFile.Text)
        Else
            fd.InitialDirectory = AlraTro.AlraTroShared.SharedFolder
        End If
        fd.Filter = "Archive Files|*.xml|All Files|*.*"

        If fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtFile.Text = fd.FileName
        End If
    End Sub

    ''' <summary>Remove Entries Before processes as Process Now does, up to the date beside it.</summary>
    Private Sub btnProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProcess.Click, btnRemove.Click
        Dim Hist As AlraTro.clsHistoryProcessing = New AlraTro.clsHistoryProcessing

        Me.Cursor = Cursors.WaitCursor
        ' Saving before the reload means the processing run sees the values currently shown on the
        ' form.
        SaveSettings()
        Hist.LoadSettings(AlraTro.AlraTroShared.SharedFolder & "HistorySettings.xml")
        ' Only the remove button sets a cut-off, and .Date drops the time so the whole chosen day
        ' counts.
        If sender Is btnRemove Then Hist.RemoveBefore = dtRemove.Value.Date
        Hist.ProcessHistory(False)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btnLock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLock.Click
        ' Cancelling the prompt gives an empty string, so the following save writes no password
        ' from the form.
        FormLockPassword = InputBox("Enter the new password", "Settings Security")
        SaveSettings()
    End Sub

    Private Sub cmbAction_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAction.SelectedIndexChanged
        CheckServer()
    End Sub
End Class
