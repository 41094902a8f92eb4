Imports System.Linq

''' <summary>
''' Tables and rooms, favourite products, spa staff and rooms of a shop, and the table layout replaced at the branch.
''' </summary>
Public Class FrontLayoutTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Shared database fixture; the layout tests rebuild their tables through SetUpTables or their
    ''' own deletes before they assert.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>
    ''' Accepts either a DataTable or SQL text to run, and joins one column of its rows with commas
    ''' in row order, writing DBNull as "null". For example, table rows 11, NULL and 31 give
    ''' "11,null,31".
    ''' </summary>
    Private Function IDs(ByVal sqlOrTable As Object, ByVal column As String) As String
        Dim dt As DataTable = If(TypeOf sqlOrTable Is DataTable, CType(sqlOrTable, DataTable), db.List(CStr(sqlOrTable)))
        Return String.Join(",", From r As DataRow In dt.Rows Select If(IsDBNull(r(column)), "null", CStr(r(column))))
    End Function

    ' Shop 2 has zone 1 (tables 11, 12) and zone 2 (table 13); shop 3 has zone 3 (table 31).
    Private Sub SetUpTables()
        ' Sets up table 11 as occupied (status 2, Smith, computer 5), table 12 as free, table 13
        ' with status 1 (Lee, computer 6), and table 31 in shop 3. Rooms 11 and 31 have barcode
        ' mappings 1 and 2, and the property rows are for levels 2 and 3.
        db.Exec("Delete From TableZone; Delete From TableNo; Delete From SubRoom; Delete From TableBarCodeForOrderMapping; Delete From TableBarCodeForOrderProperty; " &
                "Delete From TableNameForManageData; Insert INTO TableZone(ZoneID, ShopID) VALUES (1, 2), (2, 2), (3, 3); " &
                "Insert INTO TableNo(TableID, ZoneID, Status, CurrentTransName, CurrentAccessComputer, Deleted) VALUES " &
                "(11, 1, 2, 'Smith', 5, 0), (12, 1, 0, NULL, 0, 0), (13, 2, 1, 'Lee', 6, 0), (31, 3, 1, 'Kim', 7, 0); " &
                "Insert INTO SubRoom(RoomID) VALUES (11), (31); Insert INTO TableBarCodeForOrderMapping(TableBarCodeID, TableID) VALUES (1, 11), (2, 31); " &
                "Insert INTO TableBarCodeForOrderProperty(ProductLevelID) VALUES (2), (3)")
    End Sub

    <Fact>
    Public Sub TableRoomDataOfTheShop()
        SetUpTables()
        db.Exec("Drop Table If Exists SeatNoMapping")   ' an optional table this database lacks
        ' The table list is read after the drop at 161, so it no longer names SeatNoMapping.
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)
        Dim ds As DataSet = ExportDataMySQL.ExportTableRoomData(db.DBUtil, db.Conn, dtAllTable, New DataSet, 2)
        ' For shop 2, the expected rows are zones 1 and 2, tables 11 to 13, room 11, barcode 1 and
        ' property level 2; nothing from shop 3 leaks in.
        Assert.Equal("1,2|11,12,13|11|1|2", IDs(ds.Tables("TableZone"), "ZoneID") & "|" & IDs(ds.Tables("TableNo"), "TableID") & "|" & IDs(ds.Tables("SubRoom"), "RoomID") & "|" &
                     IDs(ds.Tables("TableBarCodeForOrderMapping"), "TableBarCodeID") & "|" & IDs(ds.Tables("TableBarCodeForOrderProperty"), "ProductLevelID"))
        ' OrderGroupNoMapping is present although it was never seeded, while SeatNoMapping is
        ' absent. This ties the optional tables to the table list passed in.
        Assert.True(ds.Tables.Contains("OrderGroupNoMapping"))
        Assert.False(ds.Tables.Contains("SeatNoMapping"))

        ds = ExportDataMySQL.ExportTableRoomData(db.DBUtil, db.Conn, dtAllTable, New DataSet, 9)   ' a shop without zones
        ' Reading Rows from each named table would throw if a table were missing, so the export
        ' adds these tables even when they are empty.
        Assert.Equal(0, ds.Tables("TableZone").Rows.Count + ds.Tables("TableNo").Rows.Count + ds.Tables("SubRoom").Rows.Count + ds.Tables("TableBarCodeForOrderMapping").Rows.Count)
    End Sub

    <Fact>
    Public Sub FavoriteProductsAndSpaSettingsOfTheShop()
        ' Level 1 has MasterShop 5 and level 2 has MasterShopLink 5, which is how shop 2 reaches
        ' shop 1's favourites. Level 1 has two favourite rows and level 3 has one. Computer 21
        ' belongs to level 2 and computer 31 to level 3.
        db.Exec("Delete From ProductLevel; Delete From FavoriteProducts; Delete From FavoriteProductPageIndex; Delete From FavoriteProductComputerUsingType; " &
                "Delete From ComputerAccess; Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink) VALUES (1, 5, 0), (2, 0, 5); " &
                "Insert INTO ProductLevel(ProductLevelID) VALUES (3); " &   ' master link left unset
                "Insert INTO FavoriteProducts(ProductLevelID) VALUES (1), (1), (3); Insert INTO FavoriteProductPageIndex(ProductLevelID) VALUES (1), (3); " &
                "Insert INTO ComputerAccess(ComputerID, ProductLevelID) VALUES (21, 2), (31, 3); Insert INTO FavoriteProductComputerUsingType(ComputerID) VALUES (21), (31)")
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)
        ' Shop 2 has no favourites: those of master shop 1, given to shop 2.
        Dim ds As DataSet = ExportDataMySQL.ExportFavoriteProductSet(db.DBUtil, db.Conn, New DataSet, 2, dtAllTable)
        ' Expects both of level 1's favourite rows and its one page-index row relabelled with
        ' ProductLevelID 2. Only computer 21, which belongs to shop 2, is listed, not computer 31.
        Assert.Equal("2,2|2|21", IDs(ds.Tables("FavoriteProducts"), "ProductLevelID") & "|" & IDs(ds.Tables("FavoriteProductPageIndex"), "ProductLevelID") & "|" &
                     IDs(ds.Tables("FavoriteProductComputerUsingType"), "ComputerID"))
        ' The description table is present even though nothing was seeded into it.
        Assert.True(ds.Tables.Contains("FavoriteProductComputerDescription"))
        ds = ExportDataMySQL.ExportFavoriteProductSet(db.DBUtil, db.Conn, New DataSet, 3, dtAllTable)
        ' Shop 3 has its own favourite row and keeps it under level 3, with only its computer 31.
        Assert.Equal("3|31", IDs(ds.Tables("FavoriteProducts"), "ProductLevelID") & "|" & IDs(ds.Tables("FavoriteProductComputerUsingType"), "ComputerID"))

        ' Spa staff and rooms of the products of the shop's groups.
        db.Exec("Delete From ProductGroup; Delete From ProductDept; Delete From Products; Delete From SpaProductStaff; Delete From SpaProductStaffNumber; " &
                "Delete From SpaProductRoom; Insert INTO ProductGroup(ProductGroupID, ProductLevelID) VALUES (10, 2), (30, 3); " &
                "Insert INTO ProductDept(ProductDeptID, ProductGroupID) VALUES (100, 10), (300, 30); " &
                "Insert INTO Products(ProductID, ProductDeptID) VALUES (1000, 100), (1001, 100), (3000, 300); " &
                "Insert INTO SpaProductStaff(ProductID) VALUES (1000), (3000); Insert INTO SpaProductStaffNumber(ProductID) VALUES (1001), (3000); " &
                "Insert INTO SpaProductRoom(ProductID) VALUES (1000), (1001), (3000)")
        ds = ExportDataMySQL.ExportSpaStaffRoomSet(db.DBUtil, db.Conn, New DataSet, 2)
        ' Only shop 2's products appear in each spa table; product 3000 is left out of all three.
        Assert.Equal("1000|1001|1000,1001", IDs(ds.Tables("SpaProductStaff"), "ProductID") & "|" & IDs(ds.Tables("SpaProductStaffNumber"), "ProductID") & "|" &
                     IDs(ds.Tables("SpaProductRoom"), "ProductID"))
        ds = ExportDataMySQL.ExportSpaStaffRoomSet(db.DBUtil, db.Conn, New DataSet, 9)   ' a shop without products
        ' All three spa tables are present and empty for a shop with no products.
        Assert.Equal(0, ds.Tables("SpaProductStaff").Rows.Count + ds.Tables("SpaProductStaffNumber").Rows.Count + ds.Tables("SpaProductRoom").Rows.Count)
    End Sub

    <Fact>
    Public Sub BranchTableLayoutIsReplacedKeepingTableState()
        SetUpTables()
        ' The incoming layout of shop 2: zone 1 with tables 11 and 12 in a fresh state; zone 2 is gone.
        Dim dtIn As DataTable = db.List("Select * From TableNo Where TableID = -1")
        ' Renamed so that the DataSet holds it under the database table's name.
        dtIn.TableName = "TableNo"
        dtIn.Rows.Add(0, Nothing, 0, 0, 11, 1)
        dtIn.Rows.Add(0, Nothing, 0, 0, 12, 1)
        Dim ds As New DataSet
        ' Empty TableZone and barcode-mapping tables go with the incoming layout; zone 1 is not
        ' recreated from them (see 226).
        ds.Tables.Add(New DataTable("TableZone"))
        ds.Tables.Add(dtIn)
        ds.Tables.Add(New DataTable("TableBarCodeForOrderMapping"))

        ' Not in a Using block; the transaction is committed at 221.
        Dim tr As MySqlTransaction = db.Conn.BeginTransaction()
        ImportDataMySQL.DeleteZoneTableAndRoomDataFromDatabase(db.DBUtil, db.Conn, tr, 9, ds)   ' a shop without zones: no change
        ' Reads through the open transaction so that it sees the uncommitted state of this
        ' connection.
        Assert.Equal("11,12,13,31", IDs(db.DBUtil.List("Select TableID From TableNo Where Deleted = 0 Order by TableID", db.Conn, tr), "TableID"))
        ' Deletes shop 2's layout before the incoming tables are written; reversing the two calls
        ' would delete the new rows.
        ImportDataMySQL.DeleteZoneTableAndRoomDataFromDatabase(db.DBUtil, db.Conn, tr, 2, ds)
        ImportDataMySQL.UpdateTableNoIntoDatabase(db.DBUtil, db.Conn, tr, dtIn, False, "")
        tr.Commit()

        Dim dt As DataTable = db.List("Select * From TableNo Order by TableID")
        ' Table 13 is gone entirely rather than flagged as deleted; tables 11 and 12 are back, and
        ' shop 3's table 31 is untouched.
        Assert.Equal("11,12,31|0,0,0", IDs(dt, "TableID") & "|" & IDs(dt, "Deleted"))
        ' The incoming rows carried a status of 0 and no name, so table 11's status 2, Smith and
        ' computer 5 came from the row that was there before.
        Assert.Equal("2,0,1|Smith,null,Kim|5,0,7", IDs(dt, "Status") & "|" & IDs(dt, "CurrentTransName") & "|" & IDs(dt, "CurrentAccessComputer"))   ' state carried over
        ' Only shop 3's zone, room and barcode mapping remain. Shop 2's zones, room 11 and barcode
        ' 1 were removed and not re-added from the empty incoming tables.
        Assert.Equal("3|31|31", IDs("Select ZoneID From TableZone", "ZoneID") & "|" & IDs("Select RoomID From SubRoom", "RoomID") & "|" &
                     IDs("Select TableID From TableBarCodeForOrderMapping", "TableID"))
    End Sub

    <Fact>
    Public Sub TableStateFollowsItsTableIDWhateverTheIncomingOrder()
        SetUpTables()
        Dim dtIn As DataTable = db.List("Select * From TableNo Where TableID = -1")
        dtIn.TableName = "TableNo"
        ' Table 13 arrives before table 11, so the state carried over cannot depend on the row
        ' position.
        dtIn.Rows.Add(0, Nothing, 0, 0, 13, 2)
        dtIn.Rows.Add(0, Nothing, 0, 0, 11, 1)
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' An empty DataSet is passed here, and the delete of shop 2's layout still runs.
            ImportDataMySQL.DeleteZoneTableAndRoomDataFromDatabase(db.DBUtil, db.Conn, tr, 2, New DataSet)
            ImportDataMySQL.UpdateTableNoIntoDatabase(db.DBUtil, db.Conn, tr, dtIn, False, "")
            tr.Commit()
        End Using
        Dim dt As DataTable = db.List("Select * From TableNo Order by TableID")
        ' Each table gets its own earlier state by TableID: 11 is Smith with status 2 and 13 is
        ' Lee with status 1. Table 12 was not received and is gone.
        Assert.Equal("11,13,31|2,1,1|Smith,Lee,Kim", IDs(dt, "TableID") & "|" & IDs(dt, "Status") & "|" & IDs(dt, "CurrentTransName"))
    End Sub
End Class
