' Transaction history logs, exported per shop and date range and replaced by key at the receiver.
Public Class TransactionHistoryTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' One TestDatabase serves the whole class, so FillHistory deletes before inserting.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    ' Table, shop/computer column, date column; the last five are optional tables.
    Private Shared ReadOnly HistoryTables As String(,) = {
        {"HistoryOfChangeDetailSubmitOrder", "ComputerID", "ChangeDateTime"}, {"HistoryOfMoveOrderDetail", "ComputerID", "MoveDateTime"},
        {"HistoryOfMoveTable", "ComputerID", "MoveDateTime"}, {"HistoryOfPrintBillDetail", "ComputerID", "PrintDateTime"},
        {"HistoryOfRePrintOrderDetail", "ComputerID", "RePrintDateTime"}, {"HistoryOfFeatureOnComputer", "ProductLevelID", "HistoryDateTime"},
        {"HistoryOfPrintCashOutBillDetail", "ComputerID", "PrintDateTime"}, {"HistoryOfCreateTransactionFromVoidTransaction", "ComputerID", "CreateDateTime"},
        {"ReasonOrderDetail", "ComputerID", "HistoryDateTime"}, {"HistoryOfCreateCouponVoucher", "ProductLevelID", "CreateDateTime"},
        {"HistoryOfChangePromotionDetail", "ComputerID", "ChangeDateTime"}, {"HistoryOfSkipCalculateSCDetail", "ComputerID", "ChangeDateTime"},
        {"BuffetChangeTimeHistory", "ProductLevelID", "ChangeDateTime"}, {"HistoryOfManualSearchMember", "ProductLevelID", "SearchDateTime"},
        {"HistoryOfEditFullTaxInvoice", "FullTaxInvoiceComputerID", "HistoryDateTime"}}

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>Shop 3 has computers 11 and 12, shop 4 computer 21. Each table gets rows in March 2024, one in February.</summary>
    Private Sub FillHistory()
        ' TransferDataLog is emptied so that a date-less export finds only the log rows a test
        ' adds itself. ComputerAccess maps computers 11 and 12 to shop 3 and computer 21 to shop
        ' 4.
        db.Exec("DELETE FROM ComputerAccess; DELETE FROM TransferDataLog; INSERT INTO ComputerAccess (ComputerID, ProductLevelID) VALUES (11,3),(12,3),(21,4)")
        For t As Integer = 0 To HistoryTables.GetLength(0) - 1
            ' Tables keyed by ProductLevelID store the shop id directly, so their rows use shops 3
            ' and 4 instead of computer ids. Each table gets March rows, one February row and one
            ' row of the other shop.
            Dim values As String = If(HistoryTables(t, 1) = "ProductLevelID",
                                      "(3,1,'2024-03-05'),(3,3,'2024-02-01'),(4,4,'2024-03-05')",
                                      "(11,1,'2024-03-05'),(12,2,'2024-03-06'),(11,3,'2024-02-01'),(21,4,'2024-03-05')")
            ' The values follow the column order of shop or computer, then HistoryID, then the
            ' date.
            db.Exec("DELETE FROM " & HistoryTables(t, 0) & "; INSERT INTO " & HistoryTables(t, 0) & " (" & HistoryTables(t, 1) & ", HistoryID, " &
                    HistoryTables(t, 2) & ") VALUES " & values)
        Next
    End Sub

    <Fact>
    Public Sub ExportTransactionHistorySet_GivesTheShopsHistoryOfTheRange()
        FillHistory()
        ' SHOW TABLE STATUS returns every table with a Name column, and it serves as the table
        ' list that gates the optional tables.
        Dim allTables As DataTable = db.List("SHOW TABLE STATUS")
        Dim ds As DataSet = ExportDataMySQL.ExportTransactionHistorySet(db.DBUtil, db.Conn, New DataSet, "'2024-03-01'", "'2024-03-31'", 3, 1, allTables,
                                                                       ManageDataTypeMode.NormalMode)
        For t As Integer = 0 To HistoryTables.GetLength(0) - 1
            ' For shop 3 in March, computers 11 and 12 give HistoryIDs 1 and 2. HistoryID 3 is
            ' dropped for its February date and HistoryID 4 because it belongs to shop 4, which
            ' leaves "11-1,12-2", or "3-1" for tables keyed by shop.
            Dim expected As String = If(HistoryTables(t, 1) = "ProductLevelID", "3-1", "11-1,12-2")
            Assert.Equal(HistoryTables(t, 0) & ": " & expected, HistoryTables(t, 0) & ": " & Keys(ds.Tables(HistoryTables(t, 0)), HistoryTables(t, 1), "HistoryID"))
        Next

        ' Optional tables absent from the table list are left out; a shop without computers gets empty tables.
        Dim without As DataTable = db.List("SHOW TABLE STATUS WHERE Name NOT IN ('HistoryOfChangePromotionDetail', 'HistoryOfSkipCalculateSCDetail', " &
                                           "'BuffetChangeTimeHistory', 'HistoryOfManualSearchMember', 'HistoryOfEditFullTaxInvoice')")
        ' Shop 5 has no ComputerAccess rows, so every table comes back empty rather than missing.
        ds = ExportDataMySQL.ExportTransactionHistorySet(db.DBUtil, db.Conn, New DataSet, "'2024-03-01'", "'2024-03-31'", 5, 1, without, ManageDataTypeMode.NormalMode)
        ' With five optional tables removed from the list, 15 tables become 10.
        Assert.Equal(10, ds.Tables.Count)
        For Each dt As DataTable In ds.Tables
            Assert.Equal(0, dt.Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub ExportTransactionHistorySet_WithoutDates_StartsAtTheLastTransfer()
        FillHistory()
        ' Only the first log row (DataType 21, IsFromLastUpdate 1, 6 March) can be the start.
        ' Either April row would have excluded every March row.
        db.Exec("INSERT INTO TransferDataLog (DataType, FromShopID, DestinationShopID, GroupType, ResultCode, IsFromLastUpdate, LogDateTime) VALUES " &
                "(21, 3, 1, 1, 2, 1, '2024-03-06 00:00:00'), (21, 3, 1, 1, 2, 0, '2024-04-01 00:00:00'), (12, 3, 1, 1, 2, 1, '2024-04-01 00:00:00')")
        Dim ds As DataSet = ExportDataMySQL.ExportTransactionHistorySet(db.DBUtil, db.Conn, New DataSet, "", "", 3, 1, db.List("SHOW TABLE STATUS"),
                                                                       ManageDataTypeMode.NormalMode)
        ' Computer 12's row dated exactly 2024-03-06 00:00 is kept, so the start is inclusive. The
        ' 5 March rows fall before it.
        Assert.Equal("12-2", Keys(ds.Tables("HistoryOfMoveTable"), "ComputerID", "HistoryID"))
        Assert.Equal("12-2", Keys(ds.Tables("HistoryOfChangeDetailSubmitOrder"), "ComputerID", "HistoryID"))
    End Sub

    <Fact>
    Public Sub UpdateTransactionHistoryIntoDatabase_ReplacesTheReceivedKeysPerComputer()
        ' The received rows are written and read back so that they carry the real table shape.
        ' They are (11,1), (12,1) and (12,2), all dated March.
        db.Exec("DELETE FROM HistoryOfMoveTable; INSERT INTO HistoryOfMoveTable (ComputerID, HistoryID, MoveDateTime) VALUES " &
                "(11,1,'2024-03-05'),(12,1,'2024-03-05'),(12,2,'2024-03-05')")
        Dim received As DataTable = db.List("SELECT * FROM HistoryOfMoveTable ORDER BY ComputerID, HistoryID")
        ' The receiver then holds January rows, including (11,5) and (21,1), which are not among
        ' the received keys.
        db.Exec("DELETE FROM HistoryOfMoveTable; INSERT INTO HistoryOfMoveTable (ComputerID, HistoryID, MoveDateTime) VALUES " &
                "(11,1,'2024-01-01'),(11,5,'2024-01-01'),(12,1,'2024-01-01'),(21,1,'2024-01-01')")

        Using tran As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateTransactionHistoryIntoDatabase(db.DBUtil, db.Conn, tran, received, "HistoryOfMoveTable", "HistoryID", "ComputerID", False, "h.zip")
            ' An empty received table changes nothing.
            ImportDataMySQL.UpdateTransactionHistoryIntoDatabase(db.DBUtil, db.Conn, tran, received.Clone(), "HistoryOfMoveTable", "HistoryID", "ComputerID", False, "h.zip")
            tran.Commit()
        End Using

        ' Month 3 marks received rows. (11,1) and (12,1) were replaced and (12,2) was added, while
        ' (11,5) and computer 21's row stay in January.
        Assert.Equal("11-1-3,11-5-1,12-1-3,12-2-3,21-1-1",
                     Keys(db.List("SELECT ComputerID, HistoryID, MONTH(MoveDateTime) AS M FROM HistoryOfMoveTable ORDER BY ComputerID, HistoryID"), "ComputerID", "HistoryID", "M"))
    End Sub

End Class
