''' <summary>
''' A message box that does not block: Create sets the header and text, Show opens it, OK closes it.
''' </summary>
Public Class myMessageBox
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblMessage As New Label
    Friend WithEvents btnOK As New Button

    Public Sub Create(ByVal MessageText As String, ByVal MessageHeader As String)
        Me.Text = MessageHeader
        Me.ClientSize = New Size(360, 120)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        lblMessage.Text = MessageText
        lblMessage.SetBounds(12, 12, 336, 60)
        btnOK.Text = "OK"
        btnOK.SetBounds(273, 84, 75, 25)
        Me.Controls.Add(lblMessage)
        Me.Controls.Add(btnOK)
        Me.AcceptButton = btnOK
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
