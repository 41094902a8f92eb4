Imports pRoMiSe_ManageData_Class.ExportDataMySQL

''' <summary>
''' Job 18: importing sale transactions; the received transactions' old rows are deleted from every
''' sale table (copy tables made when missing), end-day rows replaced, older deposits dropped.
''' </summary>
Public Class Job18Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        GlobalVariable.LoginComputerID = 918
    End Sub

    Private Sub Clear(ParamArray tables() As String)
        For Each t As String In tables
            db.Exec("DELETE FROM " & t)
        Next
    End Sub

    Private Function Keys(ByVal table As String, Optional ByVal t As String = "TransactionID", Optional ByVal c As String = "ComputerID") As String
        Return CStr(db.Scalar("SELECT IFNULL(GROUP_CONCAT(" & t & ", '/', " & c & " ORDER BY " & t & "), '') FROM " & table))
    End Function

    ' Transactions 1, 2 (computer 11) and 3 (computer 12) are received; 4 (computer 12) is not.
    Private Function SeedSale(ByVal suffix As String) As DataSet
        For Each t As String In {"OrderTransaction" & suffix, "PayDetail" & suffix, "OrderDetail" & suffix, "CommissionSaleStaff"}
            db.Exec("DELETE FROM " & t)
            db.Exec("INSERT INTO " & t & "(TransactionID, ComputerID) VALUES (1,11),(2,11),(3,12),(4,12)")
        Next
        Clear("VSmart_OrderMaster", "SplitOrderTransaction", "TransactionData_ForImport")
        db.Exec("INSERT INTO VSmart_OrderMaster(POS_TransactionID, POS_ComputerID) VALUES (1,11),(3,12),(4,12)")
        db.Exec("INSERT INTO SplitOrderTransaction(SplitTransactionID, SplitComputerID) VALUES (2,11),(4,12)")
        db.Exec("INSERT INTO TransactionData_ForImport(TransactionID, ComputerID) VALUES (1,11),(4,12)")
        Dim ds As New DataSet
        For Each t As String In {"OrderTransaction", "PayDetail", "OrderDetail", "CommissionSaleStaff", "VSmart_OrderMaster", "SplitOrderTransaction", "Unknown"}
            Dim dt As DataTable = db.List("SELECT 0 AS TransactionID, 0 AS ComputerID LIMIT 0")
            dt.TableName = t
            ds.Tables.Add(dt)
        Next
        For Each k As Integer() In {New Integer() {1, 11}, New Integer() {2, 11}, New Integer() {3, 12}}
            ds.Tables("OrderTransaction").Rows.Add(k(0), k(1))
        Next
        Return ds
    End Function

    Private Function DeleteSale(ByVal ds As DataSet, ByVal suffix As String, ByVal dtAll As DataTable, ByRef errText As String) As Integer
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteSaleDataInAllTableAndCheckCopyTable(db.DBUtil, db.Conn, tr, ds.Tables("OrderTransaction"), ds, suffix, "OrderTransaction", dtAll, errText)
            tr.Commit()
        End Using
    End Function

    <Fact>
    Public Sub ReceivedTransactionsAreDeletedFromEverySaleTable()
        Dim ds As DataSet = SeedSale("")
        Dim errText As String = "x"
        DeleteSale(ds, "", ListAllTableName(db.DBUtil, db.Conn), errText)
        Assert.Equal("", errText)
        For Each t As String In {"OrderTransaction", "PayDetail", "OrderDetail", "CommissionSaleStaff"}
            Assert.Equal("4/12", Keys(t))
        Next
        Assert.Equal("4/12", Keys("VSmart_OrderMaster", "POS_TransactionID", "POS_ComputerID"))
        Assert.Equal("4/12", Keys("SplitOrderTransaction", "SplitTransactionID", "SplitComputerID"))
        Assert.Equal("1/11,4/12", Keys("TransactionData_ForImport"))   ' only the copy mode clears the queue

        ' An empty received table deletes nothing.
        ds = SeedSale("")
        ds.Tables("OrderTransaction").Clear()
        DeleteSale(ds, "", ListAllTableName(db.DBUtil, db.Conn), errText)
        Assert.Equal("1/11,2/11,3/12,4/12", Keys("OrderTransaction"))
    End Sub

    <Fact>
    Public Sub CopyModeMakesMissingCopyTablesAndDeletesThereOnly()
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        Dim errText As String = ""
        db.Exec("DROP TABLE IF EXISTS OrderTransaction0012, PayDetail0012, OrderDetail0012")
        DeleteSale(SeedSale(""), "0012", dtAll, errText)
        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM OrderTransaction0012")))
        Assert.Equal(3L, CLng(db.Scalar("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name IN ('OrderTransaction0012', 'PayDetail0012', 'OrderDetail0012')")))
        Assert.Equal("4/12", Keys("TransactionData_ForImport"))

        Dim ds As DataSet = SeedSale("0012")
        DeleteSale(ds, "0012", dtAll, errText)
        Assert.Equal("4/12", Keys("OrderTransaction0012"))
        Assert.Equal("4/12", Keys("PayDetail0012"))
        Assert.Equal("1/11,2/11,3/12,4/12", Keys("PayDetail"))
        Assert.Equal("4/12", Keys("CommissionSaleStaff"))               ' no copy of this one
        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM TableNameForManageData")))

        ' A table the database lacks stops the import and is named in the error text.
        Dim bad As DataTable = db.List("SELECT 0 AS TransactionID, 0 AS ComputerID LIMIT 0")
        bad.TableName = "OrderTransactionBillDetail"
        ds.Tables.Add(bad)
        Assert.ThrowsAny(Of Exception)(Sub() DeleteSale(ds, "", dtAll, errText))
        Assert.Equal("Delete Sale Data From OrderTransactionBillDetail", errText)
    End Sub

    <Fact>
    Public Sub EndDayRowsOfTheReceivedDatesAreReplaced()
        Clear("SessionEndDayDetail", "SessionTerminalEndDayDetail", "OrderTransaction")
        db.Exec("INSERT INTO SessionEndDayDetail(ProductLevelID, SessionDate, IsEndDay, TotalReceipt) VALUES " &
                "(1,'2024-05-01',0,1),(1,'2024-05-02',0,1),(1,'2024-05-03',1,1),(2,'2024-05-01',0,1)")
        Dim received As DataTable = db.List("SELECT * FROM SessionEndDayDetail WHERE SessionDate < '2024-05-03' ORDER BY ProductLevelID, SessionDate")
        For Each r As DataRow In received.Rows
            r("IsEndDay") = 1
            r("TotalReceipt") = 9
        Next
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateSessionEndDayDetailIntoDatabase(db.DBUtil, db.Conn, tr, received, "SessionEndDayDetail", False, "")
            ImportDataMySQL.UpdateSessionEndDayDetailIntoDatabase(db.DBUtil, db.Conn, tr, received.Clone(), "SessionEndDayDetail", False, "")
            tr.Commit()
        End Using
        Assert.Equal("1 2024-05-01 9,1 2024-05-02 9,1 2024-05-03 1,2 2024-05-01 9",
                     CStr(db.Scalar("SELECT GROUP_CONCAT(ProductLevelID, ' ', SessionDate, ' ', TotalReceipt ORDER BY ProductLevelID, SessionDate) FROM SessionEndDayDetail")))

        ' A terminal's end day replaces that terminal's row and rebuilds the shop's day from the sales.
        db.Exec("INSERT INTO SessionTerminalEndDayDetail(ProductLevelID, SessionDate, IsEndDay, FromComputerID, EndDayComputerID, EndDayStaffID) VALUES " &
                "(1,'2024-05-01',0,12,12,5),(1,'2024-05-01',1,13,13,5)")
        db.Exec("INSERT INTO OrderTransaction(TransactionID, ComputerID, ShopID, SaleDate, ReceiptID, TransactionStatusID, ReceiptPayPrice) VALUES " &
                "(1,12,1,'2024-05-01',1,2,10),(2,13,1,'2024-05-01',2,2,20),(3,13,1,'2024-05-01',0,2,40)")
        Dim terminal As DataTable = db.List("SELECT * FROM SessionTerminalEndDayDetail WHERE FromComputerID = 12")
        terminal.Rows(0)("IsEndDay") = 1
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateSessionEndDayDetailIntoDatabase(db.DBUtil, db.Conn, tr, terminal, "SessionTerminalEndDayDetail", False, "")
            ImportDataMySQL.InsertSessionEndDayDetailFromTerminalEndDay(db.DBUtil, db.Conn, tr, terminal, False, "")
            tr.Commit()
        End Using
        Assert.Equal(2L, CLng(db.Scalar("SELECT SUM(IsEndDay) FROM SessionTerminalEndDayDetail")))
        Dim day As DataTable = db.List("SELECT * FROM SessionEndDayDetail WHERE ProductLevelID = 1 AND SessionDate = '2024-05-01'")
        Assert.Equal(1, day.Rows.Count)
        Assert.Equal(2, CInt(day.Rows(0)("TotalReceipt")))
        Assert.Equal(30D, CDec(day.Rows(0)("TotalPayPrice")))
    End Sub

    <Fact>
    Public Sub ReceivedDepositsNotNewerThanTheDatabaseAreDropped()
        Clear("DepositTransaction")
        db.Exec("INSERT INTO DepositTransaction(TransactionID, ComputerID, ShopID, UpdateDate) VALUES (1,11,1,'2024-05-01 10:00'),(2,11,1,'2024-05-01 10:00')")
        Dim ds As New DataSet
        Dim head As DataTable = db.List("SELECT * FROM DepositTransaction LIMIT 0")
        head.TableName = "DepositTransaction_New"
        head.Rows.Add(1, 11, Nothing, Nothing, Nothing, 1)
        head.Rows.Add(2, 11, Nothing, Nothing, Nothing, 1)
        head.Rows.Add(3, 11, Nothing, Nothing, Nothing, 1)
        head.Rows(0)("UpdateDate") = #5/1/2024 9:00:00 AM#     ' older than the database
        head.Rows(1)("UpdateDate") = #5/1/2024 11:00:00 AM#    ' newer
        ds.Tables.Add(head)
        Dim detail As DataTable = db.List("SELECT * FROM DepositOrderDetail LIMIT 0")
        detail.TableName = "DepositOrderDetail"
        detail.Rows.Add(11, 1)
        detail.Rows.Add(11, 2)
        ds.Tables.Add(detail)

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.CheckAndRemoveDepositThatNotToBeUpdate(db.DBUtil, db.Conn, tr, ds.Tables("DepositTransaction_New"), ds, 1)
            ImportDataMySQL.CheckAndRemoveDepositThatNotToBeUpdate(db.DBUtil, db.Conn, tr, head.Clone(), ds, 1)   ' no deposits
            tr.Commit()
        End Using
        Assert.Equal("2,3", String.Join(",", From r As DataRow In ds.Tables("DepositTransaction_New").Rows Select CStr(r("TransactionID"))))
        Assert.Equal("2", String.Join(",", From r As DataRow In ds.Tables("DepositOrderDetail").Rows Select CStr(r("TransactionID"))))
    End Sub
End Class
