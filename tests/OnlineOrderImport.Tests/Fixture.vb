Imports System.IO
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Fixture
    'The settings files that the program reads from its folder, and the database in its first state, reached
    'through the program's own Connect and DataAccess (the README's stand-ins must be running).
    Public Sub PrepareDatabase()
        File.WriteAllText(Application.StartupPath & "\ServerName.txt", "127.0.0.1" & vbCrLf & "onlineorders" & vbCrLf)
        File.WriteAllText(Application.StartupPath & "\ServerDetail.txt", Encrypt("orderimport") & vbCrLf & Encrypt("orderimport") & vbCrLf)
        File.WriteAllText(Application.StartupPath & "\SyncDetail.txt", "BRANCH1" & vbCrLf & "5" & vbCrLf & "L" & vbCrLf & "127.0.0.1" & vbCrLf)
        File.WriteAllText(Application.StartupPath & "\ESMDetail.txt", "ESM01" & vbCrLf)
        File.WriteAllText(Application.StartupPath & "\SyncFTP.txt", "Orders" & vbCrLf & "BT" & vbCrLf)
        If Directory.Exists(ErrLogPath) Then Directory.Delete(ErrLogPath, True)
        PutOrders("", "")
        For Each held As String In Directory.GetFiles(FtpRoot, "*", SearchOption.AllDirectories)
            File.Delete(held)
        Next
        If db.State <> ConnectionState.Open Then Connect()
        For Each table As String In {"porder", "porderupd", "PorderCount", "acm", "item", "ModuleName", "billtrackmst", "salepurchase1", "salepurchase2", "fifo"}
            gda.InsertUpdateDeleteRecord("delete from " & table)
        Next
        gda.InsertUpdateDeleteRecord("update control set SyncName = 'BRANCH1', branchcode = '001', maxordno = 0, OrderImportBy = ''")
    End Sub

    'FrmSync as the program shows it (its load connects db anew), with its sync timer stopped so that only
    'the test starts a sync.
    Public Function ShowFrmSync() As FrmSync
        db.Close()
        Dim form As New FrmSync
        form.Show()
        form.TimerAPI.Stop()
        Return form
    End Function

    'Where CreateTextFile writes (My.Application.Info.DirectoryPath\ErrLog).
    Public ReadOnly ErrLogPath As String = Path.Combine(Path.GetDirectoryName(GetType(FrmSync).Assembly.Location), "ErrLog")

    'The FTP server's root folder (stubs/stand-ins.sh names it), with the folders that SyncFTP.txt names.
    Public ReadOnly FtpRoot As String = Environment.GetEnvironmentVariable("FTP_ROOT")

    'The sync-service stand-in's order file (stubs/stand-ins.sh names it): the lines it holds for BRANCH1
    'on the online service and for ESM01 on the ESM service.
    Public Sub PutOrders(online As String, esm As String)
        File.WriteAllText(Environment.GetEnvironmentVariable("SYNC_ORDERS_FILE"),
            "{""V1OnlineSyncService"": {""BRANCH1"": [" & online & "]}, ""ESMSyncService"": {""ESM01"": [" & esm & "]}}")
    End Sub

    Public Function OrderLine(orderNo As Integer, acno As Integer, itemc As Integer, Optional uid As String = "u1") As String
        Return "{""OrderNo"": " & orderNo & ", ""OrderDt"": ""2026-12-14T00:00:00"", ""Slcd"": ""CL"", ""Acno"": " & acno & ", ""Itemc"": " & itemc &
            ", ""Qty"": 3, ""FQty"": 1, ""Mrp"": 10.5, ""Srate"": 9.25, ""SmanId"": ""4"", ""UId"": """ & uid & """}"
    End Function

    Public Function HeldOrders() As String
        Return File.ReadAllText(Environment.GetEnvironmentVariable("SYNC_ORDERS_FILE"))
    End Function

    Public Function Rows(sql As String) As Integer
        Return gda.GetDataTable(sql).Rows.Count
    End Function

    'FrmSync shown, one sync as the timer and btnSync start it (BackgroundWorker1_DoWork on its own
    'thread), and FrmSync closed.
    Public Sub SyncOnce()
        Dim form As FrmSync = ShowFrmSync()
        form.BackgroundWorker1.RunWorkerAsync()
        WaitFor(Function() Not form.BackgroundWorker1.IsBusy)
        Assert.False(form.BackgroundWorker1.IsBusy)
        CloseFrmSync(form)
    End Sub

    'Lets the form handle its window messages (minimize comes back from the window manager) until the
    'condition holds or a minute has passed.
    Public Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(60)
        While Not condition() AndAlso Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    'FrmSync_FormClosing kills its own process while one named gAppName runs: here that is the test host.
    'Mono leaves the tray icon undisposed with its form, and one still docked in a system tray when the
    'test host exits keeps its finalizer thread spinning, so the test disposes it.
    Public Sub CloseFrmSync(form As FrmSync)
        gAppName = "OnlineOrderImport.Tests.NoSuchProcess"
        form.Close()
        form.NotifyIconAPI.Dispose()
    End Sub
End Module
