Imports System.IO

Public Class FtpTests
    'Head office (branch code 000) with the branch B01 as a GL account, its items, and an order file from
    'that branch on the FTP server: wrtype at characters 4 to 6, the order number from character 15; its
    'lines: name|supplier|order number|date|item|quantity|rate|, the last one followed by a blank line.
    Private Const OrderFile As String = "ORDB01_261214_5.txt"
    ''' <summary>
    ''' The expected note name carries head office 000, branch B01, account 301 and voucher 55, with
    ''' the account and voucher zero-padded to nine digits.
    ''' </summary>
    Private ReadOnly BTFile As String = Path.Combine(FtpRoot, "BT", "BT_000_B01_000000301_000000055.txt")

    ''' <summary>
    ''' Resets the database, then sets the branch code and maxordno 41, so the next imported order
    ''' gets Ordno 42. The flags add the branch's order file and a BT sale that is not yet marked
    ''' with LrNo '##'.
    ''' </summary>
    Private Sub PrepareHeadOffice(branchCode As String, withOrderFile As Boolean, withSale As Boolean)
        PrepareDatabase()
        gda.InsertUpdateDeleteRecord("update control set branchcode = '" & branchCode & "', maxordno = 41")
        gda.InsertUpdateDeleteRecord("insert into acm (code, slcd, name, wrtype, sman) values (301, 'GL', 'Branch One', 'B01', 2)")
        gda.InsertUpdateDeleteRecord("insert into item (code, name) values (5001, 'Item A'), (5002, 'Item B')")
        If withOrderFile Then
            File.WriteAllText(Path.Combine(FtpRoot, "Orders", OrderFile),
                "Item A|0|5|2026-12-14|5001|4|4.5|" & vbCrLf & "Item B|0|5|2026-12-14|5002|2|3|" & vbCrLf & vbCrLf)
        End If
        If withSale Then
            ' The sale's synctag 7 points at this billtrackmst row.
            gda.InsertUpdateDeleteRecord("insert into billtrackmst (Srl, AlterCode) values (7, 'DO')")
            gda.InsertUpdateDeleteRecord("insert into salepurchase1 (acno, slcd, Vno, Vtyp, vdt, trntype, synctag) values (301, 'GL', 55, 'BT', '2026-12-10', 'BT', 7)")
            ' Each sale line's psrlno (900, 901) joins to the fifo row inserted next.
            gda.InsertUpdateDeleteRecord("insert into salepurchase2 (vno, vdt, vtype, srlno, itemc, psrlno, qty, Unit, FtRate, NtRate) values " &
                "(55, '2026-12-10', 'BT', 1, 5001, 900, 10, 1, 4.5, 4), (55, '2026-12-10', 'BT', 2, 5002, 901, 6, 1, 3, 3)")
            gda.InsertUpdateDeleteRecord("insert into fifo (psrlno, srate, mrp) values (900, 4.5, 6), (901, 3, 4)")
        End If
    End Sub

    <Fact>
    Public Sub OrderFileLandsInPorderAndLeavesTheFtpServer()
        PrepareHeadOffice("000", True, False)
        If Directory.Exists(Application.StartupPath & "\DataTransfers") Then Directory.Delete(Application.StartupPath & "\DataTransfers", True)
        SyncOnce()
        Assert.True(File.Exists(Path.Combine(ErrLogPath, "BTUploadFinish.txt")))
        ' The name "ORDB01_261214_5.txt" gives wrtype B01 at characters 4 to 6, which picks
        ' account 301, and "5" at character 15, which becomes PorderNo 5. Both file lines share
        ' Ordno 42, which is maxordno 41 + 1.
        Assert.Equal(2, Rows("select * from porder where Ordno = 42 and PorderNo = 5 and Acno = 301 and Slcd = 'GL' and Uid = 'FTP'"))
        Assert.Equal(1, Rows("select * from porder where Itemc = 5001 and Qty = 4 and rate = 4.5 and FQty = 0"))
        ' SMan 2 comes from the acm row of account 301.
        Assert.Equal(1, Rows("select * from PorderCount where OrdNo = 42 and Acno = 301 and SMan = 2 and Ordtype = 'FTP' and CustOrdNo = '5'"))
        ' The order file must be removed from the FTP server and must not be left as a copy in the
        ' startup folder.
        Assert.False(File.Exists(Path.Combine(FtpRoot, "Orders", OrderFile)))
        Assert.False(File.Exists(Path.Combine(Application.StartupPath, OrderFile)))
    End Sub

    <Fact>
    Public Sub BranchTransferSaleIsUploadedOnceAsANote()
        PrepareHeadOffice("000", False, True)
        SyncOnce()
        ' Expected note layout: a START TEMP header, then one line per sale line from index 2 in
        ' srlno order, then END TEMP at index 4.
        Dim lines As String() = File.ReadAllLines(BTFile)
        Assert.Equal("START TEMP", lines(0))
        Assert.Equal("END TEMP", lines(4))
        Assert.StartsWith(" | ## | 1 | 1 | --- | Item A |", lines(2))
        Assert.StartsWith(" | ## | 2 | 2 | --- | Item B |", lines(3))
        ' After upload the sale is marked with LrNo '##'.
        Assert.Equal(1, Rows("select * from salepurchase1 where Vno = 55 and LrNo = '##'"))
        File.Delete(BTFile)
        ' A second sync must not recreate the note, because the sale is already marked.
        SyncOnce()
        Assert.False(File.Exists(BTFile))
    End Sub

    <Fact>
    Public Sub BranchesAndKnownOrderNumbersAreLeftAlone()
        ' With branch code 001 nothing is imported or uploaded, and the order file stays on the
        ' server.
        PrepareHeadOffice("001", True, True)
        SyncOnce()
        Assert.True(File.Exists(Path.Combine(FtpRoot, "Orders", OrderFile)))
        Assert.False(File.Exists(BTFile))
        Assert.Equal(0, Rows("select * from porder"))
        Assert.Equal(0, Rows("select * from salepurchase1 where LrNo = '##'"))

        ' Back at head office, the sale is pre-marked and porder already holds PorderNo 5 for
        ' account 301. The sync then adds no rows and no PorderCount, yet it still removes the
        ' order file.
        gda.InsertUpdateDeleteRecord("update control set branchcode = '000'")
        gda.InsertUpdateDeleteRecord("update salepurchase1 set LrNo = '##'")
        gda.InsertUpdateDeleteRecord("insert into porder (Ordno, PorderNo, odt, Slcd, Acno, Itemc, Uid) values (1, 5, '2026-12-14', 'GL', 301, 5001, 'FTP')")
        SyncOnce()
        Assert.Equal(1, Rows("select * from porder"))
        Assert.Equal(0, Rows("select * from PorderCount"))
        Assert.False(File.Exists(Path.Combine(FtpRoot, "Orders", OrderFile)))
    End Sub
End Class
