Imports pRoMiSe_ManageData_Class.ExportDataMySQL

''' <summary>Importing sales: old rows of received sales deleted, end days replaced, older deposits dropped.</summary>
Public Class SaleImportTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Shared TestDatabase fixture. xUnit creates one instance for the class and hands it to each
    ''' test's constructor, so every test here works on the same database and connection.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        ' LoginComputerID is a shared global, so it is set again in the constructor, which xUnit
        ' runs once for each test.
        GlobalVariable.LoginComputerID = 918
    End Sub

    ' Sales 1, 2 (computer 11) and 3 (computer 12) are received; 4 (computer 12) is not.
    Private Function SeedSale(ByVal suffix As String) As DataSet
        ' Each sale table gets the same four keys. The suffix goes only on the first three names,
        ' so SeedSale("0012") fills the copy tables of OrderTransaction, PayDetail and OrderDetail
        ' while the other tables stay plain.
        For Each t As String In {"OrderTransaction" & suffix, "PayDetail" & suffix, "OrderDetail" & suffix, "CommissionSaleStaff", "RBSC_PaymentInfo", "BuzzBee_ManualVoidPayDetail"}
            db.Seed(t, "TransactionID, ComputerID", "(1,11),(2,11),(3,12),(4,12)")
        Next
        ' VSmart_OrderMaster and SplitOrderTransaction use their own key columns and hold only
        ' some of the sales. This lets the tests see that the deletion matches each table on its
        ' own key pair.
        db.Seed("VSmart_OrderMaster", "POS_TransactionID, POS_ComputerID", "(1,11),(3,12),(4,12)")
        db.Seed("SplitOrderTransaction", "SplitTransactionID, SplitComputerID", "(2,11),(4,12)")
        ' The import queue holds 1/11 and 4/12. Only the copy-mode run is expected to remove the
        ' received 1/11 from it.
        db.Seed("TransactionData_ForImport", "TransactionID, ComputerID", "(1,11),(4,12)")
        Dim ds As New DataSet
        ' Every table in the set gets just the two key columns. "Unknown" is included as well, and
        ' the first test still expects an empty error text with it present.
        For Each t As String In {"OrderTransaction", "PayDetail", "OrderDetail", "CommissionSaleStaff", "VSmart_OrderMaster", "SplitOrderTransaction", "RBSC_PaymentInfo", "BuzzBee_ManualVoidPayDetail", "Unknown"}
            ds.Tables.Add(t).Columns.AddRange({New DataColumn("TransactionID"), New DataColumn("ComputerID")})
        Next
        ' Only OrderTransaction gets rows, and they are the received keys. Sale 4/12 is never
        ' received, which is why "4/12" is what the tests expect to survive.
        For Each k As Integer() In {New Integer() {1, 11}, New Integer() {2, 11}, New Integer() {3, 12}}
            ds.Tables("OrderTransaction").Rows.Add(k(0), k(1))
        Next
        Return ds
    End Function

    ''' <summary>
    ''' Runs one deletion in its own transaction and commits it. If the call throws, Commit is
    ''' skipped and the Using block disposes the open transaction. errText is ByRef so the caller
    ''' sees what the call left in it.
    ''' </summary>
    Private Sub DeleteSale(ByVal ds As DataSet, ByVal suffix As String, ByVal dtAll As DataTable, ByRef errText As String)
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' The set's OrderTransaction table serves as the list of received sales, while the
            ' whole set names the tables to clear.
            ImportDataMySQL.DeleteSaleDataInAllTableAndCheckCopyTable(db.DBUtil, db.Conn, tr, ds.Tables("OrderTransaction"), ds, suffix, "OrderTransaction", dtAll, errText)
            tr.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub ReceivedSalesAreDeletedFromEverySaleTable()
        ' Starting from "x" lets the next assertion prove that a successful call resets the error
        ' text to empty.
        Dim errText As String = "x"
        DeleteSale(SeedSale(""), "", ListAllTableName(db.DBUtil, db.Conn), errText)
        Assert.Equal("", errText)
        For Each t As String In {"OrderTransaction", "PayDetail", "OrderDetail", "CommissionSaleStaff", "RBSC_PaymentInfo", "BuzzBee_ManualVoidPayDetail"}
            Assert.Equal("4/12", db.SaleKeys(t))
        Next
        Assert.Equal("4/12", db.SaleKeys("VSmart_OrderMaster", "POS_TransactionID", "POS_ComputerID"))
        Assert.Equal("4/12", db.SaleKeys("SplitOrderTransaction", "SplitTransactionID", "SplitComputerID"))
        Assert.Equal("1/11,4/12", db.SaleKeys("TransactionData_ForImport"))   ' only the copy mode clears the queue

        ' Seeding again puts the deleted sales 1, 2 and 3 back before the run with an emptied
        ' received list.
        Dim ds As DataSet = SeedSale("")
        ds.Tables("OrderTransaction").Clear()                         ' nothing received: nothing deleted
        DeleteSale(ds, "", ListAllTableName(db.DBUtil, db.Conn), errText)
        Assert.Equal("1/11,2/11,3/12,4/12", db.SaleKeys("OrderTransaction"))
    End Sub

    <Fact>
    Public Sub CopyModeMakesMissingCopyTablesAndDeletesThereOnly()
        ' The table list is taken before the copy tables are dropped, so it does not name them.
        ' The first copy-mode call therefore has to create all three, which the count below
        ' checks.
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        Dim errText As String = ""
        db.Exec("DROP TABLE IF EXISTS OrderTransaction0012, PayDetail0012, OrderDetail0012")
        ' Plain tables are seeded but the suffix is "0012", so the deletion goes to the newly made
        ' copy tables. It still clears the received 1/11 from TransactionData_ForImport.
        DeleteSale(SeedSale(""), "0012", dtAll, errText)
        ' MySQL returns COUNT(*) as a 64-bit integer, hence the Long literal 3L.
        Assert.Equal(3L, db.Scalar("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name IN ('OrderTransaction0012', 'PayDetail0012', 'OrderDetail0012')"))
        Assert.Equal("4/12", db.SaleKeys("TransactionData_ForImport"))

        Dim ds As DataSet = SeedSale("0012")
        DeleteSale(ds, "0012", dtAll, errText)
        Assert.Equal("4/12", db.SaleKeys("OrderTransaction0012"))
        Assert.Equal("4/12", db.SaleKeys("PayDetail0012"))
        ' The plain PayDetail keeps all four sales, because in copy mode the deletion reaches only
        ' the suffixed tables.
        Assert.Equal("1/11,2/11,3/12,4/12", db.SaleKeys("PayDetail"))
        Assert.Equal("4/12", db.SaleKeys("CommissionSaleStaff"))               ' kept without a copy
        Assert.Equal(0L, db.Scalar("SELECT COUNT(*) FROM TableNameForManageData"))

        ' A table the database lacks stops the import and is named in the error text.
        ds.Tables.Add("OrderTransactionBillDetail").Columns.AddRange({New DataColumn("TransactionID"), New DataColumn("ComputerID")})
        ' errText is a local captured by the lambda, so the ByRef chain through DeleteSale writes
        ' that same variable. The text set before the failing delete is still there after the
        ' exception.
        Assert.ThrowsAny(Of Exception)(Sub() DeleteSale(ds, "", dtAll, errText))
        Assert.Equal("Delete Sale Data From OrderTransactionBillDetail", errText)
    End Sub

    <Fact>
    Public Sub CopyModeImportWritesVSmartRowsIntoThePlainTables()
        ' A Property row with ImportDataToCopyTable = 1 turns on copy mode. The single
        ' TransferDataLog row describes the package that ExportTransferLogDetail reads next.
        db.Exec("DELETE FROM Property; INSERT INTO Property(ImportDataToCopyTable) VALUES (1); DELETE FROM ProductLevel; INSERT INTO ProductLevel(ProductLevelID) VALUES (1); " &
                "DELETE FROM VSmart_OrderMaster; DELETE FROM TransferDataLog; DELETE FROM TransferDataType; INSERT INTO TransferDataLog(LogID, GroupType, DataType, " &
                "FromShopID, DestinationShopID, StaffID, LogDateTime, IsFromLastUpdate, ResultCode, FileName) VALUES (1, 1, 12, 7, 1, 0, NOW(), 1, 1, '')")
        ' The arguments 1, 12 and 7 match the seeded log row's LogID, DataType and FromShopID.
        Dim ds As DataSet = ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, 1, 12, 7, 0, ProgramFor.Branch, ManageDataTypeMode.NormalMode)
        ds.Tables.Add("OrderTransaction").Merge(db.Shape("OrderTransaction", New Object() {"TransactionID", 1, "ComputerID", 71, "ShopID", 7}))
        ds.Tables.Add("VSmart_OrderMaster").Merge(db.Shape("VSmart_OrderMaster", New Object() {"POS_TransactionID", 1, "POS_ComputerID", 71}))
        ' The transfer-log temp table is made right before each import, as the deposit test below
        ' also does.
        ManageTransferLogMySQL.CreateTransferLogTempForCurrentImport(db.DBUtil, db.Conn)
        Dim r As String = ""
        ' r is passed ByRef and doubles as the assertion message, so a failed import shows its own
        ' text.
        Assert.True(UpdateDataSetInToDatabase(db.Conn, "", ds, ProgramFor.HeadQuarter, 0, 0, False, False, r), r)
        ' VSmart_OrderMaster was emptied at the start, so the 1/71 row can only have come from
        ' this import, even with copy mode on.
        Assert.Equal("1/71", db.SaleKeys("VSmart_OrderMaster", "POS_TransactionID", "POS_ComputerID"))
    End Sub

    <Fact>
    Public Sub AReSentDepositPackageReplacesItsCommentLinks()
        ' No Property row is seeded here. The comment links start empty so that a duplicate from
        ' the second send would show.
        db.Exec("DELETE FROM Property; DELETE FROM ProductLevel; INSERT INTO ProductLevel(ProductLevelID) VALUES (1); DELETE FROM DepositOrderCommentDetailLink; " &
                "DELETE FROM TransferDataLog; INSERT INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, StaffID, LogDateTime, " &
                "IsFromLastUpdate, ResultCode, FileName) VALUES (2, 1, 12, 7, 1, 0, NOW(), 1, 1, '')")
        ' The same package is built and imported twice. The single 5/71 link expected afterwards
        ' shows the second import replaced the first send's links rather than adding to them.
        For Each sent As Integer In {1, 2}
            Dim ds As DataSet = ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, 2, 12, 7, 0, ProgramFor.Branch, ManageDataTypeMode.NormalMode)
            ds.Tables.Add("DepositTransaction_New").Merge(db.Shape("DepositTransaction", New Object() {"TransactionID", 5, "ComputerID", 71, "ShopID", 7}))
            ds.Tables.Add("DepositOrderCommentDetailLink").Merge(db.Shape("DepositOrderCommentDetailLink", New Object() {"TransactionID", 5, "ComputerID", 71}))
            ManageTransferLogMySQL.CreateTransferLogTempForCurrentImport(db.DBUtil, db.Conn)
            Dim r As String = ""
            Assert.True(UpdateDataSetInToDatabase(db.Conn, "", ds, ProgramFor.HeadQuarter, 0, 0, False, False, r), r)
        Next
        Assert.Equal("5/71", db.SaleKeys("DepositOrderCommentDetailLink"))
    End Sub

    <Fact>
    Public Sub EndDayRowsOfTheReceivedDatesAreReplaced()
        ' Level 1 has three days, the last one ended, and level 2 has one day. Every row starts
        ' with TotalReceipt 1.
        db.Seed("SessionEndDayDetail", "ProductLevelID, SessionDate, IsEndDay, TotalReceipt", "(1,'2024-05-01',0,1),(1,'2024-05-02',0,1),(1,'2024-05-03',1,1),(2,'2024-05-01',0,1)")
        ' The received rows are all rows before level 1's ended third day: level 1's first two
        ' days and level 2's day, each then set to TotalReceipt 9.
        Dim received As DataTable = db.List("SELECT * FROM SessionEndDayDetail WHERE SessionDate < '2024-05-03' ORDER BY ProductLevelID, SessionDate")
        For Each r As DataRow In received.Rows
            r("TotalReceipt") = 9
        Next
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateSessionEndDayDetailIntoDatabase(db.DBUtil, db.Conn, tr, received, "SessionEndDayDetail", False, "")
            ' An empty clone with the same columns must leave the table unchanged.
            ImportDataMySQL.UpdateSessionEndDayDetailIntoDatabase(db.DBUtil, db.Conn, tr, received.Clone(), "SessionEndDayDetail", False, "")
            tr.Commit()
        End Using
        Assert.Equal("1 2024-05-01 9,1 2024-05-02 9,1 2024-05-03 1,2 2024-05-01 9",
                     db.Scalar("SELECT GROUP_CONCAT(ProductLevelID, ' ', SessionDate, ' ', TotalReceipt ORDER BY ProductLevelID, SessionDate) FROM SessionEndDayDetail"))

        ' A terminal's end day clears the shop's day and replaces only that terminal's row.
        db.Seed("SessionTerminalEndDayDetail", "ProductLevelID, SessionDate, IsEndDay, FromComputerID", "(1,'2024-05-02',0,12),(1,'2024-05-02',0,13)")
        ' Only terminal 12's row is received, now marked ended. Terminal 13's row for the same day
        ' is not received.
        Dim terminal As DataTable = db.List("SELECT * FROM SessionTerminalEndDayDetail WHERE FromComputerID = 12")
        terminal.Rows(0)("IsEndDay") = 1
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateSessionEndDayDetailIntoDatabase(db.DBUtil, db.Conn, tr, terminal, "SessionTerminalEndDayDetail", False, "")
            tr.Commit()
        End Using
        ' Terminal 12's row is replaced with IsEndDay 1, and terminal 13 stays at 0.
        Assert.Equal("12:1,13:0", db.Scalar("SELECT GROUP_CONCAT(FromComputerID, ':', IsEndDay ORDER BY FromComputerID) FROM SessionTerminalEndDayDetail"))
        ' Level 1's second day is gone from SessionEndDayDetail, while the first and third days
        ' remain.
        Assert.Equal("2024-05-01,2024-05-03", db.Scalar("SELECT GROUP_CONCAT(SessionDate ORDER BY SessionDate) FROM SessionEndDayDetail WHERE ProductLevelID = 1"))
    End Sub

    <Fact>
    Public Sub ReceivedDepositsNotNewerThanTheDatabaseAreDropped()
        ' Both stored deposits carry the same 10:00 update time, which the received copies are
        ' compared against.
        db.Seed("DepositTransaction", "TransactionID, ComputerID, ShopID, UpdateDate", "(1,11,1,'2024-05-01 10:00'),(2,11,1,'2024-05-01 10:00')")
        Dim ds As New DataSet
        Dim head As DataTable = ds.Tables.Add("DepositTransaction_New")
        head.Merge(db.List("SELECT TransactionID, ComputerID, UpdateDate FROM DepositTransaction"))
        head.Rows(0)("UpdateDate") = #5/1/2024 9:00:00 AM#      ' older than the database
        head.Rows(1)("UpdateDate") = #5/1/2024 11:00:00 AM#     ' newer
        head.Rows.Add(3, 11)                                     ' new
        ' The detail table holds deposits 1 and 2 only, so it shows whether a dropped header takes
        ' its details with it.
        ds.Tables.Add("DepositOrderDetail").Merge(db.List("SELECT TransactionID, ComputerID FROM DepositTransaction"))

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' The header table is passed together with its whole set, so dropping a header can
            ' also remove that deposit's rows from the set's other tables.
            ImportDataMySQL.CheckAndRemoveDepositThatNotToBeUpdate(db.DBUtil, db.Conn, tr, ds.Tables("DepositTransaction_New"), ds, 1)
            ImportDataMySQL.CheckAndRemoveDepositThatNotToBeUpdate(db.DBUtil, db.Conn, tr, head.Clone(), ds, 1)   ' no deposits
            tr.Commit()
        End Using
        ' Deposit 1 is older than the stored row and is dropped. Deposit 2 is newer and deposit 3
        ' is not in the database, so both stay in the DataTable.
        Assert.Equal("2,3", String.Join(",", From r As DataRow In head.Rows Select r("TransactionID")))
        ' Deposit 1's detail row left together with its header.
        Assert.Equal("2", String.Join(",", From r As DataRow In ds.Tables("DepositOrderDetail").Rows Select r("TransactionID")))
    End Sub

    <Fact>
    Public Sub TerminalEndDayAddsTheShopDayUnderACommaCulture_AndChecksKeepTheCallersTransaction()
        db.Seed("SessionEndDayDetail", "ProductLevelID", "")
        db.Seed("SessionTerminalEndDayDetail", "ProductLevelID, SessionDate, IsEndDay, EndDayStaffID, EndDayComputerID, FromComputerID", "(1,'2024-05-01',1,5,11,11)")
        ' Two status-2 sales on the terminal's day, with receipts 10.25 and 2.25, give the
        ' expected TotalReceipt 2 and TotalPayPrice 12.5.
        db.Seed("OrderTransaction", "TransactionID, ComputerID, ShopID, SaleDate, ReceiptID, TransactionStatusID, ReceiptPayPrice", "(1,11,1,'2024-05-01',1,2,10.25),(2,11,1,'2024-05-01',2,2,2.25)")
        Dim terminal As DataTable = db.List("SELECT * FROM SessionTerminalEndDayDetail")
        ' Each step runs in a transaction supplied by RolledBack. True is expected for the end-day
        ' insert, the end-day check and the deposit check alike.
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.InsertSessionEndDayDetailFromTerminalEndDay(db.DBUtil, db.Conn, tr, terminal, False, "")))
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CheckAndRemoveSessionEndDayDetailThatNotToBeUpdate(db.DBUtil, db.Conn, tr, terminal.Copy(), 1)))
        Dim ds As New DataSet
        ds.Tables.Add("DepositTransaction").Merge(db.List("SELECT 1 AS TransactionID, 11 AS ComputerID, NOW() AS UpdateDate"))
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CheckAndRemoveDepositThatNotToBeUpdate(db.DBUtil, db.Conn, tr, ds.Tables(0), ds, 1)))

        ' Runs without a transaction under InCommaCulture. The expected 12.5000 shows that 10.25 +
        ' 2.25 is stored with its decimal point intact.
        InCommaCulture(Sub() ImportDataMySQL.InsertSessionEndDayDetailFromTerminalEndDay(db.DBUtil, db.Conn, Nothing, terminal, False, ""))
        Assert.Equal("2 12.5000", db.Scalar("SELECT CONCAT(TotalReceipt, ' ', TotalPayPrice) FROM SessionEndDayDetail"))
    End Sub
End Class
