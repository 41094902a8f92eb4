Imports pRoMiSe_ManageData_Class.ExportDataMySQL

''' <summary>
''' Job 16: sale transactions of a date range (or not yet sent) exported to HQ through the work
''' tables of CreateSaleTransactionTemp.
''' </summary>
Public Class Job16Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    Private Const ComID As Integer = 916

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        GlobalVariable.LoginComputerID = ComID
        GlobalVariable.AutoExportDataToHQIncludeSaleData = True
    End Sub

    Private Shared Function D(ByVal days As Integer) As String
        Return Now.Date.AddDays(days).ToString("yyyy-MM-dd")
    End Function

    ' Shop 1 (computers 11, 12) has sales 2 and 1 days ago and one 20 days ago; shop 2 one sale.
    Private Sub Seed()
        For Each t As String In {"OrderTransaction", "PayDetail", "OrderDetail", "Session", "SessionEndDayDetail", "ComputerAccess",
                                 "OrderTransactionFront", "DepositTransaction", "TransferDataLogForAutoExportToHQ"}
            db.Exec("DELETE FROM " & t)
        Next
        db.Exec("INSERT INTO ComputerAccess(ComputerID, ProductLevelID) VALUES (11,1),(12,1),(21,2)")
        db.Exec("INSERT INTO OrderTransaction(TransactionID, ComputerID, ShopID, CloseComputerID, SaleDate, UpdateDate, TransactionStatusID, AlreadyExportToHQ) VALUES " &
                "(1,11,1,11,'" & D(-2) & "','" & D(-2) & " 10:00',2,1),(2,12,1,12,'" & D(-1) & "','" & D(-1) & " 10:00',2,0)," &
                "(3,11,1,11,'" & D(-20) & "','" & D(-20) & " 10:00',2,0),(4,21,2,21,'" & D(-1) & "','" & D(-1) & " 10:00',2,0)")
        db.Exec("INSERT INTO PayDetail(TransactionID, ComputerID, PayTypeID, Amount) VALUES (1,11,1,100),(2,12,1,50),(3,11,1,10),(4,21,1,5)")
        db.Exec("INSERT INTO OrderDetail(TransactionID, ComputerID, OrderDetailID) VALUES (1,11,1),(1,11,2),(2,12,1),(3,11,1),(4,21,1)")
        db.Exec("INSERT INTO Session(ComputerID, SessionID, ProductLevelID, SessionUpdateDate) VALUES " &
                "(11,1,1,'" & D(-1) & " 09:00'),(12,1,1,'" & D(-30) & "'),(21,1,2,'" & D(-1) & "')")
        db.Exec("INSERT INTO SessionEndDayDetail(ProductLevelID, SessionDate, IsEndDay) VALUES (1,'" & D(-2) & "',1),(1,'" & D(-20) & "',1),(2,'" & D(-1) & "',1)")
        db.Exec("INSERT INTO OrderTransactionFront(TransactionID, ComputerID, ShopID) VALUES (7,11,1),(8,12,1),(9,21,2)")
    End Sub

    Private Function Ids(ByVal dt As DataTable) As String
        Dim l As New List(Of String)
        For Each r As DataRow In dt.Rows
            l.Add(CStr(r("TransactionID")))
        Next
        l.Sort()
        Return String.Join(",", l)
    End Function

    Private Function Export(ByVal fromDate As String, ByVal toDate As String, ByVal shop As Integer, ByVal comID As Integer,
                            ByVal mode As ManageDataTypeMode, ByVal flagMode As Boolean, ByVal dtAll As DataTable) As DataSet
        CreateSaleTransactionTemp(db.DBUtil, db.Conn, fromDate, toDate, shop, 99, comID, mode, flagMode, dtAll)
        Dim ds As DataSet = ExportTransactionAndPaymentSet(db.DBUtil, db.Conn, New DataSet, fromDate, toDate, shop, 99, comID, dtAll, If(mode = ManageDataTypeMode.AutoExportToHQ, -99, 12), mode)
        ds = ExportOrderDetailSet(db.DBUtil, db.Conn, dtAll, ds)
        ds = ExportTransactionFrontDataSet(db.DBUtil, db.Conn, ds, shop, 99, dtAll, mode)
        DropSaleTransactionTemp(db.DBUtil, db.Conn)
        Return ds
    End Function

    <Fact>
    Public Sub DateRangeExportsTheShopsSalesWithPaymentsDetailsSessionsAndEndDay()
        Seed()
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        Dim ds As DataSet = Export("'" & D(-3) & "'", "'" & D(0) & "'", 1, 0, ManageDataTypeMode.NormalMode, False, dtAll)

        Assert.Equal("1,2", Ids(ds.Tables("OrderTransaction")))
        Assert.Equal("1,2", Ids(ds.Tables("PayDetail")))
        Assert.Equal(3, ds.Tables("OrderDetail").Rows.Count)
        Assert.Equal(1, ds.Tables("Session").Rows.Count)
        Assert.Equal(11, CInt(ds.Tables("Session").Rows(0)("ComputerID")))
        Assert.Equal(1, ds.Tables("SessionEndDayDetail").Rows.Count)
        Assert.Equal(CDate(D(-2)), CDate(ds.Tables("SessionEndDayDetail").Rows(0)("SessionDate")))
        Assert.Equal("7,8", Ids(ds.Tables("OrderTransactionFront")))
        Assert.True(ds.Tables.Contains("DepositTransaction_New"))
        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name LIKE 'Export%" & ComID & "'")))
    End Sub

    <Fact>
    Public Sub SingleTerminalAbsentOptionalTablesAndAShopWithoutSales()
        Seed()
        db.Exec("INSERT INTO DepositTransaction(TransactionID, ComputerID, ShopID, CloseComputerID, DepositDate, UpdateDate) VALUES (5,12,1,12,'" & D(-1) & "','" & D(-1) & "')")
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        For Each r As DataRow In dtAll.Select("Name IN ('DepositOrderDetail', 'Delivery_DispatcherTaskLink')")
            dtAll.Rows.Remove(r)
        Next
        ' Only computer 12 closed transaction 2; without DepositOrderDetail the deposit joins the sales.
        Dim ds As DataSet = Export("'" & D(-3) & "'", "'" & D(0) & "'", 1, 12, ManageDataTypeMode.NormalMode, False, dtAll)
        Assert.Equal("2", Ids(ds.Tables("OrderTransaction")))
        Assert.Equal("5", Ids(ds.Tables("DepositTransaction")))
        Assert.False(ds.Tables.Contains("DepositTransaction_New"))
        Assert.False(ds.Tables.Contains("Delivery_DispatcherTaskLink"))
        Assert.False(ds.Tables.Contains("SessionEndDayDetail"))
        Assert.Equal(12, CInt(ds.Tables("SessionTerminalEndDayDetail").Rows(0)("FromComputerID")))

        ' Shop 3 has nothing: the tables come back empty.
        ds = Export("'" & D(-3) & "'", "'" & D(0) & "'", 3, 0, ManageDataTypeMode.NormalMode, False, ListAllTableName(db.DBUtil, db.Conn))
        Assert.Equal(0, ds.Tables("OrderTransaction").Rows.Count)
        Assert.Equal(0, ds.Tables("PayDetail").Rows.Count)
        Assert.Equal(0, ds.Tables("OrderTransactionFront").Rows.Count)
    End Sub

    <Fact>
    Public Sub AutoExportTakesUnsentSalesAndResendsEveryDayClosedWithAnUnsentSale()
        Seed()
        ' Last auto export was acknowledged today, so only days with unsent sales count.
        db.Exec("INSERT INTO TransferDataLogForAutoExportToHQ(FromShopID, DestinationShopID, DataType, ExportDateTime, ImportDateTime) VALUES (1,99,-99,'" & D(0) & "','" & D(0) & "')")
        db.Exec("INSERT INTO OrderTransaction(TransactionID, ComputerID, ShopID, CloseComputerID, SaleDate, TransactionStatusID, AlreadyExportToHQ) VALUES (6,12,1,12,'" & D(-2) & "',2,0)")
        db.Exec("UPDATE OrderTransaction SET AlreadyExportToHQ = 1 WHERE TransactionID = 3")
        ' Day -2 is closed and has unsent 6, so sent 1 goes again; closed day -20 is fully sent;
        ' unsent 2 is on an open day.
        Dim ds As DataSet = Export("", "", 1, 0, ManageDataTypeMode.AutoExportToHQ, False, ListAllTableName(db.DBUtil, db.Conn))
        Assert.Equal("1,2,6", Ids(ds.Tables("OrderTransaction")))
        Assert.Equal(3L, CLng(db.Scalar("SELECT TransactionID FROM OrderTransaction WHERE ShopID = 1 AND AlreadyExportToHQ = 1")))
        Assert.Equal(1, ds.Tables("SessionEndDayDetail").Rows.Count)
    End Sub
End Class
