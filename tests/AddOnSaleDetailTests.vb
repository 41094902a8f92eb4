Imports pRoMiSe_ManageData_Class.ExportDataMySQL

''' <summary>Add-on sale details out (VSmart, TSC, CAC, e-print, pick) and in at HQ.</summary>
Public Class AddOnSaleDetailTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    ''' <summary>
    ''' Cur dates the rows meant to fall inside the F to T export range, and Old the rows meant to
    ''' fall outside it, as sale 3 shows.
    ''' </summary>
    Private ReadOnly F As String = D(-3)
    Private ReadOnly T As String = D(0)
    Private ReadOnly Cur As String = D(-1)
    Private ReadOnly Old As String = D(-20)

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        ' The import functions read this module-wide value. xUnit builds a new instance for each
        ' test, so every test starts with computer 917.
        GlobalVariable.LoginComputerID = 917
    End Sub

    ' Sales 1 (computer 11) and 2 (computer 12) of shop 1 are in the range, 3 is not; the export is the data type 12 one.
    Private Function ExportAddOns(ByVal dtAll As DataTable) As DataSet
        ' The PTT/EDC, TSC and CAC exports run while the sale temp table exists. The pick and
        ' e-print exports run after it is dropped. Each export takes ds and returns it, so the
        ' tables build up in one DataSet.
        CreateSaleTransactionTemp(db.DBUtil, db.Conn, F, T, 1, 99, 0, ManageDataTypeMode.NormalMode, False, dtAll)
        Dim ds As New DataSet
        ds = ExportPTTLoyaltyAndEDCTransactionDetailDataSet(db.DBUtil, db.Conn, ds, F, T, 1, 99, dtAll, ManageDataTypeMode.NormalMode)
        ds = ExportTSCSaleDatalSet(db.DBUtil, db.Conn, ds, F, T, 1, 99, ManageDataTypeMode.NormalMode)
        ds = ExportCAC_TransactionAndCounterSeviceDetail(db.DBUtil, db.Conn, ds, F, T, 1, 99, dtAll, ManageDataTypeMode.NormalMode)
        DropSaleTransactionTemp(db.DBUtil, db.Conn)
        ds = ExportPickTransactionDetail(db.DBUtil, db.Conn, ds, F, T, 1, 99, ManageDataTypeMode.NormalMode)
        Return ExportEPrintReceiptSet(db.DBUtil, db.Conn, ds, F, T, 1, 99, dtAll, ManageDataTypeMode.NormalMode)
    End Function

    Private Sub SeedExport()
        ' Sales 1 and 2 are dated inside the range. Sale 3 is dated outside it, so its add-on rows
        ' should stay out of the export.
        db.Seed("OrderTransaction", "TransactionID, ComputerID, ShopID, CloseComputerID, SaleDate, UpdateDate", "(1,11,1,11," & Cur & "," & Cur & "),(2,12,1,12," & Cur & "," & Cur & "),(3,11,1,11," & Old & "," & Old & ")")
        ' Turns property 119 on for key 1, which is the shop of the sales. The last test sets it
        ' to 0 to turn VSmart off.
        db.Seed("ProgramPropertyValue", "ProgramTypeID, PropertyID, KeyID, PropertyValue", "(1,119,1,1)")
        db.Seed("VSmart_OrderMaster", "POS_TransactionID, POS_ComputerID", "(1,11),(2,12),(3,11)")
        db.Seed("OrderLoyaltyCard", "TransactionID, ComputerID", "(1,11),(3,11)")
        ' R1 has TransactionID 0, so it belongs to no sale. It can only be exported through the
        ' in-range TSC_PurseReloadFill row on the next line, which puts it in
        ' TSC_IssueCouponDetailReload.
        db.Seed("TSC_IssueCouponDetail", "TransactionID, ComputerID, TSC_TransactionNo", "(1,11,'S1'),(3,11,'S3'),(0,11,'R1')")
        db.Seed("TSC_PurseReloadFill", "ComputerID, TSC_TransactionNo, TransactionDate", "(11,'R1'," & Cur & ")")
        ' Only (1,1) counts. (1,2) is dated outside the range, and (2,1) has a different
        ' ProductLevelID. That gives the CAC count of 1.
        db.Seed("CAC_CounterService_InvoiceDetail", "ProductLevelID, InvoiceID, UpdateDate", "(1,1," & Cur & "),(1,2," & Old & "),(2,1," & Cur & ")")
        ' Batch 1 is in the range and batch 2 is not. So the history count is 1, and the detail
        ' count is 2: the two lines of batch 1.
        db.Seed("PickTransactionHistory", "ProductLevelID, BatchID, CreateBatchDateTime", "(1,1," & Cur & "),(1,2," & Old & ")")
        db.Seed("PickTransactionDetail", "ProductLevelID, BatchID, TransactionID, ComputerID", "(1,1,1,11),(1,1,2,12),(1,2,3,11)")
        ' Rows 1 (shop 1) and 2 (shop 0) are taken. Row 3 is outside the range and row 4 belongs
        ' to shop 2. The two receipt lines of transaction 1 follow, and transaction 3's line does
        ' not.
        db.Seed("EPrintReceiptDetailPrintTime", "TransactionID, ComputerID, PrintReceiptType, PrintNo, ShopID, PrintDateTime",
                "(1,11,1,1,1," & Cur & "),(2,12,1,1,0," & Cur & "),(3,11,1,1,1," & Old & "),(4,21,1,1,2," & Cur & ")")
        db.Seed("EPrintReceiptDetail", "TransactionID, ComputerID, PrintReceiptType, PrintNo", "(1,11,1,1),(1,11,1,1),(3,11,1,1)")
    End Sub

    ''' <summary>
    ''' Row counts in the order the names are given, joined by commas. A table missing from ds makes
    ''' Tables(t) return Nothing, so the call throws.
    ''' </summary>
    Private Shared Function Counts(ByVal ds As DataSet, ParamArray tables() As String) As String
        Return String.Join(",", From t In tables Select ds.Tables(t).Rows.Count)
    End Function

    <Fact>
    Public Sub ExportAddsTheAddOnRowsOfTheExportedSalesAndOfTheRange()
        SeedExport()
        Dim ds As DataSet = ExportAddOns(ListAllTableName(db.DBUtil, db.Conn))
        ' VSmart and TSC rows of the exported sales (plus TSC reloads of the range), CAC and pick batches
        ' of the range, print times of this shop or of shop 0 with their receipt lines.
        Assert.Equal("2,0,1,1,1,1,1,2,2,2", Counts(ds, "VSmart_OrderMaster", "VSmart_OrderDiscountData", "OrderLoyaltyCard", "TSC_IssueCouponDetail", "TSC_IssueCouponDetailReload",
                                                   "CAC_CounterService_InvoiceDetail", "PickTransactionHistory", "PickTransactionDetail", "EPrintReceiptDetailPrintTime", "EPrintReceiptDetail"))
        Assert.Equal("R1", ds.Tables("TSC_IssueCouponDetailReload").Rows(0)("TSC_TransactionNo"))
    End Sub

    <Fact>
    Public Sub ImportTransactionModeTakesTheAddOnsOfTheSaleShop()
        ' Data type 28 for HQ 99 takes shop 1's sales, so its VSmart and CAC rows too.
        SeedExport()
        Dim r As String = ""
        ' Checks that data type 28, taken for HQ 99, brings in the same shop-1 add-ons as the
        ' plain export.
        Dim ds As DataSet = GenerateDataSetForTransferData(db.Conn, 0, "", 99, 1, 0, {28}, F, T, ProgramFor.HeadQuarter, ManageDataTypeMode.NormalMode, False, "", r)
        Assert.Equal("2,1", Counts(ds, "VSmart_OrderMaster", "CAC_CounterService_InvoiceDetail"))
    End Sub

    <Fact>
    Public Sub FeatureOffAndAbsentTablesLeaveTheirAddOnsOut()
        SeedExport()
        ' With no reload fills left, the reload table is not created at all.
        db.Exec("DELETE FROM TSC_PurseReloadFill")
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        ' Removing a name from the table list makes the export treat that table as absent from the
        ' database.
        For Each r As DataRow In dtAll.Select("Name IN ('VSmart_OrderDiscountData', 'CAC_GenerateRewardDataInfo', 'EPrintPTTFullTaxInvoiceDetail')")
            dtAll.Rows.Remove(r)
        Next
        Dim ds As DataSet = ExportAddOns(dtAll)
        Assert.True(ds.Tables.Contains("VSmart_OrderMaster"))
        For Each t As String In {"VSmart_OrderDiscountData", "CAC_GenerateRewardDataInfo", "EPrintPTTFullTaxInvoiceDetail", "TSC_IssueCouponDetailReload"}
            Assert.False(ds.Tables.Contains(t), t)
        Next
        ' Without the VSmart feature (119) of the shop nothing of VSmart is added.
        db.Exec("UPDATE ProgramPropertyValue SET PropertyValue = 0 WHERE PropertyID = 119")
        ds = ExportAddOns(dtAll)
        Assert.False(ds.Tables.Contains("VSmart_OrderMaster") OrElse ds.Tables.Contains("OrderLoyaltyCard"))
    End Sub

    <Fact>
    Public Sub ImportReplacesTheReceivedEPrintRowsAndSetsPickReceiptNumbers()
        Dim tables() As String = {"EPrintReceiptDetailPrintTime", "EPrintReceiptDetail", "EPrintReceiptDetailFontType"}
        ' All three tables get the same five rows. The received set is the three rows with
        ' TransactionID below 4 and PrintNo below 9. Only 4-1 and 1-9 should survive the delete.
        For Each t As String In tables
            db.Seed(t, "TransactionID, ComputerID, PrintReceiptType, PrintNo", "(1,11,1,1),(2,11,1,2),(3,12,2,1),(4,11,1,1),(1,11,1,9)")
        Next
        Dim received As DataTable = db.List("SELECT * FROM EPrintReceiptDetailPrintTime WHERE TransactionID < 4 AND PrintNo < 9 ORDER BY ComputerID, PrintReceiptType, PrintNo")
        ' Only sales 1 and 2 fall on 2024-05-01. They go into sold, so sale 3 keeps its zero
        ' receipt fields even though it has a pick line.
        db.Seed("OrderTransaction", "TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptYear, ReceiptMonth, ReceiptID",
                "(1,11,1,'2024-05-01',0,0,0,0),(2,12,1,'2024-05-01',0,0,0,0),(3,11,1,'2024-05-02',0,0,0,0)")
        db.Seed("PickTransactionDetail", "TransactionID, ComputerID, DocType, ReceiptYear, ReceiptMonth, ReceiptID", "(1,11,8,2024,5,77),(2,12,8,2024,5,78),(3,11,8,2024,5,79)")
        Dim sold As DataTable = db.List("SELECT * FROM OrderTransaction WHERE SaleDate = '2024-05-01'")

        ' Both deletes and the receipt update share one transaction, which is committed once at
        ' the end.
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteEPrintDataInAllTable(db.DBUtil, db.Conn, tr, received, New DataSet)
            ' An empty clone with the same columns must delete nothing further.
            ImportDataMySQL.DeleteEPrintDataInAllTable(db.DBUtil, db.Conn, tr, received.Clone(), New DataSet)   ' nothing received
            ImportDataMySQL.UpdateReceiptNoForPickTransactionAtHQ(db.DBUtil, db.Conn, tr, sold)
            tr.Commit()
        End Using
        For Each t As String In tables
            Assert.Equal("1-9,4-1", db.Scalar("SELECT GROUP_CONCAT(TransactionID, '-', PrintNo ORDER BY TransactionID) FROM " & t))
        Next
        ' Sales 1 and 2 take the DocType and receipt numbers of their pick lines, matched on
        ' TransactionID and ComputerID. Sale 3 stays 0/0/0/0.
        Assert.Equal("1:8/2024/5/77,2:8/2024/5/78,3:0/0/0/0", db.Scalar("SELECT GROUP_CONCAT(TransactionID, ':', DocType, '/', ReceiptYear, '/', ReceiptMonth, '/', ReceiptID ORDER BY TransactionID) FROM OrderTransaction"))
    End Sub

    <Fact>
    Public Sub VSmartBatchCheckKeepsTheCallersTransaction()
        Dim batch As DataTable = db.Shape("VSmart_BatchDetail", {"MID", "M", "TID", "T", "BatchID", 1, "UpdateDate", Now})
        ' The check runs inside the transaction the test passes in. Afterwards the one-row batch
        ' table must still hold its row.
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CheckVSmartBatchDetailDataThatNotToBeUpdateInDataTable(db.DBUtil, db.Conn, tr, batch, 5)))
        Assert.Equal(1, batch.Rows.Count)
    End Sub
End Class
