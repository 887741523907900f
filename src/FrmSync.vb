Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.IO
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
''' <summary>
''' Form that lives in the tray and, on a timer, runs BackgroundWorker1 to pull orders from two
''' HTTPS JSON services into the local porder and PorderCount tables. For branch codes 000 and U00
''' it also imports order files from an FTP folder and uploads branch-transfer files to it.
''' Class-level fields carry state between methods: the last request's status and body, the SQL text
''' being built, and the service URLs.
''' </summary>
Public Class FrmSync
    ''' <summary>
    ''' Pause between worker runs, in milliseconds. FrmSync_Load sets it to gInterval * 60000, so
    ''' gInterval 5 gives 300000. The download and FTP routines copy it into TimerAPI.Interval.
    ''' </summary>
    Dim mInterval As Integer
    ''' <summary>
    ''' SQL text under construction. It is shared across the import and export methods rather than
    ''' local to one of them.
    ''' </summary>
    Dim mStrsql As String
    ''' <summary>
    ''' Class-level reader used by DownloadOrder and CreateBTToUpload. The other methods declare a
    ''' local dr that hides it.
    ''' </summary>
    Dim dr As SqlDataReader
    Dim mJsonStr As String
    ''' <summary>
    ''' Written by methodRequest on every answer it reads, and also returned by it. Callers pass it
    ''' to JObject.Parse or write it to the error logs.
    ''' </summary>
    Dim mStrResponse As String
    ''' <summary>
    ''' HTTP status of the last answer, set by methodRequest and tested by CheckStatusErr. It is 0
    ''' after a request that got no answer.
    ''' </summary>
    Dim mStatusCode As Integer
    ''' <summary>
    ''' Set to True by methodRequest whenever a request ends in a WebException.
    ''' </summary>
    Dim mResError As Boolean
    ''' <summary>
    ''' Set by ProgramStop so that BackgroundWorker1_RunWorkerCompleted leaves the timer off. That
    ''' handler clears it again at the end of each run.
    ''' </summary>
    Dim mError As Boolean
    ''' <summary>
    ''' Branch service endpoints, built in FrmSync_Load by appending downloadorder, deleteorder and
    ''' getordercount to murl. They stay Nothing when no internet was found at start-up.
    ''' </summary>
    Dim murl, mUrlDownloadOrder, mUrlDeleteOrder, mUrlOrderCount As String
    ''' <summary>
    ''' Name of the scratch table that ExportBranchTrfNote_Combine creates, PickBillDetails fills
    ''' and ExportTrfNoteFile writes out. ExportTrfNoteFile has a parameter of the same name, which
    ''' hides this field inside it.
    ''' </summary>
    Dim mTableName As String = "zzTmpTempSp2BTFTP"
    ''' <summary>
    ''' Transaction used by DownloadOrderNew and ESM_DownloadOrder to write one order group. Both
    ''' set it back to Nothing after Commit or Rollback.
    ''' </summary>
    Dim lSqlTrn As SqlClient.SqlTransaction
    ''' <summary>
    ''' ESM service endpoints, built from murlESM in the same way as the branch ones.
    ''' </summary>
    Dim murlESM, mUrlESMDownloadOrder, mUrlESMDeleteOrder, mUrlESMOrderCount As String
    ''' <summary>
    ''' Also the handler for the tray menu's Close item and the call used when there is nothing to
    ''' sync. The close goes through FrmSync_FormClosing.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    Private Sub btnMinimize_Click(sender As Object, e As EventArgs) Handles btnMinimize.Click
        WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' Restoring WindowState raises FrmSync_Resize, which hides the tray icon while the window is
    ''' visible.
    ''' </summary>
    Private Sub NotifyIconAPI_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIconAPI.MouseDoubleClick
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.BringToFront()
    End Sub
    ''' <summary>
    ''' Raised for the same double-click as MouseDoubleClick. It shows and raises the form without
    ''' touching WindowState.
    ''' </summary>
    Private Sub NotifyIconAPI_DoubleClick(sender As System.Object, e As System.EventArgs) Handles NotifyIconAPI.DoubleClick
        Me.Show()
        Me.BringToFront()
    End Sub
    ''' <summary>
    ''' An HTTP GET to a public site counts as connected as soon as its response stream opens. Any
    ''' exception falls back to CheckInternetPing, so False means both checks failed.
    ''' </summary>
    Public Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead("http://www.google.com")
                    Return True
                End Using
            End Using
        Catch
            Return CheckInternetPing()
        End Try
    End Function
    ''' <summary>
    ''' Sends one ICMP echo with a 32-byte payload (the array bound 31 gives 32 elements) and a 1000
    ''' ms timeout. Any status other than Success, or any exception such as a failed name lookup,
    ''' yields False.
    ''' </summary>
    Public Function CheckInternetPing() As Boolean
        Try
            Dim myPing As New System.Net.NetworkInformation.Ping
            Dim addr As String = "google.com"
            Dim buffer As Byte() = New Byte(31) {}
            Dim timeout As Integer = 1000
            Dim pingOptions As New System.Net.NetworkInformation.PingOptions
            Dim reply As System.Net.NetworkInformation.PingReply = myPing.Send(addr, timeout, buffer, pingOptions)
            Return (reply.Status = System.Net.NetworkInformation.IPStatus.Success)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Start-up always ends in the tray. The form is minimized and FrmSync_Resize is called
    ''' directly, which shows the balloon and hides the window.
    ''' </summary>
    Private Sub FrmSync_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        WindowState = FormWindowState.Minimized
        Call FrmSync_Resize(sender, e)
    End Sub

    ''' <summary>
    ''' The drop fails when zzTmpOrder does not exist, which is why its error is ignored.
    ''' </summary>
    Private Sub FrmSync_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpOrder")
        Catch ex As Exception
        End Try
        If db.State = ConnectionState.Open Then
            db.Close()
        End If
        BackgroundWorker1.CancelAsync()
        BackgroundWorker1.Dispose()
        Me.Close()
    End Sub

    Private Sub FrmSync_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' The list includes this process itself. Whenever gAppName holds the current process
            ' name, the count is at least one and the process is killed at once. That ends any
            ' running BackgroundWorker along with it.
            Dim a() As Process = Process.GetProcessesByName(gAppName)
            If a.Length > 0 Then
                Process.GetCurrentProcess().Kill()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Installed process-wide in FrmSync_Load, so it decides every HTTPS certificate check in this
    ''' process. A certificate passes only when SslPolicyErrors is None; otherwise the request fails
    ''' with a WebException.
    ''' </summary>
    Public Shared Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    Private Sub FrmSync_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set before any request is made, so methodRequest's HTTPS calls already go through
        ' ValidateRemoteCertificate.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateRemoteCertificate)
        Dim FormContextMenu As New ContextMenu()
        Dim FormMenuItem As MenuItem
        ' The tray menu's Close entry reuses btnClose_Click, so closing from the tray follows the
        ' same path as the form's button.
        FormMenuItem = New MenuItem("Close")
        AddHandler FormMenuItem.Click, AddressOf btnClose_Click
        FormContextMenu.MenuItems.Add(FormMenuItem)
        NotifyIconAPI.ContextMenu = FormContextMenu
        ' Check if the file is already running or not  
        Try
            ' gAppName is first set here; Me.Text, ShowNotify and FrmSync_FormClosing read it.
            ' Process names carry no ".exe", so a second copy of the same executable counts 2 and
            ' closes itself before connecting.
            gAppName = Process.GetCurrentProcess().ProcessName
            Me.Text = gAppName
            Dim a() As Process = Process.GetProcessesByName(gAppName)
            If a.Length > 1 Then
                Me.Close()
                Exit Sub
            End If
        Catch ex As Exception
        End Try
        ' The dialog is shown again until ServerDetail.txt exists in the start-up folder. The
        ' program cannot get past this point without that file.
        If Not IO.File.Exists(Application.StartupPath & "\ServerDetail.txt") Then
