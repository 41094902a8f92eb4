Imports pRoMiSe_ManageData_Class.ExportDataMySQL

' Daily sale/payment summaries of the exported days; at HQ the received days replaced or
' recalculated, and the lists of what HQ already holds.
Public Class SummarySaleTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    ''' <summary>
    ''' Column order used for seeding. In sale 1 below, 107 is ReceiptSalePrice, 10 is
    ''' ReceiptDiscount, 5 is ServiceCharge, 0.35 is ServiceChargeVAT, 7 is TransactionVAT and 100
    ''' is TransactionVATAble.
    ''' </summary>
    Private Const Cols As String = "TransactionID, ComputerID, CloseComputerID, ShopID, SaleDate, TransactionStatusID, ReceiptSalePrice, ReceiptDiscount, " &
                                   "ServiceCharge, ServiceChargeVAT, TransactionExcludeVAT, OtherIncome, OtherIncomeVAT, TransactionVAT, TransactionVATAble"

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        ' 920 reappears in the table-name check of the first test, which expects no Export table
        ' ending in 920 to be left.
        GlobalVariable.LoginComputerID = 920
    End Sub

    ''' <summary>
    ''' Joins every value of expr from the given source with " | ", ordered by the same expression.
    ''' GROUP_CONCAT yields NULL when no row matches, and IFNULL turns that into "". When expr is a
    ''' CONCAT, rows sort by its text.
    ''' </summary>
    Private Function Rows(ByVal expr As String, ByVal from As String) As String
        Return CStr(db.Scalar("SELECT IFNULL(GROUP_CONCAT(" & expr & " ORDER BY " & expr & " SEPARATOR ' | '), '') FROM " & from))
    End Function

    ''' <summary>
    ''' Uses the invariant culture and at most two decimals, so 161.6500 becomes "161.65" and 7.0000
    ''' becomes "7", whatever the thread culture is.
    ''' </summary>
    Private Shared Function N(ByVal value As Object) As String
        Return CDec(value).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Create, export and drop run in this order for every call. The final drop is what the
    ''' leftover-table check relies on.
    ''' </summary>
    Private Function Summaries(ByVal mode As ManageDataTypeMode, ByVal dtAll As DataTable) As DataSet
        CreateSaleTransactionTemp(db.DBUtil, db.Conn, D(-3), D(0), 1, 99, 0, ManageDataTypeMode.NormalMode, False, dtAll)
        ' The update date goes in as a quoted SQL literal and comes back as each summary row's
        ' UpdateDate.
        Dim ds As DataSet = ExportSummarySaleByDateAndPayment(db.DBUtil, db.Conn, New DataSet, mode, "'2024-06-01 08:00:00'", dtAll)
        DropSaleTransactionTemp(db.DBUtil, db.Conn)
        Return ds
    End Function

    <Fact>
    Public Sub ExportSumsEveryCompletedSaleOfTheExportedDaysAndMarksThoseDays()
        ' Sale 3 on D(-20) and sale 4 of shop 2 are expected in no summary. The expected SalePrice
        ' 151.65 is the 161.65 total less sale 1's 10 discount.
        db.Seed("OrderTransaction", Cols, "(1,11,11,1," & D(-2) & ",2,107,10,5,0.35,0,0,0,7,100),(5,12,12,1," & D(-2) & ",2,50,0,0,0,0,0,0,0,0)," &
                "(6,12,12,1," & D(-2) & ",9,1000,0,0,0,0,0,0,0,0),(2,11,11,1," & D(-1) & ",2,20,0,0,0,0,0,0,0,0)," &
                "(3,11,11,1," & D(-20) & ",2,40,0,0,0,0,0,0,0,0),(4,21,21,2," & D(-1) & ",2,80,0,0,0,0,0,0,0,0)")
        ' Pay type 1 on D(-2) adds sale 1's 100 and sale 5's 50 to give 150. Sale 6's 1000 is left
        ' out together with its status-9 sale, and sale 2's 20 forms the D(-1) row.
        db.Seed("PayDetail", "TransactionID, ComputerID, PayTypeID, Amount", "(1,11,1,100),(1,11,2,17),(5,12,1,50),(6,12,1,1000),(2,11,1,20)")
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        Dim ds As DataSet = Summaries(ManageDataTypeMode.NormalMode, dtAll)

        ' Day -2: sale 1 (107 + 10 discount - 5.35 service) and sale 5; the status-9 sale 6 is left out.
        Assert.Equal("161.65/151.65/7,20/20/0", String.Join(",", From r As DataRow In ds.Tables("SummarySaleByDate").Rows
                                                              Select N(r("TotalPrice")) & "/" & N(r("SalePrice")) & "/" & N(r("TransactionVAT"))))
        Assert.Equal(#6/1/2024 8:00:00 AM#, ds.Tables("SummarySaleByDate").Rows(0)("UpdateDate"))
        Assert.Equal("1:1:150,1:2:17,1:1:20", String.Join(",", From r As DataRow In ds.Tables("SummaryPaymentByDate").Rows
                                                            Select r("ProductLevelID") & ":" & r("PayTypeID") & ":" & CInt(r("Amount"))))
        ' Every sale of the exported days is marked sent, whatever its status.
        Assert.Equal("1 | 2 | 5 | 6", Rows("TransactionID", "OrderTransaction WHERE AlreadyExportToHQ = 1"))
        ' The pattern uses the LoginComputerID set in the constructor. A zero count means no
        ' Export temp table for this computer outlived DropSaleTransactionTemp.
        Assert.Equal(0L, db.Scalar("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name LIKE 'Export%920'"))

        ' The automatic export leaves the marks to HQ's acknowledgement.
        db.Exec("UPDATE OrderTransaction SET AlreadyExportToHQ = 0")
        ' The same export in AutoExportToHQ mode, run after all marks were cleared.
        Summaries(ManageDataTypeMode.AutoExportToHQ, dtAll)
        Assert.Equal("", Rows("TransactionID", "OrderTransaction WHERE AlreadyExportToHQ = 1"))
    End Sub

    <Fact>
    Public Sub AlreadyAtHqListsTheBranchDaysAndSalesSinceTheLastAcknowledgedAutoExport()
        db.Seed("SessionEndDayDetail", "ProductLevelID, SessionDate", "(1,'2024-05-01'),(1,'2024-05-02'),(1,'2024-05-03'),(2,'2024-05-03')")
        db.Seed("OrderTransaction", "TransactionID, ComputerID, ShopID, SaleDate", "(1,11,1,'2024-05-01'),(2,11,1,'2024-05-02'),(3,12,1,'2024-05-03'),(4,21,2,'2024-05-03')")
        ' One auto-export log to destination 99 with no ImportDateTime, so nothing has been
        ' acknowledged yet.
        db.Seed("TransferDataLogForAutoExportToHQ", "FromShopID, DestinationShopID, DataType, ExportDateTime, ImportDateTime", "(1,99,-99,'2024-05-09 15:00',NULL)")
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        ' 99 and 1 match the log's DestinationShopID and FromShopID.
        Dim ds As DataSet = ExportTransactionAlreadyInHQDBForAutoExportDataIncludeSale(db.DBUtil, db.Conn, New DataSet, 99, 1, "NOW()", dtAll)
        Assert.Equal(3, ds.Tables("TransactionAlreadyAtHQ_SaleDate").Rows.Count)       ' none acknowledged: all of branch 1
        ' Transactions 1, 2 and 3 belong to shop 1. Sale 4 of shop 2 is left out.
        Assert.Equal(3, ds.Tables("TransactionAlreadyAtHQ_Transaction").Rows.Count)

        ' An earlier export with its ImportDateTime set is now acknowledged. The later,
        ' unacknowledged log still does not count.
        db.Exec("INSERT INTO TransferDataLogForAutoExportToHQ(FromShopID, DestinationShopID, DataType, ExportDateTime, ImportDateTime) VALUES (1,99,-99,'2024-05-02 15:00','2024-05-02 15:05')")
        ds = ExportTransactionAlreadyInHQDBForAutoExportDataIncludeSale(db.DBUtil, db.Conn, New DataSet, 99, 1, "NOW()", dtAll)
        ' Only days from the acknowledged export's day onward remain, so the first day drops out,
        ' and the listed sales are 2 and 3 of those days.
        Assert.Equal("02,03", String.Join(",", From r As DataRow In ds.Tables("TransactionAlreadyAtHQ_SaleDate").Rows Select CDate(r("SaleDate")).ToString("dd")))
        Assert.Equal("2,3", String.Join(",", From r As DataRow In ds.Tables("TransactionAlreadyAtHQ_Transaction").Rows Select r("TransactionID")))
    End Sub

    <Fact>
    Public Sub ImportReplacesReceivedSummaryDaysUnlessTheStoredDayIsNewer()
        ' Three stored days, each with SalePrice 1 and the same 10:00 update time.
        db.Seed("SummarySaleByDate", "ProductLevelID, SaleDate, SalePrice, UpdateDate", "(1,'2024-05-01',1,'2024-05-05 10:00'),(1,'2024-05-02',1,'2024-05-05 10:00'),(1,'2024-05-03',1,'2024-05-05 10:00')")
        ' The first day has pay types 1 and 2, and the third day has pay type 1.
        db.Seed("SummaryPaymentByDate", "ProductLevelID, SaleDate, PayTypeID, Amount", "(1,'2024-05-01',1,1),(1,'2024-05-01',2,1),(1,'2024-05-03',1,1)")
        Dim sale As DataTable = db.List("SELECT * FROM SummarySaleByDate WHERE SaleDate < '2024-05-03' ORDER BY SaleDate")
        sale.Rows(0)("UpdateDate") = #5/5/2024 9:00:00 AM#      ' older than the stored day: left out
        sale.Rows(1)("UpdateDate") = #5/5/2024 11:00:00 AM#
        ' A new row for a fourth day the database lacks. Its UpdateDate stays empty, and it is
        ' still inserted.
        sale.Rows.Add(sale.NewRow())
        sale.Rows(2)("ProductLevelID") = 1
        sale.Rows(2)("SaleDate") = #5/4/2024#
        For Each r As DataRow In sale.Rows
            r("SalePrice") = 9
        Next
        ' The received payment day holds only pay type 1, now with amount 5.
        Dim pay As DataTable = db.List("SELECT * FROM SummaryPaymentByDate WHERE PayTypeID = 1 AND SaleDate = '2024-05-01'")
        pay.Rows(0)("Amount") = 5

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateSummarySaleOrPaymentByDate(db.DBUtil, db.Conn, tr, "SummarySaleByDate", sale, 1, True, False, "")
            ImportDataMySQL.UpdateSummarySaleOrPaymentByDate(db.DBUtil, db.Conn, tr, "SummaryPaymentByDate", pay, 1, False, False, "")
            ' An empty clone returns "" and changes nothing.
            Assert.Equal("", ImportDataMySQL.UpdateSummarySaleOrPaymentByDate(db.DBUtil, db.Conn, tr, "SummaryPaymentByDate", pay.Clone(), 1, False, False, ""))
            tr.Commit()
        End Using
        ' The rejected older row is removed from the received DataTable itself, leaving two of its
        ' three rows.
        Assert.Equal(2, sale.Rows.Count)
        Assert.Equal("2024-05-01 1.0000 | 2024-05-02 9.0000 | 2024-05-03 1.0000 | 2024-05-04 9.0000", Rows("CONCAT(SaleDate, ' ', SalePrice)", "SummarySaleByDate"))
        ' Receiving the first day with only pay type 1 drops the stored type-2 row of that day and
        ' replaces type 1 with 5. The third day was not received and keeps its row.
        Assert.Equal("2024-05-01 1 5.0000 | 2024-05-03 1 1.0000", Rows("CONCAT(SaleDate, ' ', PayTypeID, ' ', Amount)", "SummaryPaymentByDate"))
    End Sub

    <Fact>
    Public Sub SummaryImportStepsKeepTheCallersTransaction()
        db.Seed("SummarySaleByDate", "ProductLevelID, SaleDate, SalePrice", "")
        db.Seed("OrderTransaction", Cols, "")
        Dim ds As New DataSet
        ds.Tables.Add("SummarySaleByDate").Merge(db.Shape("SummarySaleByDate", {"ProductLevelID", 1, "SaleDate", #5/1/2024#, "SalePrice", 9}))
        ds.Tables.Add("TransactionAlreadyAtHQ_SaleDate").Merge(db.List("SELECT 1 AS ProductLevelID, DATE('2024-05-01') AS SaleDate"))
        ds.Tables.Add("TransactionAlreadyAtHQ_Transaction").Merge(db.List("SELECT 1 AS TransactionID, 11 AS ComputerID, NOW() AS UpdateDate"))
        ' Copy is passed because the update can remove rows from the table it gets, and ds still
        ' feeds the next two calls. Each step gets its transaction from RolledBack, which must
        ' return True.
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.UpdateSummarySaleOrPaymentByDate(db.DBUtil, db.Conn, tr, "SummarySaleByDate", ds.Tables(0).Copy(), 1, True, False, "")))
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.ReCalculateSummarySaleByDateAtImportSide(db.DBUtil, db.Conn, tr, ds, 1, False, "")))
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.SetAlreadyExportToHQAtBranchForAutoExportIncludeSale(db.DBUtil, db.Conn, tr, ds, 1, False, "")))
    End Sub

    <Fact>
    Public Sub RecalculationRebuildsTheReceivedDaysFromTheCompletedSales()
        ' Sale 2 has status 3, so the expected figures come from sale 1 alone: 114.3 = 120 + 5 -
        ' 10 - 0.7, and 109.3 = 114.3 - 5.
        db.Seed("OrderTransaction", Cols, "(1,11,11,1,'2024-05-01',2,120,5,10,0.7,0,0,0,8,100),(2,11,11,1,'2024-05-01',3,999,0,0,0,0,0,0,0,0)")
        ' The stored 999 on the first day is stale and must be rebuilt. The third and fifth days
        ' have no sales.
        db.Seed("SummarySaleByDate", "ProductLevelID, SaleDate, SalePrice", "(1,'2024-05-01',999),(1,'2024-05-03',3),(1,'2024-05-05',5)")
        Dim ds As New DataSet
        ds.Tables.Add("SummarySaleByDate").Merge(db.List("SELECT * FROM SummarySaleByDate WHERE SaleDate <> '2024-05-03' ORDER BY SaleDate"))
        ' The rebuilt first-day row is expected to carry this received UpdateDate.
        ds.Tables(0).Rows(0)("UpdateDate") = #5/2/2024 8:00:00 AM#

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.ReCalculateSummarySaleByDateAtImportSide(db.DBUtil, db.Conn, tr, ds, 1, False, "")
            ' An empty DataSet returns "".
            Assert.Equal("", ImportDataMySQL.ReCalculateSummarySaleByDateAtImportSide(db.DBUtil, db.Conn, tr, New DataSet, 1, False, ""))
            tr.Commit()
        End Using
        ' 05-01 from the status-2 sale only; 05-05 has no sales and is gone; 05-03 was not received.
        Assert.Equal("2024-05-01 114.3000 109.3000 8.0000 2024-05-02 08:00:00 | 2024-05-03 3.0000",
                     Rows("CONCAT_WS(' ', SaleDate, TotalPrice, SalePrice, TransactionVAT, UpdateDate)", "SummarySaleByDate"))
    End Sub
End Class
