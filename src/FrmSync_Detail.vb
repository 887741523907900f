Public Class FrmSync_Detail
    Private Sub FrmSync_Detail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtSyncName.Text = gBranchName
        txtInterval.Text = gInterval
        chkLocal.Checked = (gLocal = "L")
        txtIP.Text = gIP
    End Sub
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        'The four lines that CheckAPI_Detail reads: sync name, interval in minutes, "L" for a local server, its address.
        System.IO.File.WriteAllText(Application.StartupPath & "\SyncDetail.txt", txtSyncName.Text & vbCrLf & txtInterval.Text & vbCrLf & IIf(chkLocal.Checked, "L", "") & vbCrLf & txtIP.Text & vbCrLf)
        CheckAPI_Detail()
        Me.Close()
    End Sub
End Class