Start:
            ServerDetails.ShowDialog()
        End If
        If Not IO.File.Exists(Application.StartupPath & "\ServerDetail.txt") Then
            GoTo Start
        End If

        ' mInterval is derived only after Connect() succeeds and the API and ESM details have been
        ' checked. For example, gInterval 10 gives 600000 ms between runs.
        If Connect() = True Then
            CheckAPI_Detail()
            CheckESM_Detail()
            mInterval = gInterval * 60000
        Else
            MessageBox.Show("Failed Database Connectivity!!", "DorreTra")
            Application.Exit()
        End If

        ' With neither a branch name nor an ESM code there is nothing to sync. The form closes,
        ' and FrmSync_FormClosing then ends the process.
        If gBranchName = "" And gESMCode = "" Then
            btnClose_Click(Nothing, Nothing)
            Exit Sub
        End If
        ' In this branch the timer is not started, so the first run has to come from btnSync;
        ' RunWorkerCompleted enables the timer after that run. No request has set mStatusCode yet,
        ' so the balloon reads ErrorCode=0.
        If Not CheckForInternetConnection() Then
            Call [Switch](False, "No Internet Connectivity !!! Try later !")
            Call ShowNotify("Please Check Internet !!! ErrorCode=" & mStatusCode.ToString)
        Else
            ' Local mode (gLocal "L" with a non-empty gIP) points both services and the FTP root
            ' at that host. Otherwise a fixed host is used for the services, and gFtpurl keeps
            ' whatever value it already had.
            If gLocal = "L" And gIP <> "" Then
                murl = "https://" & gIP & "/V1OnlineSyncService/" & "V1OnlineSyncService.svc/"
                murlESM = "https://" & gIP & "/ESMSyncService/V1OnlineSyncService.svc/"
                gFtpurl = "ftp://" & gFtpusername & "@" & gIP & "/"
            Else
                murl = "https://203.0.113.10/V1OnlineSyncService/V1OnlineSyncService.svc/"
                murlESM = "https://203.0.113.10/ESMSyncService/V1OnlineSyncService.svc/"
            End If

            ' murl ends with a slash, so each endpoint is the service base followed directly by
            ' the operation name.
            mUrlDownloadOrder = murl & "downloadorder"
            mUrlDeleteOrder = murl & "deleteorder"
            mUrlOrderCount = murl & "getordercount"
            mUrlESMDownloadOrder = murlESM & "downloadorder"
            mUrlESMDeleteOrder = murlESM & "deleteorder"
            mUrlESMOrderCount = murlESM & "getordercount"

            Call [Switch](True)
            Call ShowNotify("Connection Established for Order Import ! ")
            ' The first tick comes 5 seconds after start-up. The download routines then set
            ' TimerAPI.Interval to mInterval, so later runs follow the configured spacing.
            TimerAPI.Interval = 5000
            TimerAPI.Start()
            ' Lets the worker thread set TimerAPI and the status labels directly. It is set before
            ' the first tick can fire, so it is already in force when the worker first starts.
            Control.CheckForIllegalCrossThreadCalls = False 'To Call Without Background Work

        End If

    End Sub
    
    ''' <summary>
    ''' Minimizing sends the form to the tray with a balloon and hides it. Any other state hides the
    ''' tray icon, which ShowNotify makes visible again.
    ''' </summary>
    Private Sub FrmSync_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If WindowState = FormWindowState.Minimized Then
            Call ShowNotify(gAppName & " Minimized.")
            Me.Hide()
        Else
            NotifyIconAPI.Visible = False
        End If
    End Sub
    
    ''' <summary>
    ''' Makes the tray icon visible and shows Msg as a balloon titled with gAppName, asking for a
    ''' 25000 ms display time.
    ''' </summary>
    Public Sub ShowNotify(ByVal Msg As String)
        NotifyIconAPI.Visible = True
        NotifyIconAPI.BalloonTipTitle = gAppName
        NotifyIconAPI.Text = gAppName
        NotifyIconAPI.BalloonTipText = Msg
        NotifyIconAPI.ShowBalloonTip(25000)
    End Sub

    ''' <summary>
    ''' A tick starts a run only when none is in progress. BackgroundWorker1_DoWork disables the
    ''' timer on entry and RunWorkerCompleted re-enables it, so ticks do not pile up during a long
    ''' run.
    ''' </summary>
    Private Sub TimerAPI_Tick(sender As Object, e As EventArgs) Handles TimerAPI.Tick
        If BackgroundWorker1.IsBusy = False Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Replaces each listed punctuation character with a backtick and trims the result. For
    ''' example, "A&amp;B's #1 " becomes "A`B`s `1".
    ''' </summary>
    Public Function NameFilter(ByVal lName As String) As String
        Dim filter As String() = New String() {"""", "\", "&", "+", "@", "#", "$", "%", "^", "?", ";", "*", "'", "{", "}", "[", "]"}
        Dim chr As String
        For Each chr In filter
            If lName.Contains(chr) Then
                lName = Replace(lName, chr, "`")
            End If
        Next
        Return lName.Trim
    End Function
    ''' <summary>
    ''' Imports the branch service's pending orders in five stages: stage lines in zzTmpOrder, check
    ''' each order against the server's line count, copy it into Porder with a new local number and
    ''' a PorderCount header in one transaction, then delete it on the server only if it got in.
    ''' OrderImportBy in control serves as a claim that this import is running.
    ''' </summary>
    Private Sub DownloadOrderNew()
        Dim dr As SqlDataReader
        Dim i As Integer = 0
        Dim jobj As JObject
        Dim jValue As JValue
        Dim mOrdno As Integer = 0
        Dim mSlcd As String = ""
        Dim mAcno As Long = 0
        Dim mItemc As Long = 0
        Dim mQty As Double = 0
        Dim mFQty As Double = 0
        Dim mMrp As Double = 0
        Dim mSrate As Double = 0
        Dim mSmanid As String = ""
        Dim mPorderno As Integer = 0
        Dim jUID As String = ""
        Dim lOdt As Date
        Dim lOrderDt As Date
        Dim dt As New DataTable, dt1 As New DataTable, dt2 As New DataTable
        Dim k As Integer
        Application.DoEvents()
        ' From here on, later ticks follow mInterval whether or not this run succeeds.
        TimerAPI.Interval = mInterval
        Try
            ' A failed check is only logged and the import goes ahead. A request that then fails
            ' shows up through CheckStatusErr or JObject.Parse.
            If Not CheckForInternetConnection() Then
                Call CreateTextFile("Errlog_OrderDwldStart.txt", "No Internet Connectivity")
            End If
        Catch ex As Exception
            Call CreateTextFile("Errlog_Order1.txt", ex.Message)
        End Try
        Try
            ' A value of "O" stops the run. Anything else, including no row (jUID stays ""), lets
            ' it continue and writes 'L'. The flag returns to '' only at the end of the sub, so an
            ' Exit Sub or an exception on the way leaves 'L' in place.
            dr = gda.GetRecords("select OrderImportBy from control")
            If dr.HasRows = True Then
                dr.Read()
                jUID = dr.Item("OrderImportBy")
            End If
            dr.Close()
            If jUID = "O" Then Exit Sub
            gda.InsertUpdateDeleteRecord("update control set OrderImportBy = 'L'")

            ' The day after the day-end date becomes lOdt, which is stored as DayEndDate in each
            ' PorderCount header. A null date takes the query's fallback, which falls before the
            ' cut-off in the next test, so that case also uses today's date in DateFormat.
            dr = gda.GetRecords("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
            If dr.HasRows Then
                dr.Read()
                If dr.Item("dt") < "01-Jan-2015" Then
                    lOdt = Format(Now, DateFormat)
                Else
                    lOdt = dr.Item("dt")
                End If
            End If
            dr.Close()
            ' The request body names the branch as lSuppName; for example, gBranchName NORTH gives
            ' {"lSuppName":"NORTH"}.
            mJsonStr = "{""lSuppName"":""" & gBranchName & """}"
            mStrResponse = methodRequest(mUrlDownloadOrder, mJsonStr, "POST")
            ' CheckStatusErr fails only statuses of 400 or more. A status of 0 from a request with
            ' no answer passes this test. The error text in mStrResponse then makes JObject.Parse
            ' throw into the outer Catch.
            If CheckStatusErr() Then
                Call CreateTextFile("Errlog_Order2.txt", mStrResponse & " " & mStatusCode)
                Exit Sub
            End If

            'Serialize the string Response into jvalue format to read the data
            jobj = JObject.Parse(mStrResponse)
            ' And evaluates every operand. A response without downloadorderResult therefore raises
            ' on jArray.Count and goes to the outer Catch instead of being skipped.
            Dim jArray As JArray = CType(jobj.GetValue("downloadorderResult"), JArray)
            If mStrResponse IsNot Nothing And jArray.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                Try
                    gda.InsertUpdateDeleteRecord("drop table zzTmpOrder")
                Catch ex As Exception

                End Try
                ' SELECT INTO with Ordno = -999 builds zzTmpOrder with the listed porder columns.
                ' Sman is added next because that column list does not include it.
                gda.InsertUpdateDeleteRecord("select Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime into zzTmpOrder from porder where Ordno = -999")
                gda.InsertUpdateDeleteRecord("alter table zzTmpOrder add Sman int not null default 0")
                ' Shows the bar before the loop. ProgressChanged turns counts above 100 into 1, so
                ' 250 lines show 1 and 40 lines show 40.
                BackgroundWorker1.ReportProgress(jArray.Count)
                For i = 0 To jArray.Count - 1
                    lOrderDt = Format(CType(jArray(i).SelectToken("OrderDt"), Date), DateFormat)
                    mOrdno = CType(jArray(i).SelectToken("OrderNo"), Integer)
                    mSlcd = CType(jArray(i).SelectToken("Slcd"), String)
                    mAcno = CType(jArray(i).SelectToken("Acno"), Long)
                    mItemc = CType(jArray(i).SelectToken("Itemc"), Long)
                    mQty = CType(jArray(i).SelectToken("Qty"), Double)
                    mFQty = CType(jArray(i).SelectToken("FQty"), Double)
                    mMrp = CType(jArray(i).SelectToken("Mrp"), Double)
                    mSrate = CType(jArray(i).SelectToken("Srate"), Double)
                    mSmanid = CType(jArray(i).SelectToken("SmanId"), String)
                    ' An absent UId token converts to Nothing, which VB string comparison treats
                    ' as equal to "". Both cases therefore become "Laptop".
                    If CType(jArray(i).SelectToken("UId"), String) = "" Or CType(jArray(i).SelectToken("UId"), String) Is Nothing Then
                        jUID = "Laptop"
                    Else
                        jUID = CType(jArray(i).SelectToken("UId"), String)
                    End If
                    ' A line counts as already imported when porder or porderupd holds a row with
                    ' the same uid, server order number (kept as Porderno), item, account and
                    ' order date. Only lines without such a row are staged.
                    mStrsql = "select ordno from porder with (nolock) " &
                        "where uid='" & Replace(jUID, "'", "''") & "' and Porderno=" & mOrdno & " " &
                        "and itemc=" & mItemc & " and acno=" & mAcno & " and odt='" & lOrderDt & "' " &
                        "union " &
                        "select ordno from porderupd with (nolock) " &
                        "where uid='" & Replace(jUID, "'", "''") & "' and Porderno=" & mOrdno & " " &
                        "and itemc=" & mItemc & " and acno=" & mAcno & " and odt='" & lOrderDt & "'"
                    dr = gda.GetRecords(mStrsql)
                    If Not dr.HasRows Then
                        ' mPorderno is assigned only inside the transaction below, so staged rows
                        ' carry Ordno 0. They also get the order date as both odt and Orderdt, the
                        ' time as "hh:mm tt" (such as "03:45 PM") and the salesman id in Sman.
                        ' CLng fails on a non-numeric SmanId, which ends the run through the outer
                        ' Catch.
                        mStrsql = "Insert into zzTmpOrder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Sman) " &
                                  "values( " & mPorderno & "," & mOrdno & ",'" & lOrderDt & "','" & Replace(mSlcd, "'", "''") & "'," & mAcno & "," & mItemc & "," & mQty & "," & mFQty & "," & mMrp & "," & mSrate &
                            ",'" & Replace(jUID, "'", "''") & "','N','" & lOrderDt & "','" & Format(Now, "hh:mm tt") & "'," & CLng(mSmanid) & ")"
                        Call gda.InsertUpdateDeleteRecord(mStrsql)
                    End If
                    dr.Close()
                Next

                Dim lAcno As Integer = 0, lCount As Long = 0
                ' Lines whose account is not a 'CL' code in acm leave staging. They are neither
                ' imported nor deleted on the server, so they stay pending there.
                dr = gda.GetRecords("select distinct acno from zzTmpOrder")
                If dr.HasRows Then
                    Do While dr.Read
                        lAcno = dr!acno
                        lCount = gda.GetRecordsCount("select Count(*) from acm with (nolock) where slcd = 'CL' and code=" & lAcno)
                        If lCount = 0 Then
                            Call gda.InsertUpdateDeleteRecord("delete from zzTmpOrder where acno=" & lAcno)
                        End If
                    Loop
                End If
                dr.Close()
                Try
                    'Get count of porderno acno & sman
                    dt = gda.GetDataTable("select Porderno,Sman,acno from zzTmpOrder group by Porderno,Sman,acno")
                    If dt.Rows.Count > 0 Then
                        For i = 0 To dt.Rows.Count - 1
                            ' Progress is measured against the line count, not the order count.
                            ' For example, 8 lines in 2 orders report 0 and then 50.
                            BackgroundWorker1.ReportProgress((100 / jArray.Count) * i)
                            mJsonStr = "{""lSuppName"":""" & gBranchName & """,""lOrdno"": """ & dt.Rows(i).Item("Porderno").ToString & """,""lSman"": """ & dt.Rows(i).Item("sman").ToString & """,""lAcno"": """ & dt.Rows(i).Item("acno").ToString & """}"
                            mStrResponse = methodRequest(mUrlOrderCount, mJsonStr, "POST")
                            ' Parsing comes before the status check, so a non-JSON error body
                            ' throws into the Catch below. An error status with a JSON body is
                            ' logged and ends the sub, leaving zzTmpOrder and the 'L' claim in
                            ' place.
                            jobj = JObject.Parse(mStrResponse)
                            jValue = CType(jobj.GetValue("getordercountResult"), JValue)
                            If CheckStatusErr() Then
                                Call CreateTextFile("Errlog_OrderCount.txt", mStrResponse & " " & mStatusCode)
                                Exit Sub
                            End If
                            dt1 = gda.GetDataTable("select * from zzTmpOrder where Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and acno=" & dt.Rows(i).Item("acno").ToString & " and Sman=" & dt.Rows(i).Item("sman").ToString)
                            If dt1.Rows.Count > 0 Then
                                ' An order is imported only when its staged line count equals the
                                ' server's count. Example: the server reports 3 lines but only 2
                                ' are staged because the third was imported earlier. The group is
                                ' then removed from staging and left on the server.
                                If dt1.Rows.Count = Val(jValue.ToString) Then
                                    ' Lines whose item code is missing from item are marked -1 and
                                    ' then deleted. The delete is not limited to this group, but
                                    ' only rows marked in this run carry -1.
                                    Call gda.InsertUpdateDeleteRecord("update z set z.itemc = isnull(i.code,-1) from zzTmpOrder z left join item i on z.itemc = i.code where z.Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and z.acno=" & dt.Rows(i).Item("acno").ToString & " and z.Sman=" & dt.Rows(i).Item("sman").ToString)
                                    Call gda.InsertUpdateDeleteRecord("delete from zzTmpOrder where Itemc = -1")
                                    dt2 = gda.GetDataTable("select * from zzTmpOrder  where Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and acno=" & dt.Rows(i).Item("acno").ToString & " and Sman=" & dt.Rows(i).Item("sman").ToString)

                                    Try
                                        lSqlTrn = db.BeginTransaction
                                        ' TABLOCKX keeps control locked until Commit or Rollback,
                                        ' so reading maxordno + 1 and writing it back happen under
                                        ' the same lock. The increment and every insert below
                                        ' succeed or fail together.
                                        mPorderno = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", lSqlTrn)
                                        Call gda.InsertUpdateDeleteRecord("update control set maxordno=" & mPorderno, lSqlTrn)
                                        For k = 0 To dt2.Rows.Count - 1
                                            ' All lines of the order get the same new local Ordno,
                                            ' while Porderno keeps the server's order number.
                                            mStrsql = "Insert into Porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime) " &
                                                  "values( " & mPorderno & "," & dt2.Rows(k).Item("Porderno").ToString & ",'" & dt2.Rows(k).Item("odt") & "','" & Replace(dt2.Rows(k).Item("slcd").ToString, "'", "''") & "'," & dt2.Rows(k).Item("acno") & "," & dt2.Rows(k).Item("itemc") & "," & dt2.Rows(k).Item("qty") & "," & dt2.Rows(k).Item("fqty") & "," & dt2.Rows(k).Item("mrp") & "," & dt2.Rows(k).Item("rate") &
                                                  ",'" & Replace(dt2.Rows(k).Item("uid").ToString, "'", "''") & "','N','" & dt2.Rows(k).Item("Orderdt") & "','" & Format(Now, "hh:mm tt") & "')"
                                            Call gda.InsertUpdateDeleteRecord(mStrsql, lSqlTrn)

                                        Next
                                        ' One header per order, taken from its first staged line.
                                        ' uid goes into Ordtype, the server order number into
                                        ' CustOrdNo and lOdt into DayEndDate. If every line was
                                        ' dropped for an unknown item, dt2 is empty and Rows(0)
                                        ' throws; the Catch then rolls back and unstages the
                                        ' group.
                                        mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate) " &
                                                "values(" & mPorderno & ",'" & dt2.Rows(0).Item("odt") & "'," & dt2.Rows(0).Item("acno") & "," & dt2.Rows(0).Item("sman") & ",'N','" & Replace(dt2.Rows(0).Item("uid").ToString, "'", "''") &
                                                "','" & Format(Now, "hh:mm tt") & "','" & dt2.Rows(0).Item("Porderno") & "','" & Format(lOdt, DateFormat) & "','" & Format(Now, DateFormat) & "')"
                                        Call gda.InsertUpdateDeleteRecord(mStrsql, lSqlTrn)
                                        dt1 = Nothing
                                        dt2 = Nothing
                                        lSqlTrn.Commit()
                                        lSqlTrn = Nothing
                                    Catch ex As Exception
                                        ' IsDBNull is False for any transaction object, so this
                                        ' block runs on every failure. Removing the group from
                                        ' staging keeps it off the delete list, so the server
                                        ' still holds the order.
                                        If Not IsDBNull(lSqlTrn) Then
                                            Call CreateTextFile("Errlog_OrderTransaction.txt", ex.Message)
                                            If lSqlTrn IsNot Nothing Then lSqlTrn.Rollback()
                                            lSqlTrn = Nothing
                                            mStrsql = "delete from zzTmpOrder where Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and acno=" & dt.Rows(i).Item("acno").ToString & " and Sman=" & dt.Rows(i).Item("sman").ToString
                                            Call gda.InsertUpdateDeleteRecord(mStrsql)
                                        End If
                                    End Try
                                Else
                                    ' Count mismatch: the group leaves staging, so the server
                                    ' keeps the order for a later run.
                                    mStrsql = "delete from zzTmpOrder where Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and acno=" & dt.Rows(i).Item("acno").ToString & " and Sman=" & dt.Rows(i).Item("sman").ToString
                                    Call gda.InsertUpdateDeleteRecord(mStrsql)
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Call CreateTextFile("Errlog_Order2.txt", ex.Message)
                    'Only the orders that reached porder are deleted from the server below; the rest stay there.
                    Call gda.InsertUpdateDeleteRecord("delete from zzTmpOrder where not exists (select ordno from porder p where p.uid = zzTmpOrder.uid and p.Porderno = zzTmpOrder.Porderno and p.itemc = zzTmpOrder.itemc and p.acno = zzTmpOrder.acno and p.odt = zzTmpOrder.odt)")
                End Try


                'DELETING ORDERS FROM SERVER
                dr = gda.GetRecords("select Porderno,Sman,acno from zzTmpOrder group by Porderno,Sman,acno")
                If dr.HasRows Then
                    Do While dr.Read
                        ' The delete request uses the same three-part key as getordercount. A
                        ' failed delete is only logged and the loop moves on to the next order.
                        mJsonStr = "{""lSuppName"":""" & gBranchName & """,""lOrdno"": """ & dr!Porderno.ToString & """,""lSman"": """ & dr!sman.ToString & """,""lAcno"": """ & dr!acno.ToString & """}"
                        mStrResponse = methodRequest(mUrlDeleteOrder, mJsonStr, "POST")
                        If CheckStatusErr() Then
                            Call CreateTextFile("Errlog_OrderDelete.txt", mStrResponse & " " & mStatusCode)
                        End If
                    Loop
                End If
                dr.Close()


            End If
            Try
                ' Dropped here on the normal path. The Exit Sub paths and the outer Catch leave
                ' the table for the drop at the start of the next run.
                gda.InsertUpdateDeleteRecord("drop table zzTmpOrder")
            Catch ex As Exception

            End Try
            ' Releases the claim taken at the start so the next run is not blocked.
            gda.InsertUpdateDeleteRecord("update control set OrderImportBy = ''")
        Catch ex As Exception
            Call CreateTextFile("Errlog_OrderEnd.txt", ex.Message & " " & mStatusCode)
        End Try
    End Sub
    ''' <summary>
    ''' Line-by-line import without staging or a count check. It walks the server lines in order and
    ''' draws a new local order number whenever the order or account changes. Each new line is
    ''' inserted into porder in its own transaction. On moving to the next order, it writes the
    ''' previous order's PorderCount header and asks the server to delete that order.
    ''' </summary>
    Private Sub DownloadOrder()
        Dim i As Integer = 0
        Dim jobj As JObject
        Dim mOrdno As Integer = 0
        Dim mSlcd As String = ""
        Dim mAcno As Long = 0
        Dim mItemc As Long = 0
        Dim mQty As Double = 0
        Dim mFQty As Double = 0
        Dim mMrp As Double = 0
        Dim mSrate As Double = 0
        Dim mSmanid As String = ""
        Dim mPorderno As Integer = 0
        Dim mPrevOrdno As Integer = 0
        Dim mPrevAcno As Long = 0
        Dim jUID As String = ""
        Dim lOdt As Date
        Dim lOrderDt As Date
        Dim lTrn As SqlClient.SqlTransaction
        Dim dr1 As SqlDataReader
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            ' A failed connectivity check ends this routine quietly, before the OrderImportBy
            ' claim is taken.
            If Not CheckForInternetConnection() Then
                Exit Sub
            End If
        Catch ex As Exception
            Call CreateTextFile("Errlog_Order1.txt", ex.Message)
        End Try
        Try
            dr1 = gda.GetRecords("select OrderImportBy from control")
            If dr1.HasRows = True Then
                dr1.Read()
                jUID = dr1.Item("OrderImportBy")
            End If
            dr1.Close()
            If jUID = "O" Then Exit Sub
            gda.InsertUpdateDeleteRecord("update control set OrderImportBy = 'L'")
            dr1 = gda.GetRecords("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
            If dr1.HasRows Then
                dr1.Read()
                If dr1.Item("dt") < "01-Jan-2015" Then
                    lOdt = Format(Now, DateFormat)
                Else
                    lOdt = dr1.Item("dt")
                End If
            End If
            dr1.Close()
            mJsonStr = "{""lSuppName"":""" & gBranchName & """}"
            mStrResponse = methodRequest(mUrlDownloadOrder, mJsonStr, "POST")
            ' The failure is logged but the run continues to the parse. A non-JSON body then
            ' throws into the Catch.
            If CheckStatusErr() Then
                Call CreateTextFile("Errlog_Order2.txt", mStrResponse & " " & mStatusCode)
            End If
            'Serialize the string Response into jvalue format to read the data
            jobj = JObject.Parse(mStrResponse)
            Dim jArray As JArray = CType(jobj.GetValue("downloadorderResult"), JArray)
            If mStrResponse IsNot Nothing And jArray.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(jArray.Count)
                For i = 0 To jArray.Count - 1
                    BackgroundWorker1.ReportProgress((100 / jArray.Count) * i)
                    ' And binds tighter than Or, so the test reads (order changed and a previous
                    ' order is set) or (account changed and a previous account is set). The m
                    ' variables still hold the previous line at this point. With OrderNo 11, 11,
                    ' 12, only the third line closes order 11.
                    If mOrdno <> Convert.ToInt32(jArray.Item(i).SelectToken("OrderNo")) And mOrdno <> 0 Or mAcno <> Convert.ToInt32(jArray.Item(i).SelectToken("Acno")) And mAcno <> 0 Then
                        ' The header and delete request use the previous line's values, because
                        ' the assignments below have not run yet. jUID goes into Ordtype and the
                        ' server order number into CustOrdNo.
                        mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate) " &
                                "values(" & mPorderno & ",'" & lOrderDt & "'," & mAcno & "," & Convert.ToInt32(mSmanid) & ",'N','" & Replace(jUID, "'", "''") &
                                "','" & Format(Now, "hh:mm tt") & "','" & mOrdno & "','" & Format(lOdt, DateFormat) & "','" & Format(Now, DateFormat) & "')"
                        Call gda.InsertUpdateDeleteRecord(mStrsql)
                        mJsonStr = "{""lSuppName"":""" & gBranchName & """,""lOrdno"": """ & mOrdno.ToString & """,""lSman"": """ & mSmanid & """,""lAcno"": """ & mAcno.ToString & """}"
                        mStrResponse = methodRequest(mUrlDeleteOrder, mJsonStr, "POST")
                        If CheckStatusErr() Then
                            Call CreateTextFile("Errlog_Order3.txt", mStrResponse & " " & mStatusCode)
                        End If
                    End If
                    lOrderDt = Format(CType(jArray.Item(i).SelectToken("OrderDt"), Date), DateFormat)
                    mOrdno = CType(jArray.Item(i).SelectToken("OrderNo"), Integer)
                    mSlcd = CType(jArray.Item(i).SelectToken("Slcd"), String)
                    mAcno = CType(jArray.Item(i).SelectToken("Acno"), Long)
                    mItemc = CType(jArray.Item(i).SelectToken("Itemc"), Long)
                    mQty = CType(jArray.Item(i).SelectToken("Qty"), Double)
                    mFQty = CType(jArray.Item(i).SelectToken("FQty"), Double)
                    mMrp = CType(jArray.Item(i).SelectToken("Mrp"), Double)
                    mSrate = CType(jArray.Item(i).SelectToken("Srate"), Double)
                    mSmanid = CType(jArray.Item(i).SelectToken("SmanId"), String)
                    If CType(jArray.Item(i).SelectToken("UId"), String) = "" Or CType(jArray.Item(i).SelectToken("UId"), String) Is Nothing Then
                        jUID = "Laptop"
                    Else
                        jUID = CType(jArray.Item(i).SelectToken("UId"), String)
                    End If

                    ' A new local number is drawn from maxordno only when order or account differs
                    ' from the previous line. All lines of one server order therefore share it.
                    If mOrdno <> mPrevOrdno Or mAcno <> mPrevAcno Then
                        mPrevOrdno = mOrdno
                        mPrevAcno = mAcno
                        mPorderno = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control")
                        gda.InsertUpdateDeleteRecord("update control set maxordno=" & mPorderno)
                    End If

                    ' Duplicate test on uid, server order number, item and account. Unlike
                    ' DownloadOrderNew, it ignores the order date and porderupd.
                    mStrsql = "select * from porder where uid='" & Replace(jUID, "'", "''") & "' " & "and Porderno=" & mOrdno & " and itemc=" & mItemc & " and acno=" & mAcno
                    dr = gda.GetRecords(mStrsql)
                    dr.Read()

                    If Not dr.HasRows Then
                        mStrsql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime) " &
                                  "values( " & mPorderno & "," & mOrdno & ",'" & lOrderDt & "','" & Replace(mSlcd, "'", "''") & "'," & mAcno & "," & mItemc & "," & mQty & "," & mFQty & "," & mMrp & "," & mSrate &
                            ",'" & Replace(jUID, "'", "''") & "','N','" & lOrderDt & "','" & Format(Now, "hh:mm tt") & "')"
                    End If
                    dr.Close()
                    ' Each line is written in its own transaction. A failed insert is rolled back
                    ' and the loop continues with the next line.
                    Try
                        lTrn = db.BeginTransaction
                        gda.InsertUpdateDeleteRecord(mStrsql, lTrn)
                        lTrn.Commit()
                    Catch ex As Exception
                        If lTrn IsNot Nothing Then lTrn.Rollback()
                    End Try
                Next
                ' The change test never closes the last order, so its header and delete request
                ' are sent here after the loop.
                mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate) " &
                        "values(" & mPorderno & ",'" & lOrderDt & "'," & mAcno & "," & Convert.ToInt32(mSmanid) & ",'N','" & Replace(jUID, "'", "''") &
                        "','" & Format(Now, "hh:mm tt") & "','" & mOrdno & "','" & Format(lOdt, DateFormat) & "','" & Format(Now, DateFormat) & "')"
                Call gda.InsertUpdateDeleteRecord(mStrsql)
                mJsonStr = "{""lSuppName"":""" & gBranchName & """,""lOrdno"": """ & mOrdno.ToString & """,""lSman"": """ & mSmanid & """,""lAcno"": """ & mAcno.ToString & """}"
                mStrResponse = methodRequest(mUrlDeleteOrder, mJsonStr, "POST")
                If CheckStatusErr() Then
                    Call CreateTextFile("Errlog_Order4.txt", mStrResponse & " " & mStatusCode)
                End If
            End If
            gda.InsertUpdateDeleteRecord("update control set OrderImportBy = ''")
        Catch ex As Exception
            Call CreateTextFile("Errlog_Order5.txt", ex.Message & " " & mStatusCode)
        End Try
    End Sub

    ''' <summary>
    ''' Sets mError so RunWorkerCompleted will not re-enable the timer. It then shows lMessage with
    ''' the red status, stops the timer, hides the progress bar and brings the form forward. From
    ''' another thread it first repeats itself on the UI thread through Invoke.
    ''' </summary>
    Public Sub ProgramStop(Optional ByVal lMessage As String = "")
        mError = True
        If Me.InvokeRequired Then
            Me.Invoke(New ProgramStopDel(AddressOf ProgramStop), lMessage)
        End If
        WindowState = FormWindowState.Normal
        [Switch](False, lMessage)
        TimerAPI.Stop()
        BackgroundWorker1.CancelAsync()
        BackgroundWorker1.Dispose()
        ProgressBar1.Value = 0
        ProgressBar1.Visible = False
        Me.Show()
        Me.BringToFront()
    End Sub
    ''' <summary>
    ''' Delegate matching Switch without its lFTP argument, used when Switch is marshalled onto the
    ''' UI thread.
    ''' </summary>
    Private Delegate Sub SwitchDelegate(ByVal [bool] As Boolean, ByVal lMessage As String)
    Public Delegate Sub ProgramStopDel(ByVal lMessage As String)
    ''' <summary>
    ''' True shows the green label with Label2 reading "Connected", or lMessage when lFTP is set.
    ''' False shows the red label with lMessage. The SwitchDelegate path passes only two arguments,
    ''' so lFTP takes its default False there.
    ''' </summary>
    Protected Sub [Switch](ByVal [bool] As Boolean, Optional ByVal lMessage As String = "", Optional ByVal lFTP As Boolean = False)
        'Called within backgroundworkers and must be accordingly invoked
        If lblGreen.InvokeRequired Then
            lblGreen.Invoke(New SwitchDelegate(AddressOf [Switch]), [bool], lMessage)
        End If
        If lblRed.InvokeRequired Then
            lblRed.Invoke(New SwitchDelegate(AddressOf [Switch]), [bool], lMessage)
        End If
        If Label2.InvokeRequired Then
            Label2.Invoke(New SwitchDelegate(AddressOf [Switch]), [bool], lMessage)
        End If
        If [bool] = False Then
            lblRed.Visible = True
            lblGreen.Visible = False
            Label2.Text = lMessage
        Else
            lblRed.Visible = False
            lblGreen.Visible = True
            If lFTP Then
                Label2.Text = lMessage
            Else
                Label2.Text = "Connected"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True for any status of 400 or more; 400 hits its own case, and every status above it
    ''' meets the greater-than test. Anything lower, including 0 from a request with no answer,
    ''' reaches the end without a Return and gives False.
    ''' </summary>
    Public Function CheckStatusErr() As Boolean
        Select Case mStatusCode
            Case HttpStatusCode.BadRequest
                Return True
            Case HttpStatusCode.Unauthorized
                Return True
            Case HttpStatusCode.Forbidden
                Return True
            Case HttpStatusCode.NotFound
                Return True
            Case HttpStatusCode.MethodNotAllowed
                Return True
            Case HttpStatusCode.PreconditionFailed
                Return True
        End Select
        If mStatusCode > 400 Then
            Return True
        End If
    End Function
    ''' <summary>
    ''' Sends reqString as a UTF-8 JSON body and returns the answer's body, for success and HTTP
    ''' errors alike. The status goes into mStatusCode and the body into mStrResponse. Exceptions
    ''' while writing the request body are not caught here and reach the caller's Catch.
    ''' </summary>
    Public Function methodRequest(url As String, reqString As String, Optional ByVal lReqMethod As String = "POST") As String
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.Method = lReqMethod
        request.ContentType = "application/json"
        request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/43.0.2357.134 Safari/537.36"
        request.KeepAlive = True
        ' ContentLength counts bytes, not characters; "é" is one character but two UTF-8 bytes.
        Dim bodyBytes As Byte() = Encoding.UTF8.GetBytes(reqString)
        request.ContentLength = bodyBytes.Length
        Using requestStream = request.GetRequestStream()
            requestStream.Write(bodyBytes, 0, bodyBytes.Length)
        End Using

        ' VERIFY REQUEST
        If IsDBNull(request) Then
            Throw New ArgumentNullException("request")
        End If

        Try
            ' WAIT FOR RESPONSE
            Using response As WebResponse = request.GetResponse
                ' GetResponse throws a WebException for HTTP error statuses, so only answers it
                ' accepts are read in this block.
                mStatusCode = CType(response, HttpWebResponse).StatusCode
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream)
                Try
                    mStrResponse = sr.ReadToEnd
                Catch ex As Exception
                Finally
                    sr.Close()
                End Try
            End Using
        Catch ex As System.Net.WebException When ex.Response Is Nothing
            'No answer at all (a timeout or a lost connection): no status, and nothing left of an earlier answer.
            mStatusCode = 0
            mResError = True
            mStrResponse = ex.Message
        Catch ex As System.Net.WebException
            ' An HTTP error answer still carries a body. It becomes the return value so callers
            ' can log it next to mStatusCode.
            mStatusCode = CType(ex.Response, HttpWebResponse).StatusCode
            mResError = True
            Dim sr As StreamReader = New StreamReader(ex.Response.GetResponseStream)
            Try
                mStrResponse = sr.ReadToEnd
            Catch exx As Exception
            Finally
                sr.Close()
            End Try
        Catch ex As System.Exception
        End Try
        ' After an exception that neither WebException case caught, the text returned here and
        ' mStatusCode are whatever the previous request left.
        Return mStrResponse
    End Function
    Private Sub btnSync_Click(sender As Object, e As EventArgs) Handles btnSync.Click
        ' Manual run, under the same busy guard as TimerAPI_Tick.
        If BackgroundWorker1.IsBusy = False Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Runs on the worker thread: the ESM import first, then the branch import, then the FTP
    ''' exchange for branch codes 000 and U00. The timer disabled here is re-enabled by
    ''' RunWorkerCompleted.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim dr As SqlDataReader
        Dim lBranchCode As String = ""
        Dim lSyncName As String = ""
        TimerAPI.Enabled = False
        ' SyncName in control must match gBranchName, ignoring case, before DownloadOrderNew runs.
        dr = gda.GetRecords("select SyncName from control")
        If dr.HasRows Then
            dr.Read()
            lSyncName = dr.Item("SyncName")
        End If
        dr.Close()
        ' gESMCode must equal the ESMEMBER value in ModuleName. On a mismatch it is cleared, which
        ' skips ESM imports for the rest of the session. When no ESMEMBER row exists, the import
        ' runs without this check.
        If gESMCode <> "" Then
            dr = gda.GetRecords("select mValue from ModuleName where mCaption = 'ESMEMBER'")
            If dr.HasRows Then
                dr.Read()
                If gESMCode <> dr!mValue Then
                    CreateTextFile("Errlog_InvalidESMName.txt", dr!mValue.ToString & " " & gESMCode)
                    gESMCode = ""
                    dr.Close()
                    GoTo Exitesm
                End If
            End If
            dr.Close()
            ESM_DownloadOrder()
        End If
Exitesm:

        ' Also reached after gESMCode was cleared above. With no branch name either, the form
        ' closes.
        If gBranchName = "" And gESMCode = "" Then
            btnClose_Click(Nothing, Nothing)
            Exit Sub
        Else
            If gBranchName <> "" Then
                If lSyncName.ToUpper = gBranchName.ToUpper Then
                    DownloadOrderNew()
                Else
                    CreateTextFile("Errlog_InvalidSyncName.txt", lSyncName & " " & gBranchName)
                End If
                dr = gda.GetRecords("select branchcode from control")
                dr.Read()
                If dr.HasRows Then
                    lBranchCode = dr.Item("branchcode")
                End If
                dr.Close()

                ' The FTP exchange runs only for these branch codes and when CheckFTP_Detail
                ' returns True. Incoming order files come first, then outgoing transfer files.
                ' BTUploadStart.txt and BTUploadFinish.txt are written into ErrLog around the
                ' upload.
                If lBranchCode = "000" Or lBranchCode = "U00" Then
                    If CheckFTP_Detail() Then
                        Call DownloadOrderFromFTP()

                        Call CreateTextFile("BTUploadStart.txt", "")
                        Call CreateBTToUpload()
                        Call UploadBTToFTP()
                        Call CreateTextFile("BTUploadFinish.txt", "")
                    End If
                End If

            End If

            If db.State = ConnectionState.Open Then
                db.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' WriteAllText replaces the file, so each log name keeps only its latest message. The ErrLog
    ''' folder is created on first use, and empty text is used for marker files.
    ''' </summary>
    Private Sub CreateTextFile(ByVal lFileName As String, ByVal lErrMessage As String)
        If Not System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\ErrLog") Then
            System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\ErrLog")
        End If
        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\ErrLog\" & lFileName, lErrMessage)
    End Sub
    ''' <summary>
    ''' Writes one file per outgoing branch transfer. A BT voucher qualifies when its synctag equals
    ''' the Srl of billtrackmst's 'DO' row and its Lrno is null or does not start with '#'.
    ''' ExportBranchTrfNote_Combine then sets Lrno to '##', which takes the voucher out of this
    ''' selection.
    ''' </summary>
    Private Sub CreateBTToUpload()
        Dim mFilename As String, lBTPath As String
        Dim dr1 As SqlDataReader
        TimerAPI.Interval = mInterval
        Try
            If Not CheckForInternetConnection() Then
                Call CreateTextFile("Errlog_CreateBTToUpload1.txt", "No Internet Connectivity")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Stays 0 when billtrackmst has no 'DO' row.
        Dim lTransno As Integer
        dr = gda.GetRecords("select Srl from billtrackmst where AlterCode = 'DO'")
        If dr.HasRows Then
            dr.Read()
            lTransno = dr.Item("Srl")
        End If
        dr.Close()

        mStrsql = "select s1.acno,s1.Vno,s1.Vtyp,s1.vdt,a.wrtype from salepurchase1 s1 inner join acm a on (a.code=s1.acno and a.slcd = s1.slcd) where (left(s1.Lrno,1) <> '#' or s1.Lrno is null) and  s1.trntype = 'BT' and s1.synctag=" & lTransno & " order by s1.vdt,s1.vtyp,s1.vno"
        dr1 = gda.GetRecords(mStrsql)
        If dr1.HasRows Then
            Do While dr1.Read
                [Switch](True, "Uploading Files Please wait...", True)
                ' The name is BT_000_, the wrtype, then account and voucher number padded to nine
                ' digits. For example, wrtype A01, acno 42 and vno 1573 give
                ' BT_000_A01_000000042_000001573.txt.
                mFilename = "BT_000_" & dr1.Item("wrtype") & "_" & Format(dr1.Item("acno"), "000000000") & "_" & Format(dr1.Item("vno"), "000000000") & ".txt"
                lBTPath = Application.StartupPath & "\DataTransfers\BT\" & mFilename
                If Not System.IO.Directory.Exists(Application.StartupPath & "\DataTransfers\BT") Then
                    System.IO.Directory.CreateDirectory(Application.StartupPath & "\DataTransfers\BT")
                End If
                ExportBranchTrfNote_Combine(dr1.Item("acno"), dr1.Item("vtyp"), dr1.Item("vdt"), dr1.Item("vno"), lBTPath)
            Loop
        End If
        dr1.Close()
    End Sub
    
    ''' <summary>
    ''' Exports one voucher, proceeding only when lAcno is a 'GL' account in acm. It rebuilds the
    ''' scratch table from tempsp2's layout plus Trfitemc, fills it through PickBillDetails and
    ''' writes it to lPath. It then drops the table and marks the voucher's Lrno as '##'.
    ''' </summary>
    Public Sub ExportBranchTrfNote_Combine(ByVal lAcno As Long, ByVal lVtype As String, ByVal lVdt As Date, ByVal lVno As Long, ByVal lPath As String)
        Dim dr As SqlDataReader
        On Error GoTo Error1
        lPath = Trim(lPath)
        mStrsql = "Select name,code,serieslock,wrtype,ftpfolder,InvExport,email From Acm Where Slcd='GL' and Code=" & lAcno
        dr = gda.GetRecords(mStrsql)
        If Not dr.HasRows Then
            dr.Close()
            Exit Sub
        Else
            dr.Close()
        End If
        ' The first drop removes a table left by an earlier run. Any error it raises goes to
        ' Error1.
        Call gda.InsertUpdateDeleteRecord("drop table " & mTableName)
        ' tempsp2 rows with sysip '##' and vtype '##' are copied along with the layout.
        ' PickBillDetails inserts its rows with the same '##' sysip.
        Call gda.InsertUpdateDeleteRecord("Select * into " & mTableName & " from tempsp2 where sysip = '##' and vtype = '##'")
        Call gda.InsertUpdateDeleteRecord("alter table " & mTableName & " add Trfitemc int")
        Call PickBillDetails(lVtype, lVdt, lVno)
        Call ExportTrfNoteFile(lPath, mTableName, "TEMP")
        Call gda.InsertUpdateDeleteRecord("drop table " & mTableName)
        Call gda.InsertUpdateDeleteRecord("update salepurchase1 set LrNo = '##' where vtyp = '" & lVtype & "' and vdt = '" & Format(lVdt, DateFormat) & "' and vno = " & lVno & " and acno = " & lAcno)
        Exit Sub
