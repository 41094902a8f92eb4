Imports pRoMiSe_ManageData_Class.ExportDataMySQL

' Sales received into the _ForImport copy tables are queued, then moved into the real tables up to a cut-off.
Public Class CopyTableImportTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' The fixture is shared by this class's tests; the sale tables and queue are cleared below
    ''' before the sales are inserted.
    ''' </summary>
    Private ReadOnly db As TestDatabase
    ''' <summary>
    ''' The suffix is appended to a sale table's name to form the name of its copy table.
    ''' </summary>
    Private Const Suffix As String = "_ForImport"

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    <Fact>
    Public Sub QueuedSalesUpToTheCutOffMoveIntoTheRealTables()
        Dim dtAll As DataTable = ListAllTableName(db.DBUtil, db.Conn)
        Dim names() As String = Nothing
        Dim errText As String = ""
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' The copy tables, as the first import in copy mode makes them.
            ImportDataMySQL.CheckAndCreateCopyOfSaleTransactionTable(db.DBUtil, db.Conn, tr, "OrderTransaction", Suffix, dtAll)
            ImportDataMySQL.CheckAndCreateCopyOfSaleTransactionTable(db.DBUtil, db.Conn, tr, "RBSC_PaymentInfo", Suffix, dtAll)
            ' This call passes "NOW()" to fill names with the sale tables being exported. Each of
            ' those tables then gets its own copy table, beside the two made above.
            ImportDataMySQL.ImportCopyTransaction_ExportTransactionAndCreateExportTableName(db.DBUtil, db.Conn, tr, "NOW()", Suffix, dtAll, names)
            For Each n As String In names
                ImportDataMySQL.CheckAndCreateCopyOfSaleTransactionTable(db.DBUtil, db.Conn, tr, n, Suffix, dtAll)
            Next
            tr.Commit()
        End Using
        ' The real tables and the queue table are emptied, so the assertions below only see what
        ' this test moves.
        For Each t As String In {"OrderTransaction", "PayDetail", "RBSC_PaymentInfo", "TransactionData_ForImport"}
            db.Exec("DELETE FROM " & t)
        Next
        db.Exec("INSERT INTO OrderTransaction" & Suffix & "(TransactionID, ComputerID, TotalPrice) VALUES (1,11,10),(2,12,20),(3,11,30)")
        db.Exec("INSERT INTO PayDetail" & Suffix & "(TransactionID, ComputerID) VALUES (1,11),(2,12),(3,11)")
        db.Exec("INSERT INTO RBSC_PaymentInfo" & Suffix & "(TransactionID, ComputerID) VALUES (1,11),(3,11)")

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            Dim received As DataTable = db.List("SELECT * FROM OrderTransaction" & Suffix & " ORDER BY TransactionID")
            ' An empty clone of the received table queues nothing and returns 0.
            Assert.Equal(0, ImportDataMySQL.ImportCopyTransaction_InsertTransactionDataForImport(db.DBUtil, db.Conn, tr, received.Clone(), "'2024-05-01 09:00'"))
            ' Removing the third row leaves sales 1 and 2, which are queued at the 10:00 stamp.
            ' Sale 3 is queued on its own at 12:00.
            received.Rows.RemoveAt(2)
            ImportDataMySQL.ImportCopyTransaction_InsertTransactionDataForImport(db.DBUtil, db.Conn, tr, received, "'2024-05-01 10:00'")
            ImportDataMySQL.ImportCopyTransaction_InsertTransactionDataForImport(db.DBUtil, db.Conn, tr, db.List("SELECT * FROM OrderTransaction" & Suffix & " WHERE TransactionID = 3"), "'2024-05-01 12:00'")
            ' At the 11:00 cut-off, 2 of the 3 queued sales are counted, because sale 3 is later.
            Assert.Equal(2, ImportDataMySQL.ImportCopyTransaction_TotalAllTransactionData(db.DBUtil, db.Conn, tr, "'2024-05-01 11:00'"))

            ' The export refills names, with OrderTransaction first, and returns only the two
            ' sales up to the cut-off.
            Dim ds As DataSet = ImportDataMySQL.ImportCopyTransaction_ExportTransactionAndCreateExportTableName(db.DBUtil, db.Conn, tr, "'2024-05-01 11:00'", Suffix, dtAll, names)
            Assert.Equal("OrderTransaction", names(0))
            Assert.Equal(2, ds.Tables("OrderTransaction").Rows.Count)
            ImportDataMySQL.ImportCopyTransaction_ImportTransactionAndOrderFromCopyTable(db.DBUtil, db.Conn, tr, "'2024-05-01 11:00'", names, Suffix, errText)
            ' The queue entries up to the cut-off are removed after the move, leaving sale 3
            ' queued.
            ImportDataMySQL.ImportCopyTransaction_DeleteAlreadyImportTransactionData(db.DBUtil, db.Conn, tr, "'2024-05-01 11:00'")
            tr.Commit()
        End Using
        Assert.Equal("1/11,2/12", db.SaleKeys("OrderTransaction"))
        ' 10 + 20 = 30. Sale 3's price of 30 stays in the copy table.
        Assert.Equal(30D, CDec(db.Scalar("SELECT SUM(TotalPrice) FROM OrderTransaction")))
        Assert.Equal("1/11,2/12", db.SaleKeys("PayDetail"))
        ' RBSC_PaymentInfo had copies of sales 1 and 3 only, so only sale 1 is moved.
        Assert.Equal("1/11", db.SaleKeys("RBSC_PaymentInfo"))
        Assert.Equal("3/11", db.SaleKeys("TransactionData_ForImport"))

        ' A missing copy table stops the move and is named in the error text.
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' PayDetail comes before NoSuchSale in the list. The call must throw, leaving errText
            ' naming the missing copy table.
            Assert.ThrowsAny(Of Exception)(Sub() ImportDataMySQL.ImportCopyTransaction_ImportTransactionAndOrderFromCopyTable(db.DBUtil, db.Conn, tr, "'2024-05-01 13:00'", {"PayDetail", "NoSuchSale"}, Suffix, errText))
        End Using
        Assert.Equal("Import Data From NoSuchSale" & Suffix, errText)
    End Sub
End Class
