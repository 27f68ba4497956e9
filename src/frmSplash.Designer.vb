<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSplash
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSplash))
        Me.lDesc = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lDesc
        '
        Me.lDesc.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lDesc.Location = New System.Drawing.Point(12, 9)
        Me.lDesc.Name = "lDesc"
        Me.lDesc.Size = New System.Drawing.Size(362, 71)
        Me.lDesc.TabIndex = 0
        '
        'frmSplash
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(386, 90)
        Me.Controls.Add(Me.lDesc)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmSplash"
        Me.Text = "frmSplash"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lDesc As System.Windows.Forms.Label
End Class