Error1:
        ' Numbers 53, 5 and -2147217865 resume at the statement after the failing one. -2147467259
        ' shows a message and leaves. Any other number is shown and the sub ends.
        Select Case Err.Number
            Case 53
                Resume Next
            Case -2147217865, 5
                Resume Next
            Case -2147467259
                MsgBox("Transfer File Not Found", MsgBoxStyle.Critical)
                Exit Sub
            Case Else
                MsgBox(Err.Number & " " & Err.Description)
        End Select
    End Sub
    ''' <summary>
    ''' Writes the rows of mTableName as text: a START line, a line of column names, one line per
    ''' row with each value preceded by " | ", and an END line. Quotes in values become backticks.
    ''' For columns sysip and srlno with one row ('##', 1), the middle lines are " | sysip | srlno"
    ''' and " | ## | 1". An empty table leaves an empty file.
    ''' </summary>
    Public Sub ExportTrfNoteFile(ByVal mPath As String, ByVal mTableName As String, ByVal mDesc As String)
        On Error GoTo Err1
        If File.Exists(mPath) Then
            ' The old file is deleted first because the writer opens in append mode.
            File.Delete(mPath)
        End If
        Dim sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(mPath, True)
        Dim mStr As String, i As Integer
        Dim dt As DataTable, mRow As Integer, mCol As Integer
        mStrsql = "Select * from " & mTableName
        dt = gda.GetDataTable(mStrsql)
        If dt.Rows.Count > 0 Then
            mStr = "START " & UCase(mDesc)
            sw.WriteLine(mStr)
            mStr = ""
            For i = 0 To dt.Columns.Count - 1
                mStr = mStr & " | " & dt.Columns(i).ColumnName
            Next
            sw.WriteLine(mStr)
            mStr = ""
            For mRow = 0 To dt.Rows.Count - 1
                mStr = ""
                For mCol = 0 To dt.Columns.Count - 1
                    mStr = mStr & " | " & dt.Rows(mRow).Item(mCol)
                Next
                mStr = Replace(mStr, "'", "`")
                sw.WriteLine(mStr)
            Next
            mStr = "END " & UCase(mDesc)
            sw.WriteLine(mStr)
        End If
        dt.Dispose()
        sw.Close()
        sw = Nothing
        Exit Sub
