''' <summary>
''' Tests that orders from the online service and the ESM feed are imported into porder and
''' PorderCount. Each test resets the database through PrepareCustomerAndItems and places order JSON
''' with PutOrders, whose first argument is the online feed and second is the ESM feed. It then runs
''' SyncOnce and checks the porder rows and the orders that HeldOrders still reports. Imported
''' orders disappear from the held list, and skipped ones stay.
''' </summary>
Public Class ImportTests
    ''' <summary>
    ''' Only 101 is a CL customer; 202 is a GL account. maxordno 41 makes the first imported order
    ''' number 42.
    ''' </summary>
    Private Sub PrepareCustomerAndItems()
        PrepareDatabase()
        gda.InsertUpdateDeleteRecord("insert into acm (code, slcd, name) values (101, 'CL', 'Customer'), (202, 'GL', 'Branch')")
        gda.InsertUpdateDeleteRecord("insert into item (code, name) values (5001, 'Item A'), (5002, 'Item B')")
        gda.InsertUpdateDeleteRecord("update control set maxordno = 41")
    End Sub

    <Fact>
    Public Sub OnlineOrderLandsInPorderAndLeavesTheService()
        PrepareCustomerAndItems()
        PutOrders(OrderLine(7, 101, 5001) & "," & OrderLine(7, 101, 5002), "")
        SyncOnce()
        ' The two lines of service order 7 are grouped under one Ordno, 42.
        Assert.Equal(2, Rows("select * from porder where Ordno = 42 and PorderNo = 7 and Acno = 101 and Uid = 'u1'"))
        Assert.Equal(1, Rows("select * from PorderCount where OrdNo = 42 and CustOrdNo = '7' and SMan = 4"))
        ' GetRecordsCount returns the selected value here, not a row count, so 42 shows that
        ' maxordno advanced.
        Assert.Equal(42, gda.GetRecordsCount("select maxordno from control"))
        Assert.DoesNotContain("OrderNo", HeldOrders())
    End Sub

    <Fact>
    Public Sub EsmOrderLandsInPorderAndLeavesTheService()
        PrepareCustomerAndItems()
        PutOrders("", OrderLine(9, 101, 5002, "esm"))
        SyncOnce()
        Assert.Equal(1, Rows("select * from porder where Ordno = 42 and PorderNo = 9 and Itemc = 5002 and Uid = 'esm'"))
        Assert.Equal(1, Rows("select * from PorderCount where OrdNo = 42 and CustOrdNo = '9'"))
        Assert.DoesNotContain("OrderNo", HeldOrders())
    End Sub

    <Fact>
    Public Sub NonCustomersMissingItemsShortOrdersAndKnownLinesAreLeftOut()
        PrepareCustomerAndItems()
        ' porder already holds order 13 with item 5001 and order 15 with item 5002.
        gda.InsertUpdateDeleteRecord("insert into porder (Ordno, PorderNo, odt, Acno, Itemc, Uid) values (1, 13, '2026-12-14', 101, 5001, 'u1'), (1, 15, '2026-12-14', 101, 5002, 'u1')")
        ' Order 11 is for non-customer 202. Order 12 mixes known item 5001 with missing item 9999.
        ' Order 13 repeats one known line, and order 15's only line is already known.
        PutOrders(OrderLine(11, 202, 5001) & "," & OrderLine(12, 101, 5001) & "," & OrderLine(12, 101, 9999) & "," &
                  OrderLine(13, 101, 5001) & "," & OrderLine(13, 101, 5002) & "," & OrderLine(15, 101, 5002), "")
        SyncOnce()
        Assert.Equal(1, Rows("select * from porder where Ordno = 42"))
        Assert.Equal(1, Rows("select * from porder where Ordno = 42 and PorderNo = 12 and Itemc = 5001"))
        ' Three rows in total: the two pre-existing ones plus order 12's line for item 5001. The
        ' line with missing item 9999 is dropped.
        Assert.Equal(3, Rows("select * from porder"))
        ' Only the imported order 12 leaves the service; 11, 13 and 15 remain held.
        Assert.DoesNotContain("""OrderNo"":12", HeldOrders())
        For Each kept As String In {"""OrderNo"":11", """OrderNo"":13", """OrderNo"":15"}
            Assert.Contains(kept, HeldOrders())
        Next
    End Sub

    <Fact>
    Public Sub OrderImportByOSkipsTheOnlineImport()
        PrepareCustomerAndItems()
        ' With OrderImportBy 'O' nothing is imported, and the order stays on the service.
        gda.InsertUpdateDeleteRecord("update control set OrderImportBy = 'O'")
        PutOrders(OrderLine(7, 101, 5001), "")
        SyncOnce()
        Assert.Equal(0, Rows("select * from porder"))
        Assert.Contains("""OrderNo"": 7", HeldOrders())
    End Sub

    <Fact>
    Public Sub SyncNameAndEsmCodeOtherThanTheDatabaseOnesAreLogged()
        PrepareCustomerAndItems()
        gda.InsertUpdateDeleteRecord("update control set SyncName = 'OTHER'")
        gda.InsertUpdateDeleteRecord("insert into ModuleName (mCaption, mValue) values ('ESMEMBER', 'ESM99')")
        PutOrders(OrderLine(7, 101, 5001), OrderLine(9, 101, 5001))
        SyncOnce()
        ' Each log holds the database's value followed by the one in the feed. With either
        ' mismatch, no order is imported.
        Assert.Equal("OTHER BRANCH1", IO.File.ReadAllText(IO.Path.Combine(ErrLogPath, "Errlog_InvalidSyncName.txt")))
        Assert.Equal("ESM99 ESM01", IO.File.ReadAllText(IO.Path.Combine(ErrLogPath, "Errlog_InvalidESMName.txt")))
        Assert.Equal(0, Rows("select * from porder"))
    End Sub
End Class
