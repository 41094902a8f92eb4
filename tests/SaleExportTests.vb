Imports pRoMiSe_ManageData_Class.ExportDataMySQL

' Sales of a date range (or not yet sent) exported to HQ through CreateSaleTransactionTemp.
Public Class SaleExportTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        ' The last assertion of the first test looks for leftover tables named Export...916, which
        ' matches this login computer ID.
        GlobalVariable.LoginComputerID = 916
    End Sub

    ' Shop 1 (computers 11, 12) sold 2 and 1 days ago and 20 days ago; shop 2 sold once.
    Private Sub SeedShops()
        db.Seed("ComputerAccess", "ComputerID, ProductLevelID", "(11,1),(12,1),(21,2)")
        ' Sale 1 (day -2) is already sent, 2 (day -1) and 3 (day -20) are unsent, and 4 belongs to
        ' shop 2.
        db.Seed("OrderTransaction", "TransactionID, ComputerID, ShopID, CloseComputerID, SaleDate, UpdateDate, AlreadyExportToHQ",
                "(1,11,1,11," & D(-2) & "," & D(-2) & ",1),(2,12,1,12," & D(-1) & "," & D(-1) & ",0),(3,11,1,11," & D(-20) & "," & D(-20) & ",0),(4,21,2,21," & D(-1) & "," & D(-1) & ",0)")
        db.Seed("PayDetail", "TransactionID, ComputerID", "(1,11),(2,12),(3,11),(4,21)")
        db.Seed("OrderDetail", "TransactionID, ComputerID, OrderDetailID", "(1,11,1),(1,11,2),(2,12,1),(3,11,1),(4,21,1)")
        db.Seed("QuestionDefineDetail", "TransactionID, ComputerID", "(1,11),(3,11)")
        ' Computer 12's session is 30 days old, which lies outside the -3..0 range used below.
        db.Seed("Session", "ComputerID, SessionID, SessionUpdateDate", "(11,1," & D(-1) & "),(12,1," & D(-30) & "),(21,1," & D(-1) & ")")
        db.Seed("SessionEndDayDetail", "ProductLevelID, SessionDate, IsEndDay", "(1," & D(-2) & ",1),(1," & D(-20) & ",1),(2," & D(-1) & ",1)")
        db.Seed("OrderTransactionFront", "TransactionID, ComputerID, ShopID", "(7,11,1),(8,12,1),(9,21,2)")
        db.Seed("DepositTransaction", "TransactionID, ComputerID, ShopID, CloseComputerID, DepositDate, UpdateDate", "(5,12,1,12," & D(-1) & "," & D(-1) & ")")
        db.Seed("TransferDataLogForAutoExportToHQ", "", "")
    End Sub

    Private Shared Function Ids(ByVal ds As DataSet, ByVal table As String, Optional ByVal col As String = "TransactionID") As String
        ' Values are sorted as strings, which matches numeric order only while every ID is a
        ' single digit.
        Return String.Join(",", From r As DataRow In ds.Tables(table).Rows Let v = CStr(r(col)) Order By v Select v)
    End Function

    ' The calls of the data type 12 / -99 export, in the order the transfer makes them.
    Private Function Export(ByVal fromDate As String, ByVal toDate As String, ByVal shop As Integer, ByVal comID As Integer,
                            ByVal mode As ManageDataTypeMode, ByVal dtAll As DataTable) As DataSet
        ' The work tables are built first, read by each export in turn, and dropped at the end.
        ' Data type -99 is passed in auto-export mode and 12 otherwise, and comID 0 means no
        ' single closing computer is chosen.
        CreateSaleTransactionTemp(db.DBUtil, db.Conn, fromDate, toDate, shop, 99, comID, mode, False, dtAll)
        Dim ds As DataSet = ExportTransactionAndPaymentSet(db.DBUtil, db.Conn, New DataSet, fromDate, toDate, shop, 99, comID, dtAll, If(mode = ManageDataTypeMode.AutoExportToHQ, -99, 12), mode)
        ds = ExportOrderDetailSet(db.DBUtil, db.Conn, dtAll, ds)
        ds = ExportSaleAndVoidDocumentSet(db.DBUtil, db.Conn, ds, fromDate, toDate, shop, 99, mode)
        ds = ExportQuestionDefineDetailDataSet(db.DBUtil, db.Conn, ds)
        ds = ExportTransactionFrontDataSet(db.DBUtil, db.Conn, ds, shop, 99, dtAll, mode)
        DropSaleTransactionTemp(db.DBUtil, db.Conn)
        Return ds
    End Function

    <Fact>
    Public Sub DateRangeExportsTheShopsSalesWithPaymentsDetailsSessionsAndEndDay()
        SeedShops()
        Dim ds As DataSet = Export(D(-3), D(0), 1, 0, ManageDataTypeMode.NormalMode, ListAllTableName(db.DBUtil, db.Conn))
        ' Sales 1 and 2 of shop 1 fall in the range whether or not they were sent. Sale 3 is out
        ' of range and sale 4 is shop 2's.
        Assert.Equal("1,2", Ids(ds, "OrderTransaction"))
        Assert.Equal("1,2", Ids(ds, "PayDetail"))
        ' Sale 1 has two detail lines, so its ID appears twice.
        Assert.Equal("1,1,2", Ids(ds, "OrderDetail"))
        Assert.Equal("1", Ids(ds, "QuestionDefineDetail"))
        Assert.Equal("11", Ids(ds, "Session", "ComputerID"))            ' the shop's computers, in range
        Assert.Equal(Now.Date.AddDays(-2).ToString("MMdd"), String.Join(",", From r As DataRow In ds.Tables("SessionEndDayDetail").Rows Select CDate(r("SessionDate")).ToString("MMdd")))
        Assert.Equal("7,8", Ids(ds, "OrderTransactionFront"))
        ' When DepositOrderDetail is on the table list, deposit 5 goes out as
        ' DepositTransaction_New.
        Assert.Equal("5", Ids(ds, "DepositTransaction_New"))
        Assert.Equal(0L, db.Scalar("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name LIKE 'Export%916'"))
    End Sub

    <Fact>
    Public Sub SingleTerminalAbsentOptionalTablesAndAShopWithoutSales()
        SeedShops()
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        ' The rows are removed from the table list, not from the schema. The export decides from
        ' the list which optional tables it can use.
        For Each r As DataRow In dtAll.Select("Name IN ('DepositOrderDetail', 'Delivery_DispatcherTaskLink')")
            dtAll.Rows.Remove(r)
        Next
        ' Computer 12 closed sale 2 and deposit 5; without DepositOrderDetail the deposit goes with the sales.
        Dim ds As DataSet = Export(D(-3), D(0), 1, 12, ManageDataTypeMode.NormalMode, dtAll)
        ' Limiting to computer 12 keeps only sale 2, which it closed.
        Assert.Equal("2", Ids(ds, "OrderTransaction"))
        Assert.Equal("5", Ids(ds, "DepositTransaction"))
        For Each t As String In {"DepositTransaction_New", "Delivery_DispatcherTaskLink", "SessionEndDayDetail"}
            Assert.False(ds.Tables.Contains(t), t)
        Next
        ' For a single terminal, the end-day data comes as SessionTerminalEndDayDetail keyed by
        ' FromComputerID, in place of SessionEndDayDetail.
        Assert.Equal("12", Ids(ds, "SessionTerminalEndDayDetail", "FromComputerID"))

        ds = Export(D(-3), D(0), 3, 0, ManageDataTypeMode.NormalMode, ListAllTableName(db.DBUtil, db.Conn))   ' shop 3 sold nothing
        ' A shop with no sales still gets the tables, each with zero rows.
        Assert.Equal("0,0,0", String.Join(",", From t In {"OrderTransaction", "PayDetail", "OrderTransactionFront"} Select ds.Tables(t).Rows.Count))
    End Sub

    <Fact>
    Public Sub SinceTheLastTransferTakesOnlyTheShopsDepositsAndRedeems()
        SeedShops()
        db.Exec("INSERT INTO DepositTransaction(TransactionID, ComputerID, ShopID, UpdateDate) VALUES (6,21,2," & D(-1) & ")")
        db.Seed("RedeemPointOrderTransaction", "TransactionID, ComputerID, ShopID, UpdateDate", "(1,11,1," & D(-1) & "),(2,21,2," & D(-1) & ")")
        Dim ds As DataSet = Export("", "", 1, 0, ManageDataTypeMode.NormalMode, ListAllTableName(db.DBUtil, db.Conn))
        ' With no dates, only shop 1's rows are taken: deposit 5 and redeem 1. Shop 2's deposit 6
        ' and redeem 2 are left out.
        Assert.Equal("5|1", Ids(ds, "DepositTransaction_New") & "|" & Ids(ds, "RedeemPointOrderTransaction"))
    End Sub

    <Fact>
    Public Sub AutoExportTakesUnsentSalesAndResendsEveryDayClosedWithAnUnsentSale()
        SeedShops()
        ' The last auto export was acknowledged today, so only closed days with an unsent sale are sent again.
        db.Seed("TransferDataLogForAutoExportToHQ", "FromShopID, DestinationShopID, DataType, ExportDateTime, ImportDateTime", "(1,99,-99," & D(0) & "," & D(0) & ")")
        db.Exec("INSERT INTO OrderTransaction(TransactionID, ComputerID, ShopID, CloseComputerID, SaleDate, AlreadyExportToHQ) VALUES (6,12,1,12," & D(-2) & ",0)")
        ' Day -20 now holds only sent sales, so nothing from it should go again.
        db.Exec("UPDATE OrderTransaction SET AlreadyExportToHQ = 1 WHERE TransactionID = 3")
        ' Closed day -2 has unsent 6, so sent 1 goes again; closed day -20 is all sent; 2 is unsent on an open day.
        Dim ds As DataSet = Export("", "", 1, 0, ManageDataTypeMode.AutoExportToHQ, ListAllTableName(db.DBUtil, db.Conn))
        ' Sale 1 is already sent but shares closed day -2 with unsent sale 6, so it goes again.
        ' Sale 2 is unsent on a day that is not closed, and sale 3's day is fully sent.
        Assert.Equal("1,2,6", Ids(ds, "OrderTransaction"))
        Assert.Equal(3, db.Scalar("SELECT TransactionID FROM OrderTransaction WHERE ShopID = 1 AND AlreadyExportToHQ = 1"))
        ' Only closed day -2 is resent, so there is a single end-day row.
        Assert.Equal(1, ds.Tables("SessionEndDayDetail").Rows.Count)
    End Sub
End Class