Err1:
        ' 53, 3078 and -2147217865 resume at the next statement. Any other number is shown and the
        ' sub ends.
        Select Case Err.Number
            Case 53
                Resume Next
            Case 3078, -2147217865
                Resume Next
            Case Else : MsgBox(Err.Number & vbNewLine & Err.Description)
        End Select
    End Sub
    ''' <summary>
    ''' Copies one voucher's lines into mTableName. The header query reads account and tax settings
    ''' within the voucher's financial year. Each salepurchase2 line, joined to item and fifo,
    ''' becomes one row with sysip '##', vtype 'BT' and serial numbers from 1. No value is assigned
    ''' to the function, so it returns False.
    ''' </summary>
    Private Function PickBillDetails(ByVal lVtype As String, ByVal lVdt As Date, ByVal lVno As Double) As Boolean
        Dim j As Integer, lslstax As Double
        Dim ldymStr As String
        Dim lCodeCent As Long, lLocalCent As String, lCentTaxP As Long, lScmDec As String, lDisonExcise As String, lDisontsr As String, lStatus As String, lCustName As String, lSchemeType As String
        Dim ldys As Integer
        Dim lfdt As String, lTdt As String
        Dim dr1 As SqlClient.SqlDataReader
        On Error GoTo Error1
        ' With FinancialYear returning N, the window runs from 1 April of N to 31 March of N+1. In
        ' "31-Mar-" & ldys + 1, the + binds tighter than &, so the year is added before joining.
        ldys = FinancialYear(lVdt)
        lfdt = Format(CDate("01-Apr-" & ldys), DateFormat)
        lTdt = Format(CDate("31-Mar-" & ldys + 1), DateFormat)
        ldymStr = "N"
        mStrsql = "select acm.disonexcise,acm.disonTsr,acm.status,salepurchase1.slcd,salepurchase1.AdnlScPer,salepurchase1.type,wost,salepurchase1.vno,case when acno=-1 or salepurchase1.status='P' then salepurchase1.narr1 else  acm.name end as custname,case when acno=-1 or salepurchase1.status='P' then salepurchase1.narr2 else address end,case when acno=-1 or salepurchase1.status='P' then salepurchase1.narr3 else address1 end,Salepurchase1.TaxRetInv,  case when acno<>-1 then acm.altercode else 'CS' end as Custaltercode,Salepurchase1.disP,Salepurchase1.Disamt,  Salepurchase1.Amt,salepurchase1.status,salepurchase1.acno,drcode,draltercode,drname,ouid,uid,mtime,vdt,amtrecd,  salepurchase1.sman,salepurchase1.area,salepurchase1.route,salepurchase1.mday,salepurchase1.localcent,salepurchase1.Codecent,CCNumber,ToTax,ToTaxAmt,PNL1,PNL2,PNLDT,salepurchase1.PNLCAT, salepurchase1.CentTaxP,Duedate,salepurchase1.sbtype,personalmsg,Salepurchase1.scmDec,schemetype,Ordnoreq,salewost,salepurchase1.amt01,amt02,amt03,taxamt,rndamt,salepurchase1.CreditCardNo,InvLessAmt,InvAddAmt,Dis1,Dis2,Dis3,Dis4,Dis5,acm.status as mStatus,salepurchase1.Ward,  Vat4,Vat4Amt,Vat12,Vat12Amt,Vatfree,VatFreeAmt,Vat10,Vat10Amt,Vat20,Vat20Amt,salepurchase1.inclusive as BillInclusive,salepurchase1.ordno from salepurchase1 left join acm on (acm.code = salepurchase1.acno) and (acm.slcd= salepurchase1.slcd) where  vtyp='" & lVtype & "' and salepurchase1.vno = " & lVno & "  and vdt >= '" & lfdt & "' and vdt<= '" & lTdt & "'"

        dr1 = gda.GetRecords(mStrsql)
        If dr1.HasRows Then
            dr1.Read()
            With dr1
                ' Null header fields take defaults: LocalCent "L", CodeCent and CentTaxP 0,
                ' Disonexcise, Disontsr and Status "N", and the names and scheme fields "".
                lLocalCent = IIf(IsDBNull(!LocalCent), "L", !LocalCent)
                lCodeCent = IIf(IsDBNull(!CodeCent), 0, !CodeCent)
                lCentTaxP = IIf(IsDBNull(!centtaxp), 0, !centtaxp)
                lScmDec = IIf(IsDBNull(!ScmDec), "", !ScmDec)
                lDisonExcise = IIf(IsDBNull(!Disonexcise), "N", !Disonexcise)
                lDisontsr = IIf(IsDBNull(!Disontsr), "N", !Disontsr)
                lStatus = IIf(IsDBNull(!Status), "N", !Status)
                lCustName = IIf(IsDBNull(!CustName), "", !CustName)
                lSchemeType = IIf(IsDBNull(!schemetype), "", !schemetype)
            End With
        End If
        dr1.Close()
        ' Lines match on voucher number, date and type, with fifo joined through psrlno, and are
        ' read in srlno order.
        mStrsql = "select sp2.*,it.compname,it.location,it.barcode,it.name,it.Pic as pack,it.clqty,fifo.srate, fifo.wsrate,fifo.splrate,fifo.mrp as FifoMrp,fifo.scm1 as SScm1,fifo.scm2 as Sscm2,it.expiry as Itexp,It.Add_sc,It.SconMrp,It.itCase,It.Box, it.Inclusive from salepurchase2 sp2,item it,fifo  where sp2.itemc = it.code  and sp2.vno = " & lVno & " and  sp2.vdt = '" & Format(lVdt, DateFormat) & "' and sp2.vtype='" & lVtype & "' and sp2.psrlno=fifo.psrlno order by srlno"
        dr1 = gda.GetRecords(mStrsql)
        j = 1
        If dr1.HasRows Then
            Do While dr1.Read
                lslstax = 0
                ' Tax 4 maps to 5.5 and tax 12.5 to 14.5 in the AdnlVat column. Every other tax
                ' value gives 0.
                Select Case dr1.Item("Tax")
                    Case 4
                        lslstax = "5.5"
                    Case 12.5
                        lslstax = "14.5"

                End Select
                ' qty and fqty are divided by Unit, so qty 24 with Unit 12 is stored as 2; oldqty
                ' and oldfqty keep the raw values. netamt is qty × FtRate − disamt − Hsamt −
                ' LessAmt, e.g. 10 × 12.5 − 5 − 0 − 2 = 118.00. ntamt is qty × NtRate. taxamt is 0
                ' when LocalCent is "C", and an empty barcode becomes "---".
                mStrsql = "Insert into " & mTableName & " " &
                            "(sysip,srlno,nsrno,barcode,itname,pack,duedate,vtype,vdt,vno,psrlno,expiry,pbillno,qty,fqty,unit,excise,tsr,psc,Scamt,sc,Ntrate,wsrate,srate,slcd,acno,batch,pstype,tax,taxamt,dis,disamt,netamt,ntamt,scm1,scm2,hsamt,DisonExcise,disontsr,schemetype,clqty," &
                            "fulltaxrate,fulltaxamt,mode,halfp,inout,mstexp,purtrf,splrate,mrp,sscm1,sscm2,Gdn,FqtyRemarks,LessAmt,ScmDec,lrno,compnm,location,refvtype,refvdt,refvno,chlnSrlno,chlnqty,chlnfqty,oldqty,oldfqty,Panel,SconMrp," &
                            "localcent,codecent,centtaxp,ItCase,ItBox,TransNo,itemc,porderno,AdnlVat,Addamt,scmper,scmperamt,vatonsrate,inc) " &
                            " values ('##'," &
                            j & "," & j & ",'" & IIf(dr1.Item("barcode") = "", "---", dr1.Item("barcode")) & "','" & dr1.Item("Name") & "','" & dr1.Item("pack") & "','" & Format(lVdt, DateFormat) & "','BT','" & Format(lVdt, DateFormat) & "'," & lVno & "," & dr1.Item("Psrlno") & ",'" & dr1.Item("Expiry") & "','" & dr1.Item("Vno") & "', " &
                            dr1.Item("qty") / dr1.Item("Unit") & "," & dr1.Item("fqty") / dr1.Item("Unit") & "," & " " & dr1.Item("Unit") & "," & dr1.Item("Excise") & "," & dr1.Item("tsr") & "," & dr1.Item("Psc") & "," & dr1.Item("scamt") & "," & dr1.Item("sc") & "," & dr1.Item("NtRate") & "," & dr1.Item("WsRate") & "," &
                            dr1.Item("SRate") & ",'SL',0,'" & dr1.Item("Batch1") & "'," & dr1.Item("Pstype") & "," & dr1.Item("Tax") & "," & IIf(lLocalCent = "C", 0, dr1.Item("taxamt")) & "," & dr1.Item("dis") & "," & dr1.Item("disamt") & "," &
                            Format(dr1.Item("qty") * dr1.Item("FtRate") - dr1.Item("disamt") - dr1.Item("Hsamt") - dr1.Item("LessAmt"), "#0.00") & "," & Format(dr1.Item("qty") * dr1.Item("NtRate"), "#0.00") & "," &
                            dr1.Item("scm1") & "," & dr1.Item("scm2") & "," & dr1.Item("Hsamt") & "," & " '" & lDisonExcise & "','" & lDisontsr & "','" & lSchemeType & "'," & dr1.Item("CLQty") & "," & dr1.Item("FtRate") & "," &
                            Format(dr1.Item("qty") * dr1.Item("FtRate"), "#0.00") & ",'A'," & dr1.Item("HalfP") & ",'I','" & dr1.Item("itexp") & "','" & ldymStr & "'," & IIf(IsDBNull(dr1.Item("SplRate")), 0, dr1.Item("SplRate")) & "," &
                            dr1.Item("FifoMrp") & "," & IIf(IsDBNull(dr1.Item("Sscm1")), 0, dr1.Item("Sscm1")) & "," & IIf(IsDBNull(dr1.Item("sscm2")), 0, dr1.Item("sscm2")) & ",'" & dr1.Item("Gdn") & "','" & dr1.Item("FqtyRemarks") & "'," & dr1.Item("LessAmt") & ",'" & lScmDec &
                            "',' ','" & dr1.Item("compname") & "','" & dr1.Item("Location") & "','','" & Format(lVdt, DateFormat) & "',0 ," & " " & IIf(IsDBNull(dr1.Item("chlnSrlno")), 0, dr1.Item("chlnSrlno")) & ",0,0," & dr1.Item("qty") & "," & dr1.Item("fqty") & ",'" & dr1.Item("add_sc") & "'," & IIf(IsDBNull(dr1.Item("SconMrp")), 0, dr1.Item("SconMrp")) & ",'" & lLocalCent & "'," & lCodeCent & "," & lCentTaxP & "," &
                            IIf(IsDBNull(dr1.Item("ItCase")), 0, dr1.Item("ItCase")) & "," & dr1.Item("box") & ",1," & dr1.Item("Itemc") & "," & IIf(IsDBNull(dr1.Item("pOrderNo")), 0, dr1.Item("pOrderNo")) & "," & lslstax & ",0," & dr1.Item("ScmPer") & "," & dr1.Item("scmperamt") & ",'" & dr1.Item("vatonsrate") & "','" & dr1.Item("Inclusive") & "')"

                Call gda.InsertUpdateDeleteRecord(mStrsql)

                ' Unless the status begins with "#SCMP", scheme columns are zeroed on staged rows
                ' with no free quantity. The update runs after each insert, so earlier rows are
                ' covered again.
                If Strings.Left(lStatus, 5) <> "#SCMP" Then
                    Call gda.InsertUpdateDeleteRecord("update " & mTableName & " set scm1 = 0,scm2 = 0,sscm1 = 0,sscm2 = 0 where fqty = 0 and sysip = '##'")
                End If
                j = j + 1
            Loop
        End If
        dr1.Close()
        Exit Function
