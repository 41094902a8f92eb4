' Configuration export to the database of each terminal (feature check, the shop's computers, mysqldump file).
Public Class TerminalExportTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' xUnit builds one TestDatabase for the whole class and hands it to every test, so each test
    ''' must reset the tables it reads instead of relying on an empty database.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>Shop 3 (feature 106 on): computers 11 (front), 12 (deleted), 13 (type 1); shop 4 (feature off): computer 21.</summary>
    Private Sub FillShops()
        ' The three tables are emptied before inserting because the fixture is shared. Property
        ' 106 is 1 for key 3 and 0 for key 4, while key 5 has only property 105. Computer 12 is
        ' marked deleted and computer 13 has ComputerType 1.
        db.Exec("DELETE FROM ProgramPropertyValue; DELETE FROM ComputerAccess; DELETE FROM ComputerName;" &
                "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,106,3,1), (1,106,4,0), (1,105,5,1);" &
                "INSERT INTO ComputerAccess (ComputerID, ProductLevelID) VALUES (11,3),(12,3),(13,3),(21,4),(31,5);" &
                "INSERT INTO ComputerName (ComputerID, ComputerType, Deleted) VALUES (11,0,0),(12,0,1),(13,1,0),(21,0,0),(31,0,0);")
    End Sub

    <Fact>
    Public Sub IsExportDataForDatabaseAtTerminal_OnlyForAComputerOfAShopWithTheFeatureOn()
        FillShops()
        ' Shop 3 has property 106 set to 1, and computer 11 is in shop 3 through ComputerAccess.
        Assert.True(ExportDataMySQL.IsExportDataForDatabaseAtTerminal(db.DBUtil, db.Conn, 3, 11))
        ' The feature is on for shop 3, but computer 21 belongs to shop 4, so the shop and
        ' computer pair must match.
        Assert.False(ExportDataMySQL.IsExportDataForDatabaseAtTerminal(db.DBUtil, db.Conn, 3, 21))
        Assert.False(ExportDataMySQL.IsExportDataForDatabaseAtTerminal(db.DBUtil, db.Conn, 4, 21))
        ' Shop 5 has only property 105, so it has no value for 106.
        Assert.False(ExportDataMySQL.IsExportDataForDatabaseAtTerminal(db.DBUtil, db.Conn, 5, 31))
        ' Shop 6 and computer 41 have no rows at all, and the result is False rather than an
        ' error.
        Assert.False(ExportDataMySQL.IsExportDataForDatabaseAtTerminal(db.DBUtil, db.Conn, 6, 41))
    End Sub

    <Fact>
    Public Sub GetAllComputerInShop_GivesTheShopsFrontComputersNotDeleted()
        FillShops()
        Dim dt As DataTable = ExportDataMySQL.GetAllComputerInShop(db.DBUtil, db.Conn, 3)
        ' Of shop 3's computers, 12 is dropped for Deleted = 1 and 13 for ComputerType 1, which
        ' leaves only 11.
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(11, CInt(dt.Rows(0)("ComputerID")))
        ' A shop with no ComputerAccess rows gives an empty table, not Nothing.
        Assert.Equal(0, ExportDataMySQL.GetAllComputerInShop(db.DBUtil, db.Conn, 6).Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportAllConfigTableToEachTerminalUsingMySQLDump_WritesADumpOfTheListedTables()
        FillShops()
        ' The trailing separator matters because the path assertion below joins the folder and the
        ' file name directly.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "terminalExport_" & db.Name) & Path.DirectorySeparatorChar
        Dim saved As String = GlobalVariable.strWriteDataDirectory
        ' The export writes under this global folder, so the old value is saved and restored in
        ' Finally for the other tests.
        GlobalVariable.strWriteDataDirectory = folder
        Try
            Dim dumpName As String = ""
            ' The tables are passed as one space-separated string, and dumpName is filled in by
            ' the call. The number 7 shows up zero-padded as "07" in the file name.
            Dim file As String = ExportDataMySQL.ExportAllConfigTableToEachTerminalUsingMySQLDump(db.DBUtil, db.Conn, TestDatabase.Host, db.Name, "",
                                                                                                   "ComputerName ProgramPropertyValue", 7, dumpName)
            Assert.Equal("AllConfigTable_07.sql", dumpName)
            Assert.Equal(folder & "AllConfigTable_07.sql", file)
            Dim text As String = IO.File.ReadAllText(file)
            Assert.Contains("DROP TABLE IF EXISTS `ComputerName`", text)
            Assert.Contains("INSERT INTO `ComputerName` VALUES", text)
            ' Computer 11's row has a fourth column that FillShops never sets, so it is dumped as
            ' NULL.
            Assert.Contains("(11,0,0,NULL)", text)
            Assert.Contains("INSERT INTO `ProgramPropertyValue`", text)
            ' ComputerAccess is not in the list, so the dump must not mention it even though it
            ' has rows.
            Assert.DoesNotContain("`ComputerAccess`", text)
        Finally
            GlobalVariable.strWriteDataDirectory = saved
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub TerminalImport_AFailureIsRolledBackAndAMissingPatchScriptIsNoSuccess()
        ' One log row for LogID 5 of shop 3, with ExportToComputerID 0, feeds the detail export
        ' below.
        db.Exec("DELETE FROM TransferDataToComputer_Log; INSERT INTO TransferDataToComputer_Log (ExportToComputerID, FromShopID, LogID, ExportDateTime) VALUES (0, 3, 5, NOW())")
        ' A dump name outside the Backup folder stops the import after its log rows are written.
        Dim ds As DataSet = ExportDataMySQL.ExportTransferDataToComputerLogDetail(db.DBUtil, db.Conn, New DataSet, 5, 3, "../x.sql")
        Dim r As String = ""
        Assert.False(UpdateEachTerminalDataInToDatabase(db.Conn, "f.zip", ds, 11, 0, r))
        ' Log rows for computer 11 were written before the failure, and none remain, so they were
        ' rolled back.
        Assert.Equal(0L, db.Scalar("SELECT COUNT(*) FROM TransferDataToComputer_Log WHERE ExportToComputerID = 11"))
        ' BeginTransaction succeeds only if the import left no transaction open on the connection,
        ' and the immediate Rollback changes no data.
        db.Conn.BeginTransaction().Rollback()

        Dim saved() As String = {GlobalVariable.IPAddress, GlobalVariable.DBName}
        ' RunPatchSQLScript takes its server and database from these globals, so they point at the
        ' test database until Finally.
        GlobalVariable.IPAddress = TestDatabase.Host : GlobalVariable.DBName = db.Name
        Try
            ' The script file does not exist, and the call returns False instead of throwing.
            Assert.False(RunningSQLScriptModule.RunPatchSQLScript(Path.Combine(Path.GetTempPath(), "missing_" & db.Name & ".sql"), 0))
        Finally
            GlobalVariable.IPAddress = saved(0) : GlobalVariable.DBName = saved(1)
        End Try
    End Sub

End Class
