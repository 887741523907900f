Public Class ServerDetails
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        'CheckServerDetail reads the user ID and the password back through Decrypt.
        System.IO.File.WriteAllText(Application.StartupPath & "\ServerDetail.txt", Encrypt(txtUserID.Text) & vbCrLf & Encrypt(txtPassword.Text) & vbCrLf)
        Me.Close()
    End Sub
End Class