Error1:
        ' 94 resumes at the next statement. Any other number is shown and the function ends.
        Select Case Err.Number
            Case 94
                Resume Next
            Case Else : MsgBox(Err.Number & " " & Err.Description)
        End Select

    End Function
    ''' <summary>
    ''' Lists the FTP folder; for each name not starting with ".", it downloads the file, imports
    ''' it, and removes it on the server and locally only if the local copy still exists.
    ''' DownloadFile and FillSuppRENREROOrderTxt delete the local copy on failure, so a failed file
    ''' stays on the server. An exception from the listing ends the run, after which
    ''' RunWorkerCompleted still re-enables the timer.
    ''' </summary>
    Private Sub DownloadOrderFromFTP()
        Dim mFilename As String
        TimerAPI.Interval = mInterval

        Try
            If Not CheckForInternetConnection() Then
                Call CreateTextFile("Errlog_DownloadOrderFromFTP1.txt", "No Internet Connectivity")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        '**FTP PART BEGIN HERE
        Dim mrequest As FtpWebRequest = DirectCast(WebRequest.Create(gFtpurl & gFtpFolderPath), FtpWebRequest)
        mrequest.Credentials = New NetworkCredential(gFtpusername, gFtppassword)
        mrequest.Method = WebRequestMethods.Ftp.ListDirectory
        Dim response As FtpWebResponse = DirectCast(mrequest.GetResponse, FtpWebResponse)
        Dim mdirectoryRaw As Stream = response.GetResponseStream
        Dim mreader As New StreamReader(mdirectoryRaw)

        While mreader.EndOfStream = False
            mFilename = mreader.ReadLine()
            If mFilename.Substring(0, 1) <> "." Then
                [Switch](True, "Downloading Files Please wait...", True)
                Call DownloadFile(mFilename)
                Call ImportOrdersFromTextFile(mFilename)
                ' The local file's presence is the success signal. A file that
                ' ImportOrdersFromTextFile skipped as already imported still exists, so it is
                ' cleared from the server as well.
                If System.IO.File.Exists(gFtplocalFolderPath & mFilename) Then
                    Call DeleteFile(gFtpurl & gFtpFolderPath, mFilename)
                    System.IO.File.Delete(gFtplocalFolderPath & mFilename)
                End If
            End If
        End While
        mreader.Close()
        response.Close()
        [Switch](True)
        '**FTP PART ENDED HERE.
    End Sub
    ''' <summary>
    ''' Takes the next maxordno up front, even when the file turns out to be a duplicate. Characters
    ''' 4–6 of the name select the acm row by wrtype, and the text from character 15 without ".txt"
    ''' is the order number. "ORDA01_0000000890.txt" gives wrtype A01 and order 890. Without a
    ''' matching acm row, lAcno and lSman stay 0.
    ''' </summary>
    Private Sub ImportOrdersFromTextFile(ByVal CurrFilename As String)
        Dim dr As SqlClient.SqlDataReader, dr1 As SqlClient.SqlDataReader, lAcno As Long, lSman As Long
        Dim lMaxOrdNo As Integer = 0
        lMaxOrdNo = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control")
        gda.InsertUpdateDeleteRecord("update control set maxordno=" & lMaxOrdNo)
        dr1 = gda.GetRecords("select code,sman from acm where wrtype='" & Replace(Mid(CurrFilename, 4, 3), "'", "''") & "'")
        If dr1.HasRows Then
            dr1.Read()
            lAcno = dr1.Item("code")
            lSman = dr1.Item("sman")
        End If
        dr1.Close()
        ' The file counts as already imported when porder holds a 'GL' line for that account and
        ' order number whose tag is not 'D'.
        dr = gda.GetRecords("select ordno from porder with (nolock) where slcd = 'GL' and (tag <> 'D' or tag is null) and  porderno = " & CType(Replace(Mid(CurrFilename, 15), ".txt", ""), Integer) & " and acno=" & lAcno)
        If Not dr.HasRows Then
            Call ImportOrder(lAcno, CurrFilename, lMaxOrdNo, lSman)
        End If
        dr.Close()
    End Sub
    ''' <summary>
    ''' Passes the file on only when its local copy exists; there is none after DownloadFile removed
    ''' a partial download.
    ''' </summary>
    Private Sub ImportOrder(ByVal lAcno As Long, ByVal lFilename As String, ByVal lMaxOrdno As Long, ByVal lSman As Long)
        On Error GoTo Error1
        Dim mFilePath As String = gFtplocalFolderPath & lFilename
        If IO.File.Exists(mFilePath) Then
            Call FillSuppRENREROOrderTxt(lAcno, mFilePath, lFilename, lMaxOrdno, lSman)
        End If
        Exit Sub
Error1:
        Select Case Err.Number
            Case -2147217865
                Resume Next
            Case Else : MsgBox(Err.Number & " " & Err.Description)
        End Select
    End Sub

    ''' <summary>
    ''' Reads pipe-delimited lines into porder under one transaction, then adds one PorderCount
    ''' header. Each line needs seven fields, each followed by "|": item name, supplier, serial
    ''' number (stored as porderno), order date, item code, quantity and rate.
    ''' "Soap|0|15|d|3021|12|4.5|", with d a date, inserts porderno 15, itemc 3021, qty 12 and rate
    ''' 4.5.
    ''' </summary>
    Private Sub FillSuppRENREROOrderTxt(ByVal lAcno As Long, ByVal mFilePath As String, ByVal mDesc As String, ByVal lMaxOrdno As Long, ByVal lSman As Long)
        Dim objReader As IO.StreamReader, m As Integer, n As Integer, mSrlno As Integer
        Dim mOdt As String, mQty, mRate As Double, mItemc As Long
        Dim mStr, t As String
        Dim mItname As String, mSupplier As Long
        On Error GoTo Error1
        Dim LastBillDate As Date, dr1 As SqlClient.SqlDataReader, lTrn As SqlClient.SqlTransaction
        ' The day after the day-end date becomes the header's DayEndDate.
        dr1 = gda.GetRecords("select DATEADD(day,1,Dayenddate) as dt from info")
        If dr1.HasRows Then
            dr1.Read()
            LastBillDate = dr1.Item("dt")
        End If
        dr1.Close()
        objReader = My.Computer.FileSystem.OpenTextFileReader(mFilePath)
        lTrn = db.BeginTransaction
        While objReader.EndOfStream = False
            mStr = objReader.ReadLine
            ' Blank lines are skipped. Quotes become backticks before splitting, so no field can
            ' close the SQL string literals it is placed in.
            If mStr = "" Then Continue While
            mStr = Replace(mStr, "'", "`")
            n = 1
            ' Each field runs from n up to the next "|", and n then moves past it. A line missing
            ' the trailing "|" gives m = 0, and Mid then fails on the negative length, which goes
            ' to Error1.
            m = InStr(n, mStr, "|", CompareMethod.Text)
            t = Trim(Mid(mStr, n, m - n))
            mItname = Trim(t)
            n = m + 1
            m = InStr(n, mStr, "|", CompareMethod.Text)
            t = Trim(Mid(mStr, n, m - n))
            mSupplier = Format(Val(t), "#0.00")
            n = m + 1
            m = InStr(n, mStr, "|", CompareMethod.Text)
            t = Trim(Mid(mStr, n, m - n))
            mSrlno = Val(t)
            n = m + 1
            m = InStr(n, mStr, "|", CompareMethod.Text)
            t = Trim(Mid(mStr, n, m - n))
            mOdt = Format(CDate(t), DateFormat)
            n = m + 1
            m = InStr(n, mStr, "|", CompareMethod.Text)
            t = Trim(Mid(mStr, n, m - n))
            mItemc = Val(t)
            n = m + 1
            m = InStr(n, mStr, "|", CompareMethod.Text)
            t = Trim(Mid(mStr, n, m - n))
            mQty = Val(t)
            n = m + 1
            m = InStr(n, mStr, "|", CompareMethod.Text)
            t = Trim(Mid(mStr, n, m - n))
            mRate = Val(t)
            ' Every line of one file shares ordno lMaxOrdno and gets today's date as odt, the
            ' file's date as orderdt, tag 'N' and uid 'FTP'.
            mStr = "insert into porder(acno,slcd,itemc,porderno,orderdt,ordno,odt,qty,rate,Tag,uid) " & _
                      " values(" & lAcno & ",'GL'," & mItemc & "," & mSrlno & ", '" & Format(CDate(mOdt), DateFormat) & "'," & _
                              lMaxOrdno & ",'" & Format(Now, DateFormat) & "', " & mQty & "," & mRate & ",'N','FTP')"
            gda.InsertUpdateDeleteRecord(mStr, lTrn)
        End While
        ' Commit comes only after the whole file has been read, so a bad line also undoes the
        ' lines before it.
        lTrn.Commit()
        lTrn = Nothing
        objReader.Close()
        objReader = Nothing
        ' The header uses the last line's date and serial number. It is skipped when an FTP header
        ' with this ordno, salesman and date already exists.
        dr1 = gda.GetRecords("select * from Pordercount with (nolock) where Ordno=" & lMaxOrdno & " and Ordtype='FTP' and Tag='N' and Sman=" & lSman & " and Odt='" & Format(CDate(mOdt), DateFormat) & "'")
        If Not dr1.HasRows Then
            mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate) values(" & lMaxOrdno & ",'" & Format(CDate(mOdt), DateFormat) & "'," & lAcno & "," & lSman & ",'N','FTP','" & Format(Now, "hh:mm tt") & "','" & mSrlno & "','" & Format(LastBillDate, DateFormat) & "','" & Format(Now, DateFormat) & "')"
            Call gda.InsertUpdateDeleteRecord(mStrsql)
        End If
        dr1.Close()
        Exit Sub
