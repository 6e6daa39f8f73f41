Public Class frmPassword
    ''' <summary>
    ''' The text entered when OK was pressed; frmMain reads it after ShowDialog.
    ''' </summary>
    Public PasswordEntered As String = ""

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        PasswordEntered = txtPassword.Text
        txtPassword.Text = ""
        Me.Close()
    End Sub
End Class
