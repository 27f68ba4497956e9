' Edits the mail settings kept in SMTPSetting.xml in the shared folder, and keeps the window's
' position in the user registry. On load, the processing choices are filled in, the saved position
' is restored, and then the file's values are copied into the controls, with the processing mode
' kept in OrigProcessing. SaveForm checks the addresses, reloads the file, copies over each
' changed value and writes the file back. It logs a history entry only when the processing mode
' differs from the one loaded. Save closes the window after saving, while Test saves without
' closing and then sends a message.
Imports LanmeLin.AlraTro
Public Class frmSMTPSettings
    ''' <summary>
    ''' Processing mode as read in LoadForm. SaveForm compares the combo against it to decide
    ''' whether to add a history entry, and nothing in this form updates it after a save.
    ''' </summary>
    Private OrigProcessing As String

    Private Sub frmSMTPSettings_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        ' Runs every time the form loses activation, so the last position is stored without a
        ' separate closing step.
        SaveSettings()
    End Sub


    Private Sub frmSMTPSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The order matters: the combo must hold its items before LoadForm selects one by value.
        LoadCombos()
        LoadSettings()
        LoadForm()
    End Sub

    Private Sub LoadCombos()
        cmbProcessing.Items.Clear()
        cmbProcessing.Items.Add("SMTP Server")
        cmbProcessing.Items.Add("Suspended")
        cmbProcessing.Items.Add("Use Test Address")
        ' The first item is the default, and LoadForm then replaces it with the stored mode.
        cmbProcessing.SelectedIndex = 0
    End Sub

    Private Sub LoadForm()
        Dim SMTPSettings As New AlraTro.clsSMTPSettings
        SMTPSettings.LoadFile(AlraTroShared.SharedFolder + "SMTPSetting.xml")
        OrigProcessing = SMTPSettings.Processing
        ' The item is matched by its string, so the stored Processing value must equal one of the
        ' three texts added in LoadCombos.
        cmbProcessing.SelectedItem = SMTPSettings.Processing
        txtSMTPServer.Text = SMTPSettings.SMTPServer
        txtFrom.Text = SMTPSettings.SMTPFrom
        ' User and password are copied only when authentication is on. Otherwise the boxes keep
        ' their designer text, and SaveForm writes that text back over the stored values.
        If SMTPSettings.SMTPAuthentication Then
            chkRequiresAuthentication.Checked = True
            frAuthentication.Visible = True
            txtUser.Text = SMTPSettings.SMTPUser
            txtPassword.Text = SMTPSettings.SMTPPassword
        Else
            chkRequiresAuthentication.Checked = False
            frAuthentication.Visible = False
        End If
        If SMTPSettings.SMTPEncryptPassword Then
            chkEncrypt.Checked = True
        Else
            chkEncrypt.Checked = False
        End If
        txtShadowCopy.Text = SMTPSettings.ShadowCopy
        txtTestMessage.Text = SMTPSettings.TestAddress
        txtErrorMessage.Text = SMTPSettings.ErrorAddress
        ' Pause and port are integers shown as text, and SaveForm turns them back with CInt.
        txtPause.Text = SMTPSettings.MessagePause.ToString
        txtPort.Text = SMTPSettings.SMTPPort.ToString
        If SMTPSettings.SSL Then
            chkSSL.Checked = True
        Else
            chkSSL.Checked = False
        End If
    End Sub

    Private Function SaveForm(ByVal CloseAfterSave As Boolean) As Boolean
        ' False when an address is refused and nothing is saved.
        Dim SMTPSettings As New AlraTro.clsSMTPSettings
        ' Every check runs before the file is touched, so a refused address leaves SMTPSetting.xml
        ' unchanged. Only the first failure is reported.
        If AlraTroShared.InvalidEmail(txtFrom.Text, False) Then
            MsgBox("Invalid From Address", , "From Address")
            Return False
        End If
        If AlraTroShared.InvalidEmail(txtTestMessage.Text, True) Then
            MsgBox("Invalid Test Address", , "Test Address")
            Return False
        End If
        If AlraTroShared.InvalidEmail(txtShadowCopy.Text, True) Then
            MsgBox("Invalid Shadow Copy Address", , "Shadow Copy Address")
            Return False
        End If

        ' The mode is matched by the combo text, so this string must stay identical to the item
        ' added in LoadCombos.
        If cmbProcessing.Text = "Use Test Address" And txtTestMessage.Text = "" Then
            MsgBox("Test Address not specified", , "Test Address Required")
            Return False
        End If

        ' Values are set on a fresh load of the file, not on what LoadForm read, and each field is
        ' assigned only when the screen value differs.
        SMTPSettings.LoadFile(AlraTroShared.SharedFolder + "SMTPSetting.xml")
        If cmbProcessing.Text <> SMTPSettings.Processing Then
            SMTPSettings.Processing = cmbProcessing.Text
        End If
        If txtSMTPServer.Text <> SMTPSettings.SMTPServer Then
            SMTPSettings.SMTPServer = txtSMTPServer.Text
        End If
        If txtFrom.Text <> SMTPSettings.SMTPFrom Then
            SMTPSettings.SMTPFrom = txtFrom.Text
        End If
        If SMTPSettings.SMTPAuthentication <> chkRequiresAuthentication.Checked Then
            SMTPSettings.SMTPAuthentication = chkRequiresAuthentication.Checked
        End If
        If txtUser.Text <> SMTPSettings.SMTPUser Then
            SMTPSettings.SMTPUser = txtUser.Text
        End If
        ' The encryption and SSL flags are always assigned from their check boxes, whether or not
        ' they changed.
        If chkEncrypt.Checked Then
            SMTPSettings.SMTPEncryptPassword = True
        Else
            SMTPSettings.SMTPEncryptPassword = False
        End If
        If txtPassword.Text <> SMTPSettings.SMTPPassword Then
            SMTPSettings.SMTPPassword = txtPassword.Text
        End If
        If txtShadowCopy.Text <> SMTPSettings.ShadowCopy Then
            SMTPSettings.ShadowCopy = txtShadowCopy.Text
        End If
        If txtTestMessage.Text <> SMTPSettings.TestAddress Then
            SMTPSettings.TestAddress = txtTestMessage.Text
        End If
        If txtErrorMessage.Text <> SMTPSettings.ErrorAddress Then
            SMTPSettings.ErrorAddress = txtErrorMessage.Text
        End If
        If txtPause.Text <> SMTPSettings.MessagePause.ToString Then
            ' CInt raises an exception for text that is not a number, for example "5s". Nothing
            ' here catches it; when the save comes from btnTest, the Catch there reports it as a
            ' send error.
            SMTPSettings.MessagePause = CInt(txtPause.Text)
        End If

        If txtPort.Text <> SMTPSettings.SMTPPort.ToString Then
            SMTPSettings.SMTPPort = CInt(txtPort.Text)
        End If
        If chkSSL.Checked Then
            SMTPSettings.SSL = True
        Else
            SMTPSettings.SSL = False
        End If

        ' The file is written before the history entry and before the window closes.
        SMTPSettings.SaveNodes(AlraTroShared.SharedFolder + "SMTPSetting.xml")
        ' For example, loading "SMTP Server" and saving "Suspended" logs "SMTP Processing now set
        ' to Suspended".
        If cmbProcessing.Text <> OrigProcessing Then
            AlraTroShared.SaveHistory(AlraTroShared.SharedFolder + "History.xml", _
                                     "AlraTro Scheduler", _
                                     "Settings", _
                                     "SMTP", _
                                     "SMTPSetting.xml", _
                                     Now(), Now, _
                                     "SMTP Processing now set to " + cmbProcessing.Text, "", "")
        End If

        If CloseAfterSave Then Me.Close()
        Return True
   
    End Function

    Private Sub LoadSettings()
        ' Registry values come back as strings. An empty string means nothing is stored, and the
        ' designer position is kept.
        Dim NewState As String = AlraTroShared.GetUserReg("Software\AlraTro\Explorer\Forms\SMTP", "State")
        ' A maximized window ignores Top and Left, so they are read only for other states.
        If NewState = "Maximized" Then
            Me.WindowState = FormWindowState.Maximized
        Else
            Dim NewTop As String = AlraTroShared.GetUserReg("Software\AlraTro\Explorer\Forms\SMTP", "Top")
            If NewTop <> "" Then Me.Top = CInt(NewTop)

            Dim NewLeft As String = AlraTroShared.GetUserReg("Software\AlraTro\Explorer\Forms\SMTP", "Left")
            If NewLeft <> "" Then Me.Left = CInt(NewLeft)

        End If

    End Sub
    Private Sub SaveSettings()
        ' WindowState.ToString gives "Maximized", "Normal" or "Minimized", and LoadSettings acts
        ' only on "Maximized".
        AlraTroShared.SetUserReg("Software\AlraTro\Explorer\Forms\SMTP", "State", Me.WindowState.ToString)
        AlraTroShared.SetUserReg("Software\AlraTro\Explorer\Forms\SMTP", "Top", Me.Top.ToString)
        AlraTroShared.SetUserReg("Software\AlraTro\Explorer\Forms\SMTP", "Left", Me.Left.ToString)
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SaveForm(True)
    End Sub

    Private Sub chkRequiresAuthentication_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRequiresAuthentication.CheckedChanged
        If chkRequiresAuthentication.Checked Then
            frAuthentication.Visible = True
        Else
            frAuthentication.Visible = False
        End If
    End Sub

    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTest.Click
        Try
            ' Saves first without closing, so the test runs with the settings on screen and the
            ' window stays open. A refused save sends nothing.
            If Not SaveForm(False) Then Exit Sub
            ' Sent from the From address to the test address, with the assembly and computer name
            ' in the subject. Any exception from the save or the send ends in the generic message
            ' below.
            AlraTroShared.SendMessage(txtFrom.Text, txtTestMessage.Text, "", "", "Test Message from " & My.Application.Info.AssemblyName & "  on " & My.Computer.Name, "This is a test message sent from the SMTP Settings Test option inside " & My.Application.Info.AssemblyName, "", False)
            MsgBox("Test Message Sent to " + txtTestMessage.Text)
        Catch ex As Exception
            MsgBox("Error Sending Test Message")
        End Try
    End Sub

    Private Sub chkEncrypt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEncrypt.Click
        ' Click is raised after Checked has toggled, so an unchecked box means the user tried to
        ' turn encryption off, and it is set back to checked.
        If Not chkEncrypt.Checked Then
            MsgBox("Password is already encrypted - you cannot turn this off", , "Encrypt SMTP Password")
            chkEncrypt.Checked = True
        Else
            ' Any answer but Yes unchecks the box again. SaveForm then stores the flag through
            ' SMTPEncryptPassword.
            If MsgBox("Are you sure?  You cannot undo this", MsgBoxStyle.YesNo, "Encrypt SMTP Password") <> MsgBoxResult.Yes Then
                chkEncrypt.Checked = False
            Else
                'encrypt the password field on SAVE
            End If
        End If
    End Sub

    Private Sub chkViewPasswords_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkViewPasswords.CheckedChanged
        If chkViewPasswords.Checked Then
            ' Clearing the mask shows the password as plain text, and only txtPassword is
            ' affected.
            txtPassword.PasswordChar = ""
        Else
            txtPassword.PasswordChar = "*"
        End If
    End Sub
End Class
