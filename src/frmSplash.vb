''' <summary>
''' The about box that Help > About opens.
''' </summary>
Public Class frmSplash
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblTitle As New Label
    Friend WithEvents lblCredit As New Label
    Friend WithEvents btnOK As New Button

    ''' <summary>
    ''' Builds the whole dialog in code. With FixedDialog it cannot be resized, and CenterParent
    ''' only centres it when it is shown modally with an owner.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Text = "About iServ"
        Me.ClientSize = New Size(300, 130)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        lblTitle.Text = "iServ"
        lblTitle.Font = New Font(lblTitle.Font.FontFamily, 16, FontStyle.Bold)
        lblTitle.SetBounds(12, 12, 276, 32)
        lblCredit.Text = "iServ by Contoso Labs"
        lblCredit.SetBounds(12, 52, 276, 24)
        btnOK.Text = "OK"
        btnOK.SetBounds(213, 93, 75, 25)
        Me.Controls.AddRange(New Control() {lblTitle, lblCredit, btnOK})
        ' Pressing Enter clicks OK, which closes the form through btnOK_Click.
        Me.AcceptButton = btnOK
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
