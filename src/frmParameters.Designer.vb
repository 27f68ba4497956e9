<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmParameters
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmParameters))
        Me.btnWorkGroup = New System.Windows.Forms.Button()
        Me.lWorkGroup = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.udDateTo = New System.Windows.Forms.NumericUpDown()
        Me.udDate = New System.Windows.Forms.NumericUpDown()
        Me.btnNewMulti = New System.Windows.Forms.Button()
        Me.txtMulti = New System.Windows.Forms.TextBox()
        Me.udMulti = New System.Windows.Forms.NumericUpDown()
        Me.lbRange = New System.Windows.Forms.Label()
        Me.dtpParameterTo = New System.Windows.Forms.DateTimePicker()
        Me.cmbParameterValuesTo = New System.Windows.Forms.ComboBox()
        Me.txtParameterTo = New System.Windows.Forms.TextBox()
        Me.cmbParameterValues = New System.Windows.Forms.ComboBox()
        Me.dtpParameter = New System.Windows.Forms.DateTimePicker()
        Me.txtParameter = New System.Windows.Forms.TextBox()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.lbParameters = New System.Windows.Forms.ListBox()
        Me.lFileName = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lScheduleName = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.lScheduleID = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.udDateTo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.udDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.udMulti, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnWorkGroup
        '
        Me.btnWorkGroup.Location = New System.Drawing.Point(477, 11)
        Me.btnWorkGroup.Name = "btnWorkGroup"
        Me.btnWorkGroup.Size = New System.Drawing.Size(75, 35)
        Me.btnWorkGroup.TabIndex = 78
        Me.btnWorkGroup.Text = "Apply to WorkGroup"
        Me.btnWorkGroup.UseVisualStyleBackColor = True
        '
        'lWorkGroup
        '
        Me.lWorkGroup.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lWorkGroup.Location = New System.Drawing.Point(315, 18)
        Me.lWorkGroup.Name = "lWorkGroup"
        Me.lWorkGroup.Size = New System.Drawing.Size(143, 23)
        Me.lWorkGroup.TabIndex = 77
        Me.lWorkGroup.Text = " "
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(247, 22)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(62, 13)
        Me.Label7.TabIndex = 76
        Me.Label7.Text = "WorkGroup"
        '
        'udDateTo
        '
        Me.udDateTo.Location = New System.Drawing.Point(344, 213)
        Me.udDateTo.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.udDateTo.Minimum = New Decimal(New Integer() {10, 0, 0, -2147483648})
        Me.udDateTo.Name = "udDateTo"
        Me.udDateTo.Size = New System.Drawing.Size(44, 20)
        Me.udDateTo.TabIndex = 75
        '
        'udDate
        '
        Me.udDate.Location = New System.Drawing.Point(344, 161)
        Me.udDate.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.udDate.Minimum = New Decimal(New Integer() {10, 0, 0, -2147483648})
        Me.udDate.Name = "udDate"
        Me.udDate.Size = New System.Drawing.Size(44, 20)
        Me.udDate.TabIndex = 74
        '
        'btnNewMulti
        '
        Me.btnNewMulti.Location = New System.Drawing.Point(489, 183)
        Me.btnNewMulti.Name = "btnNewMulti"
        Me.btnNewMulti.Size = New System.Drawing.Size(63, 23)
        Me.btnNewMulti.TabIndex = 73
        Me.btnNewMulti.Text = "Insert"
        Me.btnNewMulti.UseVisualStyleBackColor = True
        '
        'txtMulti
        '
        Me.txtMulti.Location = New System.Drawing.Point(159, 259)
        Me.txtMulti.Multiline = True
        Me.txtMulti.Name = "txtMulti"
        Me.txtMulti.Size = New System.Drawing.Size(393, 75)
        Me.txtMulti.TabIndex = 72
        '
        'udMulti
        '
        Me.udMulti.Location = New System.Drawing.Point(489, 161)
        Me.udMulti.Name = "udMulti"
        Me.udMulti.Size = New System.Drawing.Size(63, 20)
        Me.udMulti.TabIndex = 71
        '
        'lbRange
        '
        Me.lbRange.AutoSize = True
        Me.lbRange.Location = New System.Drawing.Point(416, 193)
        Me.lbRange.Name = "lbRange"
        Me.lbRange.Size = New System.Drawing.Size(16, 13)
        Me.lbRange.TabIndex = 70
        Me.lbRange.Text = "to"
        '
        'dtpParameterTo
        '
        Me.dtpParameterTo.CustomFormat = "dd-MMM-yyyy"
        Me.dtpParameterTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpParameterTo.Location = New System.Drawing.Point(394, 211)
        Me.dtpParameterTo.Name = "dtpParameterTo"
        Me.dtpParameterTo.Size = New System.Drawing.Size(158, 20)
        Me.dtpParameterTo.TabIndex = 69
        '
        'cmbParameterValuesTo
        '
        Me.cmbParameterValuesTo.FormattingEnabled = True
        Me.cmbParameterValuesTo.Location = New System.Drawing.Point(159, 213)
        Me.cmbParameterValuesTo.Name = "cmbParameterValuesTo"
        Me.cmbParameterValuesTo.Size = New System.Drawing.Size(167, 21)
        Me.cmbParameterValuesTo.TabIndex = 68
        '
        'txtParameterTo
        '
        Me.txtParameterTo.Location = New System.Drawing.Point(159, 214)
        Me.txtParameterTo.Name = "txtParameterTo"
        Me.txtParameterTo.Size = New System.Drawing.Size(198, 20)
        Me.txtParameterTo.TabIndex = 67
        '
        'cmbParameterValues
        '
        Me.cmbParameterValues.FormattingEnabled = True
        Me.cmbParameterValues.Location = New System.Drawing.Point(159, 162)
        Me.cmbParameterValues.Name = "cmbParameterValues"
        Me.cmbParameterValues.Size = New System.Drawing.Size(167, 21)
        Me.cmbParameterValues.TabIndex = 66
        '
        'dtpParameter
        '
        Me.dtpParameter.CustomFormat = "dd-MMM-yyyy"
        Me.dtpParameter.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpParameter.Location = New System.Drawing.Point(394, 162)
        Me.dtpParameter.Name = "dtpParameter"
        Me.dtpParameter.Size = New System.Drawing.Size(158, 20)
        Me.dtpParameter.TabIndex = 65
        '
        'txtParameter
        '
        Me.txtParameter.Location = New System.Drawing.Point(159, 161)
        Me.txtParameter.Name = "txtParameter"
        Me.txtParameter.Size = New System.Drawing.Size(198, 20)
        Me.txtParameter.TabIndex = 64
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(589, 237)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(75, 23)
        Me.btnExit.TabIndex = 63
        Me.btnExit.Text = "Close"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(589, 193)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 62
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnRefresh
        '
        Me.btnRefresh.Location = New System.Drawing.Point(15, 132)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(120, 23)
        Me.btnRefresh.TabIndex = 61
        Me.btnRefresh.Text = "Refresh List"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'lbParameters
        '
        Me.lbParameters.FormattingEnabled = True
        Me.lbParameters.Location = New System.Drawing.Point(15, 161)
        Me.lbParameters.Name = "lbParameters"
        Me.lbParameters.Size = New System.Drawing.Size(120, 173)
        Me.lbParameters.TabIndex = 60
        '
        'lFileName
        '
        Me.lFileName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lFileName.Location = New System.Drawing.Point(84, 88)
        Me.lFileName.Name = "lFileName"
        Me.lFileName.Size = New System.Drawing.Size(468, 23)
        Me.lFileName.TabIndex = 59
        Me.lFileName.Text = " "
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 98)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(51, 13)
        Me.Label3.TabIndex = 58
        Me.Label3.Text = "FileName"
        '
        'lScheduleName
        '
        Me.lScheduleName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lScheduleName.Location = New System.Drawing.Point(84, 51)
        Me.lScheduleName.Name = "lScheduleName"
        Me.lScheduleName.Size = New System.Drawing.Size(468, 23)
        Me.lScheduleName.TabIndex = 57
        Me.lScheduleName.Text = " "
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 61)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(35, 13)
        Me.Label2.TabIndex = 56
        Me.Label2.Text = "Name"
        '
        'btnFind
        '
        Me.btnFind.Image = CType(resources.GetObject("btnFind.Image"), System.Drawing.Image)
        Me.btnFind.Location = New System.Drawing.Point(190, 17)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(37, 23)
        Me.btnFind.TabIndex = 55
        Me.btnFind.UseVisualStyleBackColor = True
        '
        'lScheduleID
        '
        Me.lScheduleID.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lScheduleID.Location = New System.Drawing.Point(84, 17)
        Me.lScheduleID.Name = "lScheduleID"
        Me.lScheduleID.Size = New System.Drawing.Size(100, 23)
        Me.lScheduleID.TabIndex = 54
        Me.lScheduleID.Text = " "
        Me.lScheduleID.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 53
        Me.Label1.Text = "Schedule ID"
        '
        'frmParameters
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(713, 354)
        Me.Controls.Add(Me.btnWorkGroup)
        Me.Controls.Add(Me.lWorkGroup)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.udDateTo)
        Me.Controls.Add(Me.udDate)
        Me.Controls.Add(Me.btnNewMulti)
        Me.Controls.Add(Me.txtMulti)
        Me.Controls.Add(Me.udMulti)
        Me.Controls.Add(Me.lbRange)
        Me.Controls.Add(Me.dtpParameterTo)
        Me.Controls.Add(Me.cmbParameterValuesTo)
        Me.Controls.Add(Me.txtParameterTo)
        Me.Controls.Add(Me.cmbParameterValues)
        Me.Controls.Add(Me.dtpParameter)
        Me.Controls.Add(Me.txtParameter)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.lbParameters)
        Me.Controls.Add(Me.lFileName)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lScheduleName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnFind)
        Me.Controls.Add(Me.lScheduleID)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmParameters"
        Me.Text = "Parameter Values"
        CType(Me.udDateTo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.udDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.udMulti, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnWorkGroup As System.Windows.Forms.Button
    Friend WithEvents lWorkGroup As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents udDateTo As System.Windows.Forms.NumericUpDown
    Friend WithEvents udDate As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnNewMulti As System.Windows.Forms.Button
    Friend WithEvents txtMulti As System.Windows.Forms.TextBox
    Friend WithEvents udMulti As System.Windows.Forms.NumericUpDown
    Friend WithEvents lbRange As System.Windows.Forms.Label
    Friend WithEvents dtpParameterTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents cmbParameterValuesTo As System.Windows.Forms.ComboBox
    Friend WithEvents txtParameterTo As System.Windows.Forms.TextBox
    Friend WithEvents cmbParameterValues As System.Windows.Forms.ComboBox
    Friend WithEvents dtpParameter As System.Windows.Forms.DateTimePicker
    Friend WithEvents txtParameter As System.Windows.Forms.TextBox
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents lbParameters As System.Windows.Forms.ListBox
    Friend WithEvents lFileName As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lScheduleName As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents lScheduleID As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
