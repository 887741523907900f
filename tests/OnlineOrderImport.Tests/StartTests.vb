Imports System.Data.SqlClient

Public Class StartTests
    <Fact>
    Public Sub LoadConnectsReadsSettingsAndShowsStatus()
        PrepareDatabase()
        Dim form As FrmSync = ShowFrmSync()
        Try
            ' Loading the form opens the shared connection and reads SyncName BRANCH1 into
            ' gBranchName.
            Assert.Equal(ConnectionState.Open, db.State)
            Assert.Equal("BRANCH1", gBranchName)
            Assert.Equal("Connected", form.Label2.Text)
        Finally
            ' Closing the form in Finally keeps a failed assert from leaving it open.
            CloseFrmSync(form)
        End Try
    End Sub

    <Fact>
    Public Sub DataAccessReadsWritesAndRollsBackAFailedTransaction()
        PrepareDatabase()
        gda.InsertUpdateDeleteRecord("update control set maxordno = 41")
        ' With the connection closed first, the read below shows that data access still works
        ' afterwards. BeginTransaction then succeeds, which needs an open connection.
        db.Close()
        ' maxordno 41 + 1 gives 42.
        Assert.Equal(42, gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)"))
        Dim trn As SqlTransaction = db.BeginTransaction
        gda.InsertUpdateDeleteRecord("update control set maxordno = 50", trn)
        ' The failing insert throws inside the transaction. Rollback then undoes the update to 50,
        ' so maxordno still reads 41.
        Assert.Throws(Of SqlException)(Sub() gda.InsertUpdateDeleteRecord("insert into NoSuchTable values (1)", trn))
        trn.Rollback()
        Dim dr As SqlDataReader = gda.GetRecords("select SyncName, maxordno from control")
        Assert.True(dr.Read())
        Assert.Equal(1, gda.GetDataTable("select branchcode from control").Rows.Count)
        Assert.Equal("BRANCH1", dr!SyncName)
        Assert.Equal(41, dr!maxordno)
        dr.Close()
    End Sub
End Class

Public Class WindowTests
    <Fact>
    Public Sub MinimizeHidesToTheTrayTheTrayShowsItAgainAndItsCloseDropsTheWorkTable()
        PrepareDatabase()
        Dim form As FrmSync = ShowFrmSync()
        Try
            form.btnMinimize.PerformClick()
            ' Minimizing hides the form asynchronously, so the test waits before asserting.
            WaitFor(Function() Not form.Visible)
            Assert.False(form.Visible)
            Assert.True(form.NotifyIconAPI.Visible)
            Assert.Equal(gAppName & " Minimized.", form.NotifyIconAPI.BalloonTipText)
            form.Show()
            form.WindowState = FormWindowState.Normal
            ' Waits two seconds after restoring so that the window state settles.
            Dim settled As Date = Now.AddSeconds(2)
            WaitFor(Function() Now > settled)
            Assert.True(form.Visible)
            Assert.Equal(FormWindowState.Normal, form.WindowState)
            ' Creates the work table that closing from the tray must drop.
            gda.InsertUpdateDeleteRecord("select Ordno into zzTmpOrder from porder")
            gAppName = "OnlineOrderImport.Tests.NoSuchProcess"
            ' The tray menu's first item closes the form and the connection.
            form.NotifyIconAPI.ContextMenu.MenuItems(0).PerformClick()
            Assert.True(form.IsDisposed)
            Assert.Equal(ConnectionState.Closed, db.State)
            ' The query fails because zzTmpOrder no longer exists.
            Assert.Throws(Of SqlException)(Sub() gda.GetRecordsCount("select count(*) from zzTmpOrder"))
        Finally
            ' Disposing the tray icon removes it even when an assert fails.
            form.NotifyIconAPI.Dispose()
        End Try
    End Sub
End Class
