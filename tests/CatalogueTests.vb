''' <summary>
''' The table list of the database and the table / feature checks.
''' </summary>
Public Class CatalogueTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    <Fact>
    Public Sub TableListIsFilledOnceADayAndAnswersIsTableExist()
        ' With the stored list empty, the next call builds it again.
        db.Exec("Delete From TableNameForManageData")
        Dim dt As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)
        ' The number of tables in the current schema, which the list must match.
        Dim tableCount As Integer = CInt(db.Scalar("Select Count(*) From information_schema.TABLES Where TABLE_SCHEMA = DATABASE()"))
        Assert.Equal(tableCount, dt.Rows.Count)
        ' Each stored row carries today's date, the stamp later calls check.
        Assert.Equal(tableCount, CInt(db.Scalar("Select Count(*) From TableNameForManageData Where UpdateDate = CURDATE()")))
        Assert.True(ExportDataMySQL.IsTableExist(dt, "ProductLevel"))
        Assert.True(ExportDataMySQL.IsTableExist(dt, "TableNameForManageData"))
        Assert.False(ExportDataMySQL.IsTableExist(dt, "NoSuchTable"))
        ' An empty list answers False rather than failing.
        Assert.False(ExportDataMySQL.IsTableExist(New DataTable, "ProductLevel"))
        ' This overload queries through the connection instead of a list.
        Assert.True(ExportDataMySQL.IsTableExist(db.DBUtil, db.Conn, "Products"))
        Assert.False(ExportDataMySQL.IsTableExist(db.DBUtil, db.Conn, "NoSuchTable"))

        ' A table made after today's list is not in it ...
        db.Exec("Create Table CatalogueExtra (ID int) ENGINE=InnoDB")
        ' The list stamped today is reused, so the new table is missing from it.
        Assert.False(ExportDataMySQL.IsTableExist(ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn), "CatalogueExtra"))
        ' ... and a list from an earlier day is made again.
        db.Exec("Update TableNameForManageData Set UpdateDate = DATE_SUB(CURDATE(), INTERVAL 1 DAY)")
        ' Rows dated yesterday make this call rebuild the list, now with one table more.
        dt = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)
        Assert.True(ExportDataMySQL.IsTableExist(dt, "CatalogueExtra"))
        Assert.Equal(tableCount + 1, dt.Rows.Count)
        db.Exec("Drop Table CatalogueExtra")
    End Sub

    <Fact>
    Public Sub AdditionalFeatureIsOnOnlyForValueOneOfTheShop()
        db.Exec("Delete From ProgramPropertyValue")
        ' Each row is program type, property, shop key and value.
        db.Exec("Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES " &
                "(1, 23, 2, 1), (1, 23, 3, 2), (1, 24, 2, 0), (2, 25, 2, 1)")
        ' Only program type 1, property 23 at shop 2 holds the value 1.
        Assert.True(ExportDataMySQL.HasAdditionalFeature(db.DBUtil, db.Conn, 2, 23))
        Assert.False(ExportDataMySQL.HasAdditionalFeature(db.DBUtil, db.Conn, 3, 23))   ' value 2
        Assert.False(ExportDataMySQL.HasAdditionalFeature(db.DBUtil, db.Conn, 2, 24))   ' value 0
        Assert.False(ExportDataMySQL.HasAdditionalFeature(db.DBUtil, db.Conn, 4, 23))   ' no row for the shop
        Assert.False(ExportDataMySQL.HasAdditionalFeature(db.DBUtil, db.Conn, 2, 25))   ' other program type
    End Sub
End Class