Error1:
        Select Case Err.Number
            Case -2147217865
                Resume Next
            Case Else
                'The file's lines leave porder again and its copy here goes, so that the order stays on the FTP server.
                If lTrn IsNot Nothing Then lTrn.Rollback()
                If objReader IsNot Nothing Then objReader.Close()
                File.Delete(mFilePath)
                MsgBox(Err.Number & " " & Err.Description)
        End Select
    End Sub
    ''' <summary>
    ''' Copies one remote file into gFtplocalFolderPath in chunks of 32769 bytes (the bound 32768 is
    ''' inclusive) until Read returns 0.
    ''' </summary>
    Private Sub DownloadFile(ByVal CurrFilename As String)
        Dim buffer As Byte() = New Byte(32768) {}
        Dim fstream As FileStream
        Dim response As FtpWebResponse
        Dim request As FtpWebRequest
        Dim directoryRaw As Stream
        Dim readCount As Integer
        Try
            ' A failed connectivity check skips the download, so no local file appears and the
            ' file stays on the server.
            If Not CheckForInternetConnection() Then
                Call CreateTextFile("Errlog_DownloadOrderFromFTP2.txt", "No Internet Connectivity")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Try
            'Download File by file in mdirectory
            request = DirectCast(WebRequest.Create(gFtpurl & gFtpFolderPath & "/" & CurrFilename), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.DownloadFile
            request.Credentials = New NetworkCredential(gFtpusername, gFtppassword)
            response = DirectCast(request.GetResponse, FtpWebResponse)
            directoryRaw = response.GetResponseStream
            fstream = File.Create(gFtplocalFolderPath & CurrFilename)
            readCount = directoryRaw.Read(buffer, 0, buffer.Length)
            Do While readCount > 0
                fstream.Write(buffer, 0, readCount)
                readCount = directoryRaw.Read(buffer, 0, buffer.Length)
            Loop
            fstream.Close()
            directoryRaw.Close()
            response.Close()
            request.Abort()
        Catch ex As Exception
            'A file that came only in part is not kept for the import.
            If fstream IsNot Nothing Then fstream.Close() : File.Delete(gFtplocalFolderPath & CurrFilename)
            If response IsNot Nothing Then response.Close()
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes one remote file. A reply of ActionNotTakenFileUnavailable counts as already gone;
    ''' any other failure is shown in a message box, which on the worker thread waits for the user.
    ''' </summary>
    Private Sub DeleteFile(ByVal sourcefilepath As String, ByVal lFilename As String)
        Try
            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(sourcefilepath & "/" & lFilename), FtpWebRequest)
            request.Credentials = New NetworkCredential(gFtpusername, gFtppassword)
            request.Method = WebRequestMethods.Ftp.DeleteFile
            Dim response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
            response.Close()
        Catch ex As WebException
            Dim response As FtpWebResponse = ex.Response
            If (response IsNot Nothing AndAlso response.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable) Then
                'Does not exist
            Else
                MsgBox(ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Uploads every file in gFtplocalFolderPathBT to gFtpFolderPathBT under the FTP root. Each
    ''' remote copy is removed first, the local file is read whole and written to the request
    ''' stream, and the local file is deleted afterwards. The loop sits in a single Try, so the
    ''' first failure stops it and the remaining files wait for the next run.
    ''' </summary>
    Private Sub UploadBTToFTP()
        Dim lFiles As String
        Dim lUri As String = gFtpurl & gFtpFolderPathBT
        Dim mfilename() As String
        'Made by the first export; until then there is nothing to upload.
        Directory.CreateDirectory(gFtplocalFolderPathBT)
        ' The file list is taken before the connectivity check. Without internet, nothing is
        ' uploaded and the files stay where they are.
        mfilename = Directory.GetFiles(gFtplocalFolderPathBT)
        TimerAPI.Interval = mInterval

        Try
            If Not CheckForInternetConnection() Then
                Call CreateTextFile("Errlog_UploadBTToFTP1.txt", "No Internet Connectivity")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' Makes sure the remote folder exists; failures of that call are swallowed inside
        ' CreateRootFolder.
        Call CreateRootFolder()
        Try
            For Each lFiles In mfilename
                Dim fi As FileInfo = New FileInfo(lFiles)
                ' A remote file with the same name is removed first; DeleteFile ignores its
                ' absence.
                DeleteFile(lUri, fi.Name)
                Dim request As FtpWebRequest = FtpWebRequest.Create(lUri & "/" & fi.Name)
                request.Credentials = New NetworkCredential(gFtpusername, gFtppassword)
                request.Method = WebRequestMethods.Ftp.UploadFile
                ' Copy the contents of the file to the request stream.
                Dim sourceStream As System.IO.FileStream = File.OpenRead(gFtplocalFolderPathBT & "\" & fi.Name)
                ' The bound is Length − 1, so a 100-byte file gives 100 elements and an empty file
                ' an empty array.
                Dim fileContents(CInt(sourceStream.Length) - 1) As Byte
                sourceStream.Read(fileContents, 0, fileContents.Length)
                sourceStream.Close()
                Dim requestStream As System.IO.Stream = request.GetRequestStream()
                requestStream.Write(fileContents, 0, fileContents.Length)
                requestStream.Close()
                ' Reached only after the request stream was written and closed without an
                ' exception.
                System.IO.File.Delete(gFtplocalFolderPathBT & "\" & fi.Name)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        [Switch](True)
    End Sub
    ''' <summary>
    ''' Creates the transfer folder on the FTP server. Every WebException is ignored, so an existing
    ''' folder or any other FTP refusal does not stop the upload.
    ''' </summary>
    Private Sub CreateRootFolder()
        Try
            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(gFtpurl & gFtpFolderPathBT), FtpWebRequest)
            request.Credentials = New NetworkCredential(gFtpusername, gFtppassword)
            request.KeepAlive = True
            request.UseBinary = True
            request.Method = WebRequestMethods.Ftp.MakeDirectory
            request.GetResponse().Close()
        Catch ex As WebException
            Dim response As FtpWebResponse = ex.Response
            If (response IsNot Nothing AndAlso response.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable) Then
            End If
        End Try
    End Sub


    ''' <summary>
    ''' A progress above 100 is shown as 1. A value of 0 leaves the bar's visibility unchanged.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        If e.ProgressPercentage > 0 Then ProgressBar1.Visible = True
        If e.ProgressPercentage > 100 Then ProgressBar1.Value = 1 Else ProgressBar1.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' The timer comes back on after each run unless ProgramStop set mError. mError is then cleared
    ''' for the next run.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ProgressBar1.Visible = False
        If mError = False Then
            TimerAPI.Enabled = True
        End If
        mError = False
    End Sub
    Private Sub btnSetting_Click(sender As Object, e As EventArgs) Handles btnSetting.Click
        ' The settings dialog opens only while the worker is idle.
        If BackgroundWorker1.IsBusy = False Then
            FrmSync_Detail.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' Applies DownloadOrderNew's staging, count check, transaction and server delete to the ESM
    ''' service, with gESMCode as lSuppName and zzTmpESMOrder as the staging table. It takes no
    ''' OrderImportBy claim. Its Finally drops the staging table on every exit, including the Exit
    ''' Sub paths.
    ''' </summary>
    Private Sub ESM_DownloadOrder()
        Dim dr As SqlDataReader
        Dim i As Integer = 0
        Dim jobj As JObject
        Dim jValue As JValue
        Dim mOrdno As Integer = 0
        Dim mSlcd As String = ""
        Dim mAcno As Long = 0
        Dim mItemc As Long = 0
        Dim mQty As Double = 0
        Dim mFQty As Double = 0
        Dim mMrp As Double = 0
        Dim mSrate As Double = 0
        Dim mSmanid As String = ""
        Dim mPorderno As Integer = 0
        Dim mUId As String = ""
        Dim lOdt As Date
        Dim lOrderDt As Date
        Dim dt As New DataTable, dt1 As New DataTable, dt2 As New DataTable
        Dim k As Integer
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            ' Only logged; the import goes ahead and a failed request shows up through
            ' CheckStatusErr or JObject.Parse.
            If Not CheckForInternetConnection() Then
                Call CreateTextFile("Errlog_ESMOrderDwldStart.txt", "No Internet Connectivity")
            End If
        Catch ex As Exception
            Call CreateTextFile("Errlog_ESMOrder1.txt", ex.Message)
        End Try
        Try
            dr = gda.GetRecords("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
            If dr.HasRows Then
                dr.Read()
                If dr.Item("dt") < "01-Jan-2015" Then
                    lOdt = Format(Now, DateFormat)
                Else
                    lOdt = dr.Item("dt")
                End If
            End If
            dr.Close()
            mJsonStr = "{""lSuppName"":""" & gESMCode & """}"
            mStrResponse = methodRequest(mUrlESMDownloadOrder, mJsonStr, "POST")
            If CheckStatusErr() Then
                Call CreateTextFile("Errlog_ESMOrder2.txt", mStrResponse & " " & mStatusCode)
                Exit Sub
            End If

            'Serialize the string Response into jvalue format to read the data
            jobj = JObject.Parse(mStrResponse)
            Dim jArray As JArray = CType(jobj.GetValue("downloadorderResult"), JArray)
            If mStrResponse IsNot Nothing And jArray.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                Try
                    gda.InsertUpdateDeleteRecord("drop table zzTmpESMOrder")
                Catch ex As Exception

                End Try
                gda.InsertUpdateDeleteRecord("select Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime into zzTmpESMOrder from porder where Ordno = -999")
                gda.InsertUpdateDeleteRecord("alter table zzTmpESMOrder add Sman int not null default 0")
                BackgroundWorker1.ReportProgress(jArray.Count)
                For i = 0 To jArray.Count - 1
                    lOrderDt = Format(CType(jArray(i).SelectToken("OrderDt"), Date), DateFormat)
                    mOrdno = CType(jArray(i).SelectToken("OrderNo"), Integer)
                    mSlcd = CType(jArray(i).SelectToken("Slcd"), String)
                    mAcno = CType(jArray(i).SelectToken("Acno"), Long)
                    mItemc = CType(jArray(i).SelectToken("Itemc"), Long)
                    mQty = CType(jArray(i).SelectToken("Qty"), Double)
                    mFQty = CType(jArray(i).SelectToken("FQty"), Double)
                    mMrp = CType(jArray(i).SelectToken("Mrp"), Double)
                    mSrate = CType(jArray(i).SelectToken("Srate"), Double)
                    mSmanid = CType(jArray(i).SelectToken("SmanId"), String)
                    ' Used as sent. Unlike DownloadOrderNew, no "Laptop" default replaces a
                    ' missing or empty UId.
                    mUId = CType(jArray(i).SelectToken("UId"), String)
                    mStrsql = "select ordno from porder with (nolock) " &
                        "where uid='" & Replace(mUId, "'", "''") & "' and Porderno=" & mOrdno & " " &
                        "and itemc=" & mItemc & " and acno=" & mAcno & " and odt='" & lOrderDt & "' " &
                        "union " &
                        "select ordno from porderupd with (nolock) " &
                        "where uid='" & Replace(mUId, "'", "''") & "' and Porderno=" & mOrdno & " " &
                        "and itemc=" & mItemc & " and acno=" & mAcno & " and odt='" & lOrderDt & "'"
                    dr = gda.GetRecords(mStrsql)
                    If Not dr.HasRows Then
                        mStrsql = "Insert into zzTmpESMOrder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Sman) " &
                                  "values( " & mPorderno & "," & mOrdno & ",'" & lOrderDt & "','" & Replace(mSlcd, "'", "''") & "'," & mAcno & "," & mItemc & "," & mQty & "," & mFQty & "," & mMrp & "," & mSrate &
                            ",'" & Replace(mUId, "'", "''") & "','N','" & lOrderDt & "','" & Format(Now, "hh:mm tt") & "'," & CLng(mSmanid) & ")"
                        Call gda.InsertUpdateDeleteRecord(mStrsql)
                    End If
                    dr.Close()
                Next

                Dim lAcno As Integer = 0, lCount As Long = 0
                dr = gda.GetRecords("select distinct acno from zzTmpESMOrder")
                If dr.HasRows Then
                    Do While dr.Read
                        lAcno = dr!acno
                        lCount = gda.GetRecordsCount("select Count(*) from acm with (nolock) where slcd = 'CL' and code=" & lAcno)
                        If lCount = 0 Then
                            Call gda.InsertUpdateDeleteRecord("delete from zzTmpESMOrder where acno=" & lAcno)
                        End If
                    Loop
                End If
                dr.Close()
                Try
                    'Get count of porderno acno & sman
                    dt = gda.GetDataTable("select Porderno,Sman,acno from zzTmpESMOrder group by Porderno,Sman,acno")
                    If dt.Rows.Count > 0 Then
                        For i = 0 To dt.Rows.Count - 1
                            BackgroundWorker1.ReportProgress((100 / jArray.Count) * i)
                            mJsonStr = "{""lSuppName"":""" & gESMCode & """,""lOrdno"": """ & dt.Rows(i).Item("Porderno").ToString & """,""lSman"": """ & dt.Rows(i).Item("sman").ToString & """,""lAcno"": """ & dt.Rows(i).Item("acno").ToString & """}"
                            mStrResponse = methodRequest(mUrlESMOrderCount, mJsonStr, "POST")
                            jobj = JObject.Parse(mStrResponse)
                            jValue = CType(jobj.GetValue("getordercountResult"), JValue)
                            If CheckStatusErr() Then
                                Call CreateTextFile("Errlog_ESMOrderCount.txt", mStrResponse & " " & mStatusCode)
                                Exit Sub
                            End If
                            dt1 = gda.GetDataTable("select * from zzTmpESMOrder where Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and acno=" & dt.Rows(i).Item("acno").ToString & " and Sman=" & dt.Rows(i).Item("sman").ToString)
                            If dt1.Rows.Count > 0 Then
                                ' As in DownloadOrderNew, a count mismatch unstages the group and
                                ' leaves the order on the server.
                                If dt1.Rows.Count = Val(jValue.ToString) Then
                                    Call gda.InsertUpdateDeleteRecord("update z set z.itemc = isnull(i.code,-1) from zzTmpESMOrder z left join item i on z.itemc = i.code where z.Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and z.acno=" & dt.Rows(i).Item("acno").ToString & " and z.Sman=" & dt.Rows(i).Item("sman").ToString)
                                    Call gda.InsertUpdateDeleteRecord("delete from zzTmpESMOrder where Itemc = -1")
                                    dt2 = gda.GetDataTable("select * from zzTmpESMOrder  where Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and acno=" & dt.Rows(i).Item("acno").ToString & " and Sman=" & dt.Rows(i).Item("sman").ToString)

                                    Try
                                        lSqlTrn = db.BeginTransaction
                                        mPorderno = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", lSqlTrn)
                                        Call gda.InsertUpdateDeleteRecord("update control set maxordno=" & mPorderno, lSqlTrn)
                                        For k = 0 To dt2.Rows.Count - 1
                                            mStrsql = "Insert into Porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime) " &
                                                  "values( " & mPorderno & "," & dt2.Rows(k).Item("Porderno").ToString & ",'" & dt2.Rows(k).Item("odt") & "','" & Replace(dt2.Rows(k).Item("slcd").ToString, "'", "''") & "'," & dt2.Rows(k).Item("acno") & "," & dt2.Rows(k).Item("itemc") & "," & dt2.Rows(k).Item("qty") & "," & dt2.Rows(k).Item("fqty") & "," & dt2.Rows(k).Item("mrp") & "," & dt2.Rows(k).Item("rate") &
                                                  ",'" & Replace(dt2.Rows(k).Item("uid").ToString, "'", "''") & "','N','" & dt2.Rows(k).Item("Orderdt") & "','" & Format(Now, "hh:mm tt") & "')"
                                            Call gda.InsertUpdateDeleteRecord(mStrsql, lSqlTrn)

                                        Next
                                        mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate) " &
                                                "values(" & mPorderno & ",'" & dt2.Rows(0).Item("odt") & "'," & dt2.Rows(0).Item("acno") & "," & dt2.Rows(0).Item("sman") & ",'N','" & Replace(dt2.Rows(0).Item("uid").ToString, "'", "''") &
                                                "','" & Format(Now, "hh:mm tt") & "','" & dt2.Rows(0).Item("Porderno") & "','" & Format(lOdt, DateFormat) & "','" & Format(Now, DateFormat) & "')"
                                        Call gda.InsertUpdateDeleteRecord(mStrsql, lSqlTrn)
                                        dt1 = Nothing
                                        dt2 = Nothing
                                        lSqlTrn.Commit()
                                        lSqlTrn = Nothing
                                    Catch ex As Exception
                                        ' IsDBNull is False for any transaction object, so every
                                        ' failure rolls back and unstages the group, which keeps
                                        ' it on the server.
                                        If Not IsDBNull(lSqlTrn) Then
                                            Call CreateTextFile("Errlog_ESMOrderTransaction.txt", ex.Message)
                                            If lSqlTrn IsNot Nothing Then lSqlTrn.Rollback()
                                            lSqlTrn = Nothing
                                            mStrsql = "delete from zzTmpESMOrder where Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and acno=" & dt.Rows(i).Item("acno").ToString & " and Sman=" & dt.Rows(i).Item("sman").ToString
                                            Call gda.InsertUpdateDeleteRecord(mStrsql)
                                        End If
                                    End Try
                                Else
                                    mStrsql = "delete from zzTmpESMOrder where Porderno=" & dt.Rows(i).Item("Porderno").ToString & " and acno=" & dt.Rows(i).Item("acno").ToString & " and Sman=" & dt.Rows(i).Item("sman").ToString
                                    Call gda.InsertUpdateDeleteRecord(mStrsql)
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Call CreateTextFile("Errlog_ESMOrder2.txt", ex.Message)
                    'Only the orders that reached porder are deleted from the server below; the rest stay there.
                    Call gda.InsertUpdateDeleteRecord("delete from zzTmpESMOrder where not exists (select ordno from porder p where p.uid = zzTmpESMOrder.uid and p.Porderno = zzTmpESMOrder.Porderno and p.itemc = zzTmpESMOrder.itemc and p.acno = zzTmpESMOrder.acno and p.odt = zzTmpESMOrder.odt)")
                End Try


                'DELETING ORDERS FROM SERVER
                dr = gda.GetRecords("select Porderno,Sman,acno from zzTmpESMOrder group by Porderno,Sman,acno")
                If dr.HasRows Then
                    Do While dr.Read
                        mJsonStr = "{""lSuppName"":""" & gESMCode & """,""lOrdno"": """ & dr!Porderno.ToString & """,""lSman"": """ & dr!sman.ToString & """,""lAcno"": """ & dr!acno.ToString & """}"
                        mStrResponse = methodRequest(mUrlESMDeleteOrder, mJsonStr, "POST")
                        If CheckStatusErr() Then
                            Call CreateTextFile("Errlog_ESMOrderDelete.txt", mStrResponse & " " & mStatusCode)
                        End If
                    Loop
                End If
                dr.Close()


            End If
        Catch ex As Exception
            Call CreateTextFile("Errlog_ESMOrderEnd.txt", ex.Message & " " & mStatusCode)
        Finally
            Try
                ' Runs after every path through the Try. A failed drop is ignored.
                gda.InsertUpdateDeleteRecord("drop table zzTmpESMOrder")
            Catch ex As Exception
            End Try
        End Try
    End Sub

End Class
