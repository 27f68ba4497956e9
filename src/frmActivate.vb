''' <summary>
''' Activation dialog: on load it restores the saved top, left and height from per-user registry
''' values, then fills the license name and status text from a newly loaded activation object. Apply
''' trims the entered code, rejects it if the check-digit test fails or it is a duplicate, otherwise
''' stores name and code and rebuilds the display. Closing saves position, then exits the whole
''' application when Shutdown is set.
''' </summary>
Public Class frmActivate
    ''' <summary>
    ''' Replaced on every LoadLicenseDetails call; btnApply depends on Load having created it.
    ''' </summary>
    Dim xActivate As AlraTro.clsActivate
    Public Shutdown As Boolean = False
    Private Sub btnBuyNow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBuyNow.Click

        Dim xReseller As New AlraTro.clsReseller
        System.Diagnostics.Process.Start("http://" & xReseller.ResellerSite(AlraTro.AlraTroShared.ApplicationFolder & "\Reseller.xml"))

    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub frmActivate_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If Shutdown Then
            Application.Exit()
        End If
    End Sub

    Private Sub frmActivate_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SaveFormSettings()
    End Sub

    Private Sub frmActivate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadFormSettings()
        LoadLicenseDetails()
    End Sub

    Private Sub SaveFormSettings()

        ' Minimized or maximized bounds are not saved, so only a normal window's placement is
        ' restored.
        If WindowState = FormWindowState.Normal Then
            AlraTro.AlraTroShared.SetUserReg("Software\AlraTro\Explorer\Forms\Activation", "Top", Top.ToString)
            AlraTro.AlraTroShared.SetUserReg("Software\AlraTro\Explorer\Forms\Activation", "Left", Left.ToString)
            AlraTro.AlraTroShared.SetUserReg("Software\AlraTro\Explorer\Forms\Activation", "Height", Height.ToString)
        End If

    End Sub

    Private Sub LoadFormSettings()
        Dim K As String
        Dim T As Integer
        K = AlraTro.AlraTroShared.GetUserReg("Software\AlraTro\Explorer\Forms\Activation", "Top")
        ' An empty string means nothing saved; CInt throws on non-numeric text.
        If K <> "" Then
            T = CInt(K)
            Top = T
        End If

        K = AlraTro.AlraTroShared.GetUserReg("Software\AlraTro\Explorer\Forms\Activation", "Left")
        If K <> "" Then
            T = CInt(K)
            Left = T
        End If

        K = AlraTro.AlraTroShared.GetUserReg("Software\AlraTro\Explorer\Forms\Activation", "Height")
        If K <> "" Then
            T = CInt(K)
            Height = T
        End If
    End Sub
    Private Sub LoadLicenseDetails()
        xActivate = New AlraTro.clsActivate
        Call xActivate.Load()
        txtLicenseName.Text = xActivate.LicenseName

        ' The "KV" message gets both counts summed, "KB" gets the "KS" count, "KS" gets 0; counts
        ' 2 and 3 give 5, 2 and 0.
        Dim PCount As Integer = xActivate.ProductUserCount("KS")
        Dim VCount As Integer = xActivate.ProductUserCount("KB")

        lInfo.Text = xActivate.StatusMessage & xActivate.ProductUserCountMessage("KV", PCount + VCount) & xActivate.ProductUserCountMessage("KB", PCount) & xActivate.ProductUserCountMessage("KS", 0)
    End Sub

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click

        ' Written back so validation, duplicate check and ApplyCode all use the same trimmed text.
        txtActivateCode.Text = txtActivateCode.Text.Trim
        If xActivate.FailCheckDigits(txtActivateCode.Text) Then
            MsgBox("Invalid or Expired Activation Code", MsgBoxStyle.OkOnly, "Check Activation Code")
            Exit Sub
        End If

        If xActivate.isDuplicateCode(txtActivateCode.Text) Then
            MsgBox("Activation Code is already being used", MsgBoxStyle.OkOnly, "Duplicate Activation Code")
            Exit Sub
        End If
        xActivate.LicenseName = txtLicenseName.Text
        xActivate.ApplyCode(txtActivateCode.Text)
        LoadLicenseDetails()
    End Sub
End Class
