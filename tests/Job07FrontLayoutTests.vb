''' <summary>
''' Job 7: tables and rooms, favourite products, spa staff and rooms of a shop, and the table layout replaced at the branch.
''' </summary>
Public Class Job07Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Function IDs(ByVal sqlOrTable As Object, ByVal column As String) As String
        Dim dt As DataTable = If(TypeOf sqlOrTable Is DataTable, CType(sqlOrTable, DataTable), db.List(CStr(sqlOrTable)))
        Dim list As New List(Of String)
        For Each r As DataRow In dt.Rows
            list.Add(If(IsDBNull(r(column)), "null", CStr(r(column))))
        Next
        Return String.Join(",", list)
    End Function

    ' Shop 2 has zone 1 (tables 11, 12) and zone 2 (table 13); shop 3 has zone 3 (table 31).
    Private Sub SetUpTables()
        For Each t As String In {"TableZone", "TableNo", "SubRoom", "TableBarCodeForOrderMapping", "TableBarCodeForOrderProperty", "TableNameForManageData"}
            db.Exec("Delete From " & t)
        Next
        db.Exec("Insert INTO TableZone(ZoneID, ShopID) VALUES (1, 2), (2, 2), (3, 3)")
        db.Exec("Insert INTO TableNo(TableID, ZoneID, Status, CurrentTransName, CurrentAccessComputer, Deleted) VALUES " &
                "(11, 1, 2, 'Smith', 5, 0), (12, 1, 0, NULL, 0, 0), (13, 2, 1, 'Lee', 6, 0), (31, 3, 1, 'Kim', 7, 0)")
        db.Exec("Insert INTO SubRoom(RoomID) VALUES (11), (31)")
        db.Exec("Insert INTO TableBarCodeForOrderMapping(TableBarCodeID, TableID) VALUES (1, 11), (2, 31)")
        db.Exec("Insert INTO TableBarCodeForOrderProperty(ProductLevelID) VALUES (2), (3)")
    End Sub

    <Fact>
    Public Sub TableRoomDataOfTheShop()
        SetUpTables()
        db.Exec("Drop Table If Exists SeatNoMapping")   ' an optional table this database lacks
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)
        Dim ds As DataSet = ExportDataMySQL.ExportTableRoomData(db.DBUtil, db.Conn, dtAllTable, New DataSet, 2)
        Assert.Equal("1,2", IDs(ds.Tables("TableZone"), "ZoneID"))
        Assert.Equal("11,12,13", IDs(ds.Tables("TableNo"), "TableID"))
        Assert.Equal("11", IDs(ds.Tables("SubRoom"), "RoomID"))
        Assert.Equal("1", IDs(ds.Tables("TableBarCodeForOrderMapping"), "TableBarCodeID"))
        Assert.Equal("2", IDs(ds.Tables("TableBarCodeForOrderProperty"), "ProductLevelID"))
        Assert.True(ds.Tables.Contains("OrderGroupNoMapping"))
        Assert.False(ds.Tables.Contains("SeatNoMapping"))

        ' A shop without zones: empty tables.
        ds = ExportDataMySQL.ExportTableRoomData(db.DBUtil, db.Conn, dtAllTable, New DataSet, 9)
        For Each t As String In {"TableZone", "TableNo", "SubRoom", "TableBarCodeForOrderMapping"}
            Assert.Equal(0, ds.Tables(t).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub FavoriteProductsComeFromTheMasterShopWhenTheShopHasNone()
        For Each t As String In {"ProductLevel", "FavoriteProducts", "FavoriteProductPageIndex", "FavoriteProductComputerUsingType", "ComputerAccess"}
            db.Exec("Delete From " & t)
        Next
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink) VALUES (1, 5, 0), (2, 0, 5)")
        db.Exec("Insert INTO ProductLevel(ProductLevelID) VALUES (3)")   ' master link left unset
        db.Exec("Insert INTO FavoriteProducts(ProductLevelID) VALUES (1), (1), (3)")
        db.Exec("Insert INTO FavoriteProductPageIndex(ProductLevelID) VALUES (1), (3)")
        db.Exec("Insert INTO ComputerAccess(ComputerID, ProductLevelID) VALUES (21, 2), (31, 3)")
        db.Exec("Insert INTO FavoriteProductComputerUsingType(ComputerID) VALUES (21), (31)")
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)

        Dim ds As DataSet = ExportDataMySQL.ExportFavoriteProductSet(db.DBUtil, db.Conn, New DataSet, 2, dtAllTable)
        Assert.Equal("2,2", IDs(ds.Tables("FavoriteProducts"), "ProductLevelID"))
        Assert.Equal("2", IDs(ds.Tables("FavoriteProductPageIndex"), "ProductLevelID"))
        Assert.Equal("21", IDs(ds.Tables("FavoriteProductComputerUsingType"), "ComputerID"))
        Assert.True(ds.Tables.Contains("FavoriteProductComputerDescription"))

        ds = ExportDataMySQL.ExportFavoriteProductSet(db.DBUtil, db.Conn, New DataSet, 3, dtAllTable)
        Assert.Equal("3", IDs(ds.Tables("FavoriteProducts"), "ProductLevelID"))
        Assert.Equal("31", IDs(ds.Tables("FavoriteProductComputerUsingType"), "ComputerID"))
    End Sub

    <Fact>
    Public Sub SpaStaffAndRoomsOfTheShopsProducts()
        For Each t As String In {"ProductGroup", "ProductDept", "Products", "SpaProductStaff", "SpaProductStaffNumber", "SpaProductRoom"}
            db.Exec("Delete From " & t)
        Next
        db.Exec("Insert INTO ProductGroup(ProductGroupID, ProductLevelID) VALUES (10, 2), (30, 3)")
        db.Exec("Insert INTO ProductDept(ProductDeptID, ProductGroupID) VALUES (100, 10), (300, 30)")
        db.Exec("Insert INTO Products(ProductID, ProductDeptID) VALUES (1000, 100), (1001, 100), (3000, 300)")
        db.Exec("Insert INTO SpaProductStaff(ProductID) VALUES (1000), (3000)")
        db.Exec("Insert INTO SpaProductStaffNumber(ProductID) VALUES (1001), (3000)")
        db.Exec("Insert INTO SpaProductRoom(ProductID) VALUES (1000), (1001), (3000)")

        Dim ds As DataSet = ExportDataMySQL.ExportSpaStaffRoomSet(db.DBUtil, db.Conn, New DataSet, 2)
        Assert.Equal("1000", IDs(ds.Tables("SpaProductStaff"), "ProductID"))
        Assert.Equal("1001", IDs(ds.Tables("SpaProductStaffNumber"), "ProductID"))
        Assert.Equal("1000,1001", IDs(ds.Tables("SpaProductRoom"), "ProductID"))

        ds = ExportDataMySQL.ExportSpaStaffRoomSet(db.DBUtil, db.Conn, New DataSet, 9)   ' a shop without products
        Assert.Equal(0, ds.Tables("SpaProductStaff").Rows.Count + ds.Tables("SpaProductStaffNumber").Rows.Count + ds.Tables("SpaProductRoom").Rows.Count)
    End Sub

    <Fact>
    Public Sub BranchTableLayoutIsReplacedKeepingTableState()
        SetUpTables()
        ' The incoming layout of shop 2: zone 1 with tables 11 and 12, fresh state; zone 2 is gone.
        Dim dtIn As DataTable = db.List("Select * From TableNo Where TableID = -1")
        dtIn.TableName = "TableNo"
        For Each id As Integer In {11, 12}
            Dim r As DataRow = dtIn.NewRow()
            r("TableID") = id : r("ZoneID") = 1 : r("Status") = 0 : r("CurrentAccessComputer") = 0 : r("Deleted") = 0
            dtIn.Rows.Add(r)
        Next
        Dim ds As New DataSet
        ds.Tables.Add(New DataTable("TableZone"))
        ds.Tables.Add(dtIn)
        ds.Tables.Add(New DataTable("TableBarCodeForOrderMapping"))

        Dim tr As MySqlTransaction = db.Conn.BeginTransaction()
        ImportDataMySQL.DeleteZoneTableAndRoomDataFromDatabase(db.DBUtil, db.Conn, tr, 9, ds)   ' a shop without zones: no change
        Assert.Equal("11,12,13,31", IDs(db.DBUtil.List("Select TableID From TableNo Where Deleted = 0 Order by TableID", db.Conn, tr), "TableID"))
        ImportDataMySQL.DeleteZoneTableAndRoomDataFromDatabase(db.DBUtil, db.Conn, tr, 2, ds)
        ImportDataMySQL.UpdateTableNoIntoDatabase(db.DBUtil, db.Conn, tr, dtIn, False, "")
        tr.Commit()

        Assert.Equal("3", IDs("Select ZoneID From TableZone", "ZoneID"))
        Dim dt As DataTable = db.List("Select * From TableNo Order by TableID")
        Assert.Equal("11,12,31", IDs(dt, "TableID"))
        Assert.Equal("0,0,0", IDs(dt, "Deleted"))
        Assert.Equal("2,0,1", IDs(dt, "Status"))                  ' state carried over
        Assert.Equal("Smith,null,Kim", IDs(dt, "CurrentTransName"))
        Assert.Equal("5,0,7", IDs(dt, "CurrentAccessComputer"))
        Assert.Equal("31", IDs("Select RoomID From SubRoom", "RoomID"))
        Assert.Equal("31", IDs("Select TableID From TableBarCodeForOrderMapping", "TableID"))
    End Sub
End Class
