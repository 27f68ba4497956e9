<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHistorySettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmHistorySettings))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lLogFiles = New System.Windows.Forms.Label()
        Me.dtNext = New System.Windows.Forms.DateTimePicker()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbFrequency = New System.Windows.Forms.ComboBox()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.lArchive = New System.Windows.Forms.Label()
        Me.txtArchive = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnProcess = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnLock = New System.Windows.Forms.Button()
        Me.lUser = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbAction = New System.Windows.Forms.ComboBox()
        Me.dtRemove = New System.Windows.Forms.DateTimePicker()
        Me.lMerge = New System.Windows.Forms.Label()
        Me.txtMerge = New System.Windows.Forms.TextBox()
        Me.btnBrowseMerge = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(23, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(110, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Next Processing Date"
        '
        'lLogFiles
        '
        Me.lLogFiles.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lLogFiles.Location = New System.Drawing.Point(26, 172)
        Me.lLogFiles.Name = "lLogFiles"
        Me.lLogFiles.Size = New System.Drawing.Size(531, 180)
        Me.lLogFiles.TabIndex = 1
        '
        'dtNext
        '
        Me.dtNext.CustomFormat = "dd-MMM-yyyy"
        Me.dtNext.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtNext.Location = New System.Drawing.Point(177, 16)
        Me.dtNext.Name = "dtNext"
        Me.dtNext.Size = New System.Drawing.Size(115, 20)
        Me.dtNext.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(25, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Frequency"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(25, 75)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Email To"
        '
        'cmbFrequency
        '
        Me.cmbFrequency.FormattingEnabled = True
        Me.cmbFrequency.Location = New System.Drawing.Point(177, 42)
        Me.cmbFrequency.Name = "cmbFrequency"
        Me.cmbFrequency.Size = New System.Drawing.Size(115, 21)
        Me.cmbFrequency.TabIndex = 6
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(177, 72)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(380, 20)
        Me.txtEmail.TabIndex = 7
        '
        'lArchive
        '
        Me.lArchive.AutoSize = True
        Me.lArchive.Location = New System.Drawing.Point(20, 104)
        Me.lArchive.Name = "lArchive"
        Me.lArchive.Size = New System.Drawing.Size(59, 13)
        Me.lArchive.TabIndex = 8
        Me.lArchive.Text = "Archive To"
        '
        'txtArchive
        '
        Me.txtArchive.Location = New System.Drawing.Point(177, 104)
        Me.txtArchive.Name = "txtArchive"
        Me.txtArchive.Size = New System.Drawing.Size(380, 20)
        Me.txtArchive.TabIndex = 9
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(563, 102)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(31, 23)
        Me.btnBrowse.TabIndex = 10
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnProcess
        '
        Me.btnProcess.Location = New System.Drawing.Point(630, 268)
        Me.btnProcess.Name = "btnProcess"
        Me.btnProcess.Size = New System.Drawing.Size(89, 26)
        Me.btnProcess.TabIndex = 11
        Me.btnProcess.Text = "Process Now"
        Me.btnProcess.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(630, 300)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(89, 23)
        Me.btnSave.TabIndex = 12
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(630, 329)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(89, 23)
        Me.btnClose.TabIndex = 13
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnLock
        '
        Me.btnLock.Location = New System.Drawing.Point(630, 12)
        Me.btnLock.Name = "btnLock"
        Me.btnLock.Size = New System.Drawing.Size(89, 23)
        Me.btnLock.TabIndex = 16
        Me.btnLock.Text = "Lock"
        Me.btnLock.UseVisualStyleBackColor = True
        '
        'lUser
        '
        Me.lUser.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lUser.Location = New System.Drawing.Point(26, 360)
        Me.lUser.Name = "lUser"
        Me.lUser.Size = New System.Drawing.Size(242, 18)
        Me.lUser.TabIndex = 17
        Me.lUser.Text = "Label6"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(374, 50)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(37, 13)
        Me.Label6.TabIndex = 18
        Me.Label6.Text = "Action"
        '
        'cmbAction
        '
        Me.cmbAction.FormattingEnabled = True
        Me.cmbAction.Location = New System.Drawing.Point(436, 45)
        Me.cmbAction.Name = "cmbAction"
        Me.cmbAction.Size = New System.Drawing.Size(121, 21)
        Me.cmbAction.TabIndex = 19
        '
        'dtRemove
        '
        Me.dtRemove.CustomFormat = "dd-MMM-yyyy"
        Me.dtRemove.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtRemove.Location = New System.Drawing.Point(630, 104)
        Me.dtRemove.Name = "dtRemove"
        Me.dtRemove.Size = New System.Drawing.Size(91, 20)
        Me.dtRemove.TabIndex = 21
        '
        'lMerge
        '
        Me.lMerge.AutoSize = True
        Me.lMerge.Location = New System.Drawing.Point(23, 136)
        Me.lMerge.Name = "lMerge"
        Me.lMerge.Size = New System.Drawing.Size(56, 13)
        Me.lMerge.TabIndex = 22
        Me.lMerge.Text = "Merge File"
        '
        'txtMerge
        '
        Me.txtMerge.Location = New System.Drawing.Point(177, 133)
        Me.txtMerge.Name = "txtMerge"
        Me.txtMerge.Size = New System.Drawing.Size(380, 20)
        Me.txtMerge.TabIndex = 23
        '
        'btnBrowseMerge
        '
        Me.btnBrowseMerge.Location = New System.Drawing.Point(563, 131)
        Me.btnBrowseMerge.Name = "btnBrowseMerge"
        Me.btnBrowseMerge.Size = New System.Drawing.Size(31, 23)
        Me.btnBrowseMerge.TabIndex = 24
        Me.btnBrowseMerge.Text = "..."
        Me.btnBrowseMerge.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(630, 58)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(89, 40)
        Me.btnRemove.TabIndex = 25
        Me.btnRemove.Text = "Remove Entries Before"
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'frmHistorySettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(731, 387)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnBrowseMerge)
        Me.Controls.Add(Me.txtMerge)
        Me.Controls.Add(Me.lMerge)
        Me.Controls.Add(Me.dtRemove)
        Me.Controls.Add(Me.cmbAction)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lUser)
        Me.Controls.Add(Me.btnLock)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnProcess)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.txtArchive)
        Me.Controls.Add(Me.lArchive)
        Me.Controls.Add(Me.txtEmail)
        Me.Controls.Add(Me.cmbFrequency)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.dtNext)
        Me.Controls.Add(Me.lLogFiles)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmHistorySettings"
        Me.Text = "History Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lLogFiles As System.Windows.Forms.Label
    Friend WithEvents dtNext As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbFrequency As System.Windows.Forms.ComboBox
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents lArchive As System.Windows.Forms.Label
    Friend WithEvents txtArchive As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents btnProcess As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnLock As System.Windows.Forms.Button
    Friend WithEvents lUser As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbAction As System.Windows.Forms.ComboBox
    Friend WithEvents dtRemove As System.Windows.Forms.DateTimePicker
    Friend WithEvents lMerge As System.Windows.Forms.Label
    Friend WithEvents txtMerge As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseMerge As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
End Class
