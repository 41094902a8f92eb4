Imports pRoMiSe_ManageData_Class.ExportDataMySQL

''' <summary>
''' Job 20: daily sale and payment summaries built from the exported sale days; at HQ the received
''' days replaced or recalculated, and the list of what HQ already holds.
''' </summary>
Public Class Job20Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    Private Const Cols As String = "(TransactionID, ComputerID, ShopID, SaleDate, TransactionStatusID, ReceiptSalePrice, ReceiptDiscount, ServiceCharge, ServiceChargeVAT, " &
                                   "TransactionExcludeVAT, OtherIncome, OtherIncomeVAT, TransactionVAT, TransactionVATAble, AlreadyExportToHQ)"

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        GlobalVariable.LoginComputerID = 920
    End Sub

    Private Shared Function D(ByVal days As Integer) As String
        Return Now.Date.AddDays(days).ToString("yyyy-MM-dd")
    End Function

    Private Sub Clear(ParamArray tables() As String)
        For Each t As String In tables
            db.Exec("DELETE FROM " & t)
        Next
    End Sub

    Private Function Rows(ByVal sql As String) As String
        Return CStr(db.Scalar("SELECT IFNULL(GROUP_CONCAT(x ORDER BY x SEPARATOR ' | '), '') FROM (" & sql & ") q"))
    End Function

    Private Function Summaries(ByVal mode As ManageDataTypeMode, ByVal dtAll As DataTable) As DataSet
        CreateSaleTransactionTemp(db.DBUtil, db.Conn, "'" & D(-3) & "'", "'" & D(0) & "'", 1, 99, 0, ManageDataTypeMode.NormalMode, False, dtAll)
        Dim ds As DataSet = ExportSummarySaleByDateAndPayment(db.DBUtil, db.Conn, New DataSet, mode, "'2024-06-01 08:00:00'", dtAll)
        DropSaleTransactionTemp(db.DBUtil, db.Conn)
        Return ds
    End Function

    <Fact>
    Public Sub ExportSumsEveryCompletedSaleOfTheExportedDaysAndMarksThoseDays()
        Clear("OrderTransaction", "PayDetail")
        db.Exec("INSERT INTO OrderTransaction" & Cols & " VALUES " &
                "(1,11,1,'" & D(-2) & "',2,107,10,5,0.35,0,0,0,7,100,0),(5,12,1,'" & D(-2) & "',2,50,0,0,0,0,0,0,0,0,0)," &
                "(6,12,1,'" & D(-2) & "',9,1000,0,0,0,0,0,0,0,0,0),(2,11,1,'" & D(-1) & "',2,20,0,0,0,0,0,0,0,0,0)," &
                "(3,11,1,'" & D(-20) & "',2,40,0,0,0,0,0,0,0,0,0),(4,21,2,'" & D(-1) & "',2,80,0,0,0,0,0,0,0,0,0)")
        db.Exec("UPDATE OrderTransaction SET CloseComputerID = ComputerID")
        db.Exec("INSERT INTO PayDetail(TransactionID, ComputerID, PayTypeID, Amount) VALUES (1,11,1,100),(1,11,2,17),(5,12,1,50),(6,12,1,1000),(2,11,1,20)")
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        Dim ds As DataSet = Summaries(ManageDataTypeMode.NormalMode, dtAll)

        Dim sale As DataTable = ds.Tables("SummarySaleByDate")
        Assert.Equal(2, sale.Rows.Count)
        Assert.Equal(CDate(D(-2)), CDate(sale.Rows(0)("SaleDate")))
        Assert.Equal(161.65D, CDec(sale.Rows(0)("TotalPrice")))
        Assert.Equal(151.65D, CDec(sale.Rows(0)("SalePrice")))
        Assert.Equal(7D, CDec(sale.Rows(0)("TransactionVAT")))
        Assert.Equal(#6/1/2024 8:00:00 AM#, CDate(sale.Rows(0)("UpdateDate")))
        Assert.Equal(20D, CDec(sale.Rows(1)("SalePrice")))
        Assert.Equal("1:1:150,1:2:17,1:1:20",
                     String.Join(",", From r As DataRow In ds.Tables("SummaryPaymentByDate").Rows Select r("ProductLevelID") & ":" & r("PayTypeID") & ":" & CInt(r("Amount"))))
        ' Every sale of the exported days is marked as sent, whatever its status; others are not.
        Assert.Equal("1 | 2 | 5 | 6", Rows("SELECT TransactionID AS x FROM OrderTransaction WHERE AlreadyExportToHQ = 1"))
        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name LIKE 'Export%920'")))

        ' The automatic export leaves the marks to the acknowledgement.
        db.Exec("UPDATE OrderTransaction SET AlreadyExportToHQ = 0")
        Summaries(ManageDataTypeMode.AutoExportToHQ, dtAll)
        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM OrderTransaction WHERE AlreadyExportToHQ = 1")))
    End Sub

    <Fact>
    Public Sub AlreadyAtHqListsTheBranchDaysAndSalesSinceTheLastAcknowledgedAutoExport()
        Clear("OrderTransaction", "SessionEndDayDetail", "TransferDataLogForAutoExportToHQ")
        db.Exec("INSERT INTO SessionEndDayDetail(ProductLevelID, SessionDate, IsEndDay) VALUES (1,'2024-05-01',1),(1,'2024-05-02',1),(1,'2024-05-03',1),(2,'2024-05-03',1)")
        db.Exec("INSERT INTO OrderTransaction(TransactionID, ComputerID, ShopID, SaleDate) VALUES (1,11,1,'2024-05-01'),(2,11,1,'2024-05-02'),(3,12,1,'2024-05-03'),(4,21,2,'2024-05-03')")
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)

        ' No acknowledged export yet: everything of branch 1.
        Dim ds As DataSet = ExportTransactionAlreadyInHQDBForAutoExportDataIncludeSale(db.DBUtil, db.Conn, New DataSet, 99, 1, "NOW()", dtAll)
        Assert.Equal(3, ds.Tables("TransactionAlreadyAtHQ_SaleDate").Rows.Count)
        Assert.Equal(3, ds.Tables("TransactionAlreadyAtHQ_Transaction").Rows.Count)

        db.Exec("INSERT INTO TransferDataLogForAutoExportToHQ(FromShopID, DestinationShopID, DataType, ExportDateTime, ImportDateTime) VALUES " &
                "(1,99,-99,'2024-05-02 15:00','2024-05-02 15:05'),(1,99,-99,'2024-05-09 15:00',NULL)")
        ds = ExportTransactionAlreadyInHQDBForAutoExportDataIncludeSale(db.DBUtil, db.Conn, New DataSet, 99, 1, "NOW()", dtAll)
        Assert.Equal("05-02,05-03", String.Join(",", From r As DataRow In ds.Tables("TransactionAlreadyAtHQ_SaleDate").Rows Select CDate(r("SaleDate")).ToString("MM-dd")))
        Assert.Equal("2,3", String.Join(",", From r As DataRow In ds.Tables("TransactionAlreadyAtHQ_Transaction").Rows Select CStr(r("TransactionID"))))
    End Sub

    <Fact>
    Public Sub ImportReplacesReceivedSummaryDaysUnlessTheStoredDayIsNewer()
        Clear("SummarySaleByDate", "SummaryPaymentByDate")
        db.Exec("INSERT INTO SummarySaleByDate(ProductLevelID, SaleDate, SalePrice, UpdateDate) VALUES (1,'2024-05-01',1,'2024-05-05 10:00'),(1,'2024-05-02',1,'2024-05-05 10:00'),(1,'2024-05-03',1,'2024-05-05 10:00')")
        db.Exec("INSERT INTO SummaryPaymentByDate(ProductLevelID, SaleDate, PayTypeID, Amount) VALUES (1,'2024-05-01',1,1),(1,'2024-05-01',2,1),(1,'2024-05-03',1,1)")
        Dim sale As DataTable = db.List("SELECT * FROM SummarySaleByDate WHERE SaleDate < '2024-05-03' ORDER BY SaleDate")
        sale.Rows(0)("UpdateDate") = #5/5/2024 9:00:00 AM#      ' older than the stored day: kept out
        sale.Rows(1)("UpdateDate") = #5/5/2024 11:00:00 AM#
        sale.Rows.Add(sale.NewRow())
        sale.Rows(2)("ProductLevelID") = 1
        sale.Rows(2)("SaleDate") = #5/4/2024#
        For Each r As DataRow In sale.Rows
            r("SalePrice") = 9
        Next
        Dim pay As DataTable = db.List("SELECT * FROM SummaryPaymentByDate WHERE PayTypeID = 1 AND SaleDate = '2024-05-01'")
        pay.Rows(0)("Amount") = 5

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateSummarySaleOrPaymentByDate(db.DBUtil, db.Conn, tr, "SummarySaleByDate", sale, 1, True, False, "")
            ImportDataMySQL.UpdateSummarySaleOrPaymentByDate(db.DBUtil, db.Conn, tr, "SummaryPaymentByDate", pay, 1, False, False, "")
            Assert.Equal("", ImportDataMySQL.UpdateSummarySaleOrPaymentByDate(db.DBUtil, db.Conn, tr, "SummaryPaymentByDate", pay.Clone(), 1, False, False, ""))
            tr.Commit()
        End Using
        Assert.Equal(2, sale.Rows.Count)
        Assert.Equal("2024-05-01 1.0000 | 2024-05-02 9.0000 | 2024-05-03 1.0000 | 2024-05-04 9.0000", Rows("SELECT CONCAT(SaleDate, ' ', SalePrice) AS x FROM SummarySaleByDate"))
        Assert.Equal("2024-05-01 1 5.0000 | 2024-05-03 1 1.0000", Rows("SELECT CONCAT(SaleDate, ' ', PayTypeID, ' ', Amount) AS x FROM SummaryPaymentByDate"))
    End Sub

    <Fact>
    Public Sub RecalculationRebuildsTheReceivedDaysFromTheCompletedSales()
        Clear("SummarySaleByDate", "OrderTransaction")
        db.Exec("INSERT INTO OrderTransaction" & Cols & " VALUES (1,11,1,'2024-05-01',2,120,5,10,0.7,0,0,0,8,100,0),(2,11,1,'2024-05-01',3,999,0,0,0,0,0,0,0,0,0)")
        db.Exec("INSERT INTO SummarySaleByDate(ProductLevelID, SaleDate, SalePrice) VALUES (1,'2024-05-01',999),(1,'2024-05-03',3),(1,'2024-05-05',5)")
        Dim ds As New DataSet
        ds.Tables.Add(db.List("SELECT * FROM SummarySaleByDate WHERE SaleDate <> '2024-05-03'"))
        ds.Tables(0).TableName = "SummarySaleByDate"
        ds.Tables(0).Rows(0)("UpdateDate") = #5/2/2024 8:00:00 AM#

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.ReCalculateSummarySaleByDateAtImportSide(db.DBUtil, db.Conn, tr, ds, 1, False, "")
            Assert.Equal("", ImportDataMySQL.ReCalculateSummarySaleByDateAtImportSide(db.DBUtil, db.Conn, tr, New DataSet, 1, False, ""))
            tr.Commit()
        End Using
        ' Day 05-01 from sale 1 only; 05-05 has no sales and is gone; 05-03 was not received.
        Assert.Equal("2024-05-01 114.3000 109.3000 8.0000 2024-05-02 08:00:00 | 2024-05-03 NULL 3.0000 NULL NULL",
                     Rows("SELECT CONCAT_WS(' ', SaleDate, IFNULL(TotalPrice, 'NULL'), SalePrice, IFNULL(TransactionVAT, 'NULL'), IFNULL(UpdateDate, 'NULL')) AS x FROM SummarySaleByDate"))
    End Sub
End Class
