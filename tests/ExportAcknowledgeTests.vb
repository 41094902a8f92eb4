' On HQ's acknowledgement the source marks exactly the exported rows and stamps the times.
Public Class ExportAcknowledgeTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Shared database fixture that xUnit hands in once for the whole class through IClassFixture,
    ''' so both tests use the same database and connection.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>
    ''' Seeds the rows and returns a query that lists the key tuples of the rows meeting the marked
    ''' condition, ordered by the keys. Keys within a row are joined with '-' and rows with ','; for
    ''' example, with keys "ComputerID, TransactionID" and marked rows (11,1) and (11,2), the result
    ''' is "11-1,11-2". The columns and the condition are pasted into the SQL, so they must be plain
    ''' SQL text.
    ''' </summary>
    Private Function Seed(ByVal table As String, ByVal cols As String, ByVal values As String, ByVal marked As String) As String
        db.Seed(table, cols, values)
        Return "SELECT IFNULL(GROUP_CONCAT(CONCAT_WS('-', " & cols & ") ORDER BY " & cols & "), '') FROM " & table & " WHERE " & marked
    End Function

    <Fact>
    Public Sub ExportedRowsAreMarkedOnTheirOneTwoOrMoreKeys()
        ' TransactionID 2 exists on both computer 11 and computer 12, so a mark that matched on
        ' TransactionID alone would also hit 12-2.
        Dim sales As String = Seed("OrderTransaction", "ComputerID, TransactionID", "(11,1),(11,2),(12,3),(12,2),(12,4)", "AlreadyExportToHQ = 1")
        Dim deposits As String = Seed("DepositTransaction", "ComputerID, TransactionID", "(11,1),(12,2)", "AlreadyExportToHQ = 1")
        Dim members As String = Seed("Members", "MemberID", "(1),(2),(3)", "AlreadyExportToHQ = 1")
        Dim topups As String = Seed("PrepaidCardTopupDetail", "CardProductLevelID, CardID, ComputerID, TransactionID", "(1,100,11,1),(1,100,11,2),(1,101,11,1),(2,100,11,1),(1,100,12,1)", "AlreadyExportToHQ = 1")
        ' The filter keeps 11-1, 11-2 and 12-3. For 12-3, the test "ComputerID = 12 AND
        ' TransactionID <> 3" is false, and NOT makes it true. The rows 12-2 and 12-4 are dropped.
        Dim exported As DataTable = db.List("SELECT * FROM OrderTransaction WHERE NOT (ComputerID = 12 AND TransactionID <> 3) ORDER BY ComputerID, TransactionID")
        Dim keys() As String = {"CardProductLevelID", "CardID", "ComputerID", "TransactionID"}
        ' Selects the three rows with level 1 and computer 11. The excluded rows (2,100,11,1) and
        ' (1,100,12,1) each differ from a selected row in one key only, so marking must match all
        ' four keys.
        Dim exportedTopups As DataTable = db.List("SELECT * FROM PrepaidCardTopupDetail WHERE CardProductLevelID = 1 AND ComputerID = 11 ORDER BY CardID, TransactionID")
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' The same exported OrderTransaction rows are applied to DepositTransaction at 28.
            ' Deposit 12-2 shares its TransactionID with 11-2 and its ComputerID with 12-3, but
            ' not the pair, so only 11-1 may be marked there.
            ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(db.DBUtil, db.Conn, tr, exported, 1, "ComputerID", "TransactionID", "AlreadyExportToHQ", "OrderTransaction")
            ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(db.DBUtil, db.Conn, tr, exported, 1, "ComputerID", "TransactionID", "AlreadyExportToHQ", "DepositTransaction")
            ImportDataMySQL.SetAlreadyExportToHQInDatabase(db.DBUtil, db.Conn, tr, db.List("SELECT * FROM Members WHERE MemberID <> 2"), 1, "MemberID", "Members")
            ImportDataMySQL.SetAlreadyExportToHQInDatabaseForMoreThan2KeyTable(db.DBUtil, db.Conn, tr, exportedTopups, 1, keys, "AlreadyExportToHQ", "PrepaidCardTopupDetail")
            ' Nothing exported: nothing marked, not even in a table that does not exist.
            Assert.Equal(0, ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(db.DBUtil, db.Conn, tr, exported.Clone(), 1, "ComputerID", "TransactionID", "AlreadyExportToHQ", "NoSuchTable"))
            ' The cloned table has OrderTransaction's columns and no rows, and has no MemberID
            ' column. The expected 0 shows that an empty input is handled before the key or table
            ' name is used.
            Assert.Equal(0, ImportDataMySQL.SetAlreadyExportToHQInDatabase(db.DBUtil, db.Conn, tr, exported.Clone(), 1, "MemberID", "NoSuchTable"))
            Assert.Equal(0, ImportDataMySQL.SetAlreadyExportToHQInDatabaseForMoreThan2KeyTable(db.DBUtil, db.Conn, tr, exportedTopups.Clone(), 1, keys, "AlreadyExportToHQ", "NoSuchTable"))
            ' Every call above runs in this one transaction; the assertions below read the
            ' committed result.
            tr.Commit()
        End Using
        Assert.Equal("11-1,11-2,12-3", db.Scalar(sales))
        Assert.Equal("11-1", db.Scalar(deposits))
        Assert.Equal("1,3", db.Scalar(members))
        Assert.Equal("1-100-11-1,1-100-11-2,1-101-11-1", db.Scalar(topups))
    End Sub

    <Fact>
    Public Sub AutoExportTimesAreStampedForTheShopAndTheLog()
        ' The marked condition "1" selects every row, so the query returns the whole table.
        Dim shops As String = Seed("UpdateWebServiceDateTime", "ShopID, UpdateDate", "(1,'2024-01-01'),(2,'2024-01-01')", "1")
        Dim logs As String = Seed("TransferDataLogForAutoExportToHQ", "LogID, FromShopID", "(5,1),(5,2),(6,1)", "ImportDateTime = '2024-05-01 10:05'")
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateAutoExportToHQDateTime(db.DBUtil, db.Conn, tr, 1, "'2024-05-01 10:00:00'")
            ' Shop 3 has no row; the expected result at 53 shows that this call adds one with the
            ' given time.
            ImportDataMySQL.UpdateAutoExportToHQDateTime(db.DBUtil, db.Conn, tr, 3, "'2024-05-01 10:00:00'")
            ImportDataMySQL.UpdateImportTimeInTransferLogForAutoExportToHQ(db.DBUtil, db.Conn, tr, 5, 1, "'2024-05-01 10:05:00'")
            tr.Commit()
        End Using
        ' Shop 2 keeps its seeded date; only shops 1 and 3 carry the new time.
        Assert.Equal("1-2024-05-01 10:00:00,2-2024-01-01 00:00:00,3-2024-05-01 10:00:00", db.Scalar(shops))
        ' Only (5,1) is stamped. (5,2) has the same LogID from another shop, and (6,1) is the same
        ' shop with another LogID, so both key values must match.
        Assert.Equal("5-1", db.Scalar(logs))
    End Sub
End Class
