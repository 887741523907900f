''' <summary>
''' Shows a settings dialog, fills its fields and clicks Save, then checks that the saved values
''' reach the globals. ServerDetails closes itself on save, and its values are read back through
''' CheckServerDetail. A password containing "@" and a space must round-trip unchanged.
''' FrmSync_Detail sets its globals on save, and a checked local box becomes "L".
''' </summary>
Public Class SettingsDialogTests
    <Fact>
    Public Sub ServerDetailsSaveIsReadBackByCheckServerDetail()
        Dim dialog As New ServerDetails
        dialog.Show()
        dialog.txtUserID.Text = "orderuser"
        dialog.txtPassword.Text = "p@ss word"
        dialog.btnSave.PerformClick()
        Assert.True(dialog.IsDisposed)
        CheckServerDetail()
        Assert.Equal("orderuser", gServerUserID)
        Assert.Equal("p@ss word", gServerUserPWD)
    End Sub

    <Fact>
    Public Sub FrmSyncDetailSaveIsReadBackByCheckAPIDetail()
        Dim dialog As New FrmSync_Detail
        dialog.Show()
        dialog.txtSyncName.Text = "BRANCH7"
        dialog.txtInterval.Text = "3"
        dialog.chkLocal.Checked = True
        dialog.txtIP.Text = "127.0.0.1"
        dialog.btnSave.PerformClick()
        Assert.Equal("BRANCH7", gBranchName)
        Assert.Equal(3, gInterval)
        Assert.Equal("L", gLocal)
        Assert.Equal("127.0.0.1", gIP)
    End Sub
End Class
