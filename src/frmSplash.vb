' Sets the form caption and lDesc text, then shows the wait cursor.
Partial Public Class frmSplash
    Public Sub SetTitle(ByVal NewTitle As String, ByVal Description As String)
        Me.Text = NewTitle
        lDesc.Text = Description
        Me.Cursor = Cursors.WaitCursor
    End Sub
End Class
