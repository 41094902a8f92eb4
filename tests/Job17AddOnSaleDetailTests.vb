Imports pRoMiSe_ManageData_Class.ExportDataMySQL

''' <summary>
''' Job 17: add-on tables (VSmart loyalty, TSC, CAC, e-print receipts, pick transactions) of the
''' exported sales, and at HQ the e-print rows replaced and the pick receipt numbers set.
''' </summary>
Public Class Job17Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    Private ReadOnly F As String = "'" & Now.Date.AddDays(-3).ToString("yyyy-MM-dd") & "'"
    Private ReadOnly T As String = "'" & Now.Date.ToString("yyyy-MM-dd") & "'"
    Private ReadOnly InRange As String = "'" & Now.Date.AddDays(-1).ToString("yyyy-MM-dd") & " 10:00'"
    Private ReadOnly OutRange As String = "'" & Now.Date.AddDays(-20).ToString("yyyy-MM-dd") & "'"

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        GlobalVariable.LoginComputerID = 917
    End Sub

    Private Sub Clear(ParamArray tables() As String)
        For Each t As String In tables
            db.Exec("DELETE FROM " & t)
        Next
    End Sub

    ' Transactions 1 (computer 11) and 2 (computer 12) of shop 1 are in the range, 3 is not.
    Private Function ExportAddOns(ByVal dtAll As DataTable) As DataSet
        CreateSaleTransactionTemp(db.DBUtil, db.Conn, F, T, 1, 99, 0, ManageDataTypeMode.NormalMode, False, dtAll)
        Dim ds As New DataSet
        ds = ExportPTTLoyaltyAndEDCTransactionDetailDataSet(db.DBUtil, db.Conn, ds, F, T, 1, 99, dtAll, ManageDataTypeMode.NormalMode)
        ds = ExportTSCSaleDatalSet(db.DBUtil, db.Conn, ds, F, T, 1, 99, ManageDataTypeMode.NormalMode)
        ds = ExportCAC_TransactionAndCounterSeviceDetail(db.DBUtil, db.Conn, ds, F, T, 1, 99, dtAll, ManageDataTypeMode.NormalMode)
        DropSaleTransactionTemp(db.DBUtil, db.Conn)
        ds = ExportPickTransactionDetail(db.DBUtil, db.Conn, ds, F, T, 1, 99, ManageDataTypeMode.NormalMode)
        ds = ExportEPrintReceiptSet(db.DBUtil, db.Conn, ds, F, T, 1, 99, dtAll, ManageDataTypeMode.NormalMode)
        Return ds
    End Function

    Private Sub SeedExport()
        Clear("OrderTransaction", "ProgramPropertyValue", "VSmart_OrderMaster", "VSmart_OrderDiscountData", "OrderLoyaltyCard", "VSmart_GenerateDataInfo",
              "VSmart_BatchDetail", "TSC_IssueCouponDetail", "TSC_PurseReloadFill", "TSC_SettlementHistory", "CAC_CounterService_InvoiceDetail",
              "CAC_CounterService_InvoiceOrderDetail", "CAC_MemberUsePrivilege", "PickTransactionHistory", "PickTransactionDetail",
              "EPrintReceiptTransactionDetail", "EPrintReceiptDetailPrintTime", "EPrintReceiptDetail")
        db.Exec("INSERT INTO OrderTransaction(TransactionID, ComputerID, ShopID, CloseComputerID, SaleDate, UpdateDate) VALUES " &
                "(1,11,1,11," & InRange & "," & InRange & "),(2,12,1,12," & InRange & "," & InRange & "),(3,11,1,11," & OutRange & "," & OutRange & ")")
        db.Exec("INSERT INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,119,1,1)")
        db.Exec("INSERT INTO VSmart_OrderMaster(POS_TransactionID, POS_ComputerID) VALUES (1,11),(2,12),(3,11)")
        db.Exec("INSERT INTO VSmart_OrderDiscountData(POS_TransactionID, POS_ComputerID) VALUES (2,12)")
        db.Exec("INSERT INTO OrderLoyaltyCard(TransactionID, ComputerID) VALUES (1,11),(3,11)")
        db.Exec("INSERT INTO VSmart_GenerateDataInfo(ProductLevelID, GenerateID, UpdateDate) VALUES (1,1," & InRange & "),(1,2," & OutRange & "),(1,3,NULL),(2,1," & InRange & ")")
        db.Exec("INSERT INTO VSmart_BatchDetail(MID, TID, BatchID, ShopID, UpdateDate) VALUES ('M','T',1,1," & InRange & "),('M','T',2,2," & InRange & ")")
        db.Exec("INSERT INTO TSC_IssueCouponDetail(TransactionID, ComputerID, TSC_TransactionNo) VALUES (1,11,'S1'),(3,11,'S3'),(0,11,'R1')")
        db.Exec("INSERT INTO TSC_PurseReloadFill(ComputerID, TSC_TransactionNo, TransactionDate) VALUES (11,'R1'," & InRange & ")")
        db.Exec("INSERT INTO TSC_SettlementHistory(ComputerID, SettlementID, SettlementDateTime) VALUES (11,1," & InRange & "),(11,2," & OutRange & ")")
        db.Exec("INSERT INTO CAC_CounterService_InvoiceDetail(ProductLevelID, InvoiceID, UpdateDate) VALUES (1,1," & InRange & "),(1,2," & OutRange & "),(2,1," & InRange & ")")
        db.Exec("INSERT INTO CAC_CounterService_InvoiceOrderDetail(ProductLevelID, InvoiceID) VALUES (1,1),(1,1),(1,2)")
        db.Exec("INSERT INTO CAC_MemberUsePrivilege(POS_TransactionID, POS_ComputerID, ShopID, UpdateDate) VALUES (1,11,1," & InRange & ")")
        db.Exec("INSERT INTO PickTransactionHistory(ProductLevelID, BatchID, CreateBatchDateTime) VALUES (1,1," & InRange & "),(1,2," & OutRange & ")")
        db.Exec("INSERT INTO PickTransactionDetail(ProductLevelID, BatchID, TransactionID, ComputerID) VALUES (1,1,1,11),(1,1,2,12),(1,2,3,11)")
        db.Exec("INSERT INTO EPrintReceiptTransactionDetail(TransactionID, ComputerID, ShopID, UpdateDate) VALUES (1,11,1," & InRange & "),(3,11,1," & OutRange & ")")
        db.Exec("INSERT INTO EPrintReceiptDetailPrintTime(TransactionID, ComputerID, PrintReceiptType, PrintNo, ShopID, PrintDateTime) VALUES " &
                "(1,11,1,1,1," & InRange & "),(2,12,1,1,0," & InRange & "),(3,11,1,1,1," & OutRange & "),(4,21,1,1,2," & InRange & ")")
        db.Exec("INSERT INTO EPrintReceiptDetail(TransactionID, ComputerID, PrintReceiptType, PrintNo) VALUES (1,11,1,1),(1,11,1,1),(3,11,1,1)")
    End Sub

    Private Shared Function Count(ByVal ds As DataSet, ByVal table As String) As Integer
        Return ds.Tables(table).Rows.Count
    End Function

    <Fact>
    Public Sub ExportAddsTheAddOnRowsOfTheExportedTransactionsAndOfTheRange()
        SeedExport()
        Dim ds As DataSet = ExportAddOns(ListAllTableName(db.DBUtil, db.Conn))

        Assert.Equal(2, Count(ds, "VSmart_OrderMaster"))
        Assert.Equal(1, Count(ds, "VSmart_OrderDiscountData"))
        Assert.Equal(1, Count(ds, "OrderLoyaltyCard"))
        Assert.Equal(2, Count(ds, "VSmart_GenerateDataInfo"))      ' in range, or never updated
        Assert.Equal(1, Count(ds, "VSmart_BatchDetail"))
        Assert.Equal(1, Count(ds, "TSC_IssueCouponDetail"))
        Assert.Equal("R1", CStr(ds.Tables("TSC_IssueCouponDetailReload").Rows(0)("TSC_TransactionNo")))
        Assert.Equal(1, Count(ds, "TSC_SettlementHistory"))
        Assert.Equal(1, Count(ds, "CAC_CounterService_InvoiceDetail"))
        Assert.Equal(2, Count(ds, "CAC_CounterService_InvoiceOrderDetail"))
        Assert.Equal(1, Count(ds, "CAC_MemberUsePrivilege"))
        Assert.Equal(1, Count(ds, "PickTransactionHistory"))
        Assert.Equal(2, Count(ds, "PickTransactionDetail"))
        Assert.Equal(1, Count(ds, "EPrintReceiptTransactionDetail"))
        Assert.Equal(2, Count(ds, "EPrintReceiptDetailPrintTime"))  ' this shop or shop 0
        Assert.Equal(2, Count(ds, "EPrintReceiptDetail"))
    End Sub

    <Fact>
    Public Sub FeatureOffAndAbsentTablesLeaveTheirAddOnsOut()
        SeedExport()
        db.Exec("DELETE FROM TSC_PurseReloadFill")
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        For Each r As DataRow In dtAll.Select("Name IN ('VSmart_OrderDiscountData', 'CAC_GenerateRewardDataInfo', 'EPrintPTTFullTaxInvoiceDetail')")
            dtAll.Rows.Remove(r)
        Next
        Dim ds As DataSet = ExportAddOns(dtAll)
        Assert.True(ds.Tables.Contains("VSmart_OrderMaster"))
        Assert.False(ds.Tables.Contains("VSmart_OrderDiscountData"))
        Assert.False(ds.Tables.Contains("CAC_GenerateRewardDataInfo"))
        Assert.False(ds.Tables.Contains("EPrintPTTFullTaxInvoiceDetail"))
        Assert.False(ds.Tables.Contains("TSC_IssueCouponDetailReload"))

        ' Without the VSmart feature (119) of the shop nothing of VSmart is added.
        db.Exec("UPDATE ProgramPropertyValue SET PropertyValue = 0 WHERE PropertyID = 119")
        ds = ExportAddOns(dtAll)
        Assert.False(ds.Tables.Contains("VSmart_OrderMaster"))
        Assert.False(ds.Tables.Contains("OrderLoyaltyCard"))
    End Sub

    <Fact>
    Public Sub ImportReplacesTheReceivedEPrintRowsAndSetsPickReceiptNumbers()
        Clear("EPrintReceiptDetailPrintTime", "EPrintReceiptDetail", "EPrintReceiptDetailFontType", "OrderTransaction", "PickTransactionDetail")
        For Each t As String In {"EPrintReceiptDetailPrintTime", "EPrintReceiptDetail", "EPrintReceiptDetailFontType"}
            db.Exec("INSERT INTO " & t & "(TransactionID, ComputerID, PrintReceiptType, PrintNo) VALUES (1,11,1,1),(2,11,1,2),(3,12,2,1),(4,11,1,1),(1,11,1,9)")
        Next
        Dim received As DataTable = db.List("SELECT * FROM EPrintReceiptDetailPrintTime WHERE TransactionID IN (1,2,3) AND PrintNo <> 9 ORDER BY ComputerID, PrintReceiptType, PrintNo")
        db.Exec("INSERT INTO OrderTransaction(TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptYear, ReceiptMonth, ReceiptID) VALUES " &
                "(1,11,1,'2024-05-01',0,0,0,0),(2,12,1,'2024-05-01',0,0,0,0),(3,11,1,'2024-05-02',0,0,0,0)")
        db.Exec("INSERT INTO PickTransactionDetail(TransactionID, ComputerID, DocType, ReceiptYear, ReceiptMonth, ReceiptID) VALUES " &
                "(1,11,8,2024,5,77),(2,12,8,2024,5,78),(3,11,8,2024,5,79)")
        Dim sold As DataTable = db.List("SELECT * FROM OrderTransaction WHERE SaleDate = '2024-05-01' ORDER BY SaleDate")

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteEPrintDataInAllTable(db.DBUtil, db.Conn, tr, received, New DataSet)
            ImportDataMySQL.DeleteEPrintDataInAllTable(db.DBUtil, db.Conn, tr, received.Clone(), New DataSet)   ' nothing received
            ImportDataMySQL.UpdateReceiptNoForPickTransactionAtHQ(db.DBUtil, db.Conn, tr, sold)
            tr.Commit()
        End Using

        For Each t As String In {"EPrintReceiptDetailPrintTime", "EPrintReceiptDetail", "EPrintReceiptDetailFontType"}
            Assert.Equal("1-9,4-1", CStr(db.Scalar("SELECT GROUP_CONCAT(TransactionID, '-', PrintNo ORDER BY TransactionID) FROM " & t)))
        Next
        Assert.Equal("1:8/2024/5/77,2:8/2024/5/78,3:0/0/0/0", CStr(db.Scalar("SELECT GROUP_CONCAT(TransactionID, ':', DocType, '/', ReceiptYear, '/', ReceiptMonth, '/', ReceiptID ORDER BY TransactionID) FROM OrderTransaction")))
    End Sub
End Class
