Imports System.IO
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Fixture
    'The settings files that the program reads from its folder, and the database in its first state, reached
    'through the program's own Connect and DataAccess (the README's stand-ins must be running).
    Public Sub PrepareDatabase()
        File.WriteAllText(Application.StartupPath & "\ServerName.txt", "127.0.0.1" & vbCrLf & "onlineorders" & vbCrLf)
        File.WriteAllText(Application.StartupPath & "\ServerDetail.txt", Encrypt("orderimport") & vbCrLf & Encrypt("orderimport") & vbCrLf)
        File.WriteAllText(Application.StartupPath & "\SyncDetail.txt", "BRANCH1" & vbCrLf & "5" & vbCrLf & "L" & vbCrLf & "127.0.0.1" & vbCrLf)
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

    'Lets the form handle its window messages (minimize comes back from the window manager) until the
    'condition holds or ten seconds have passed.
    Public Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(10)
        While Not condition() AndAlso Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    'FrmSync_FormClosing kills the first process named gAppName: here that would be the test host.
    Public Sub CloseFrmSync(form As FrmSync)
        gAppName = "OnlineOrderImport.Tests.NoSuchProcess"
        form.Close()
    End Sub
End Module
