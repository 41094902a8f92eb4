Imports System.Linq

''' <summary>
''' Region and shop lists for the transfer screens, and the shop / computer lookups.
''' </summary>
Public Class RegionTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    ''' <summary>
    ''' One region-query object serves each test instance.
    ''' </summary>
    Private ReadOnly regions As New ListRegionMySQL

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        ' xUnit builds a new class instance for each test, so this reseeds the region data before
        ' every test.
        db.Exec("Delete From ProductLevel; Delete From ProductRegion; Delete From ComputerAccess; Delete From ProgramPropertyValue; " &
                "Delete From TransferDataType; Delete From TransferDataTypeFor")
        ' Levels 1 and 2 are shops, 3 is an inventory, 4 is a deleted shop, 5 is a shop with no
        ' address, and 6 is neither a shop nor an inventory.
        db.Exec("Insert INTO ProductLevel(ProductLevelID, ProductLevelCode, ProductLevelName, IsShop, IsInv, Deleted, IPAddress, DatabaseName) VALUES " &
                "(1, 'A', 'Shop A', 1, 0, 0, '10.0.0.1', 'dbA'), (2, 'B', 'Shop B', 1, 0, 0, '10.0.0.2', 'dbB'), " &
                "(3, 'C', 'Inv C', 0, 1, 0, '10.0.0.3', 'dbC'), (4, 'D', 'Shop D', 1, 0, 1, NULL, NULL), " &
                "(5, 'E', 'Shop E', 1, 0, 0, NULL, NULL), (6, 'F', 'Office F', 0, 0, 0, NULL, NULL)")
        ' Region 2's level 5 has AutoSend 0, level 2 has ConnectionType 1, and region 4 has no
        ' name and points at level 99.
        db.Exec("Insert INTO ProductRegion(RegionID, RegionName, ProductLevelID, AutoSend, ConnectionType) VALUES " &
                "(1, 'North', 1, 1, 0), (1, 'North', 2, 1, 1), " &
                "(2, 'South', 3, 1, 0), (2, 'South', 4, 1, 0), (2, 'South', 5, 0, 0), " &
                "(3, 'East', 6, 1, 0), (4, NULL, 99, 1, 0)")
        ' Computer 11 works at shops 1 and 2, and computer 12 at inventory 3.
        db.Exec("Insert INTO ComputerAccess(ComputerID, ProductLevelID) VALUES (11, 1), (12, 3), (11, 2)")
    End Sub

    ''' <summary>The given columns of every row, joined as "a:b c:d".</summary>
    Private Shared Function Rows(ByVal dt As DataTable, ByVal ParamArray columns() As String) As String
        ' Values are joined by ':' within a row and rows by ' ', in table order. A DBNull prints
        ' as empty, as in "5:Shop E:".
        Return String.Join(" ", dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", columns.Select(Function(c) r(c).ToString()))))
    End Function

    <Fact>
    Public Sub ListActiveRegionAndShopName_GivesOtherRegionsActiveShops_AndRegionNames()
        ' Region 1 is left out. Region 2 lists only 3, not deleted 4 or 5 with AutoSend 0, and
        ' level 6 is still listed.
        Assert.Equal("2:South:3:Inv C 3:East:6:Office F",
                     Rows(regions.ListActiveRegionAndShopName(db.Conn, 1), "RegionID", "RegionName", "ProductLevelID", "ProductLevelName"))
        ' Region 0 excludes no region, yet the unnamed region 4 is absent.
        Assert.Equal("1:1 1:2 2:3 3:6", Rows(regions.ListActiveRegionAndShopName(db.Conn, 0), "RegionID", "ProductLevelID"))

        ' Unnamed regions are never listed; non-numeric parts of the list are dropped.
        Assert.Equal("3:East 1:North 2:South", Rows(regions.ListRegionName(db.Conn, ""), "RegionID", "RegionName"))
        Assert.Equal("3:East 1:North 2:South", Rows(regions.ListRegionName(db.Conn, Nothing), "RegionID", "RegionName"))
        Assert.Equal("3:East 2:South", Rows(regions.ListRegionName(db.Conn, "2, x,3"), "RegionID", "RegionName"))
        Assert.Equal("", Rows(regions.ListRegionName(db.Conn, "9"), "RegionID"))
    End Sub

    <Fact>
    Public Sub ShopLists_InAndOutOfRegion()
        ' From "1, y, 2" the part y is dropped. Region 2 gives 3 and 5, and region 1 gives 1 and
        ' 2, while deleted 4 is left out; 5 has no database name.
        Assert.Equal("3:Inv C:dbC 1:Shop A:dbA 2:Shop B:dbB 5:Shop E:",
                     Rows(regions.ListShopNameInRegion(db.Conn, "1, y, 2"), "ProductLevelID", "ProductLevelName", "DatabaseName"))
        Assert.Equal("10.0.0.1", CStr(regions.ListShopNameInRegion(db.Conn, "1").Rows(0)("IPAddress")))
        Assert.Equal(0, regions.ListShopNameInRegion(db.Conn, "9").Rows.Count)

        ' Out of region: active shops and inventories with AutoSend, for direct transfer also ConnectionType 0.
        Assert.Equal("2:3", Rows(regions.ListShopNameNotInCurrentRegion(db.Conn, 1), "RegionID", "ProductLevelID"))
        ' From region 2, only region 1's shops qualify: 6 is neither a shop nor an inventory.
        Assert.Equal("1:1 1:2", Rows(regions.ListShopNameNotInCurrentRegion(db.Conn, 2), "RegionID", "ProductLevelID"))
        ' For direct transfer, shop 2 would also need ConnectionType 0, so with region 9 only 1
        ' and 3 remain.
        Assert.Equal("2:3:dbC:10.0.0.3", Rows(regions.ListShopNotInCurrentRegionForDirectExportImport(db.Conn, 1), "RegionID", "ProductLevelID", "DatabaseName", "IPAddress"))
        ' A region without shops excludes nothing.
        Assert.Equal("1:1 2:3", Rows(regions.ListShopNotInCurrentRegionForDirectExportImport(db.Conn, 9), "RegionID", "ProductLevelID"))

        ' Property 106 is 1 for shops 1 and 3 and 0 for shop 2.
        db.Exec("Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1, 106, 1, 1), (1, 106, 2, 0), (1, 106, 3, 1)")
        Assert.Equal("1:A", Rows(regions.ListShopInRegionHasDatabaseAtTerminal(db.Conn, "x, 1"), "ProductLevelID", "ProductLevelCode"))
        ' Several regions, or none.
        Dim terminals As DataTable = regions.ListShopInRegionHasDatabaseAtTerminal(db.Conn, "2, 1")
        ' Sorted here because the call's own row order is not asserted.
        terminals.DefaultView.Sort = "ProductLevelID"
        Assert.Equal("1:A 3:C", Rows(terminals.DefaultView.ToTable(), "ProductLevelID", "ProductLevelCode"))
        Assert.Equal(0, regions.ListShopInRegionHasDatabaseAtTerminal(db.Conn, "").Rows.Count)
    End Sub

    <Fact>
    Public Sub Lookups_ComputerInRegion_ShopServerAndDataTypes()
        ' Computer 11 is at a shop in region 1, and it is not at any shop in region 2.
        Assert.True(regions.IsComputerAccessShopInRegion(db.Conn, 1, 11))
        Assert.False(regions.IsComputerAccessShopInRegion(db.Conn, 2, 11))
        Assert.False(regions.IsComputerAccessShopInRegion(db.Conn, 1, 99))
        ' Computer 12 works at level 3, which is in region 2.
        Assert.True(ImportDataMySQL.IsComputerIsInThisRegion(db.DBUtil, db.Conn, 2, 12))
        Assert.False(ImportDataMySQL.IsComputerIsInThisRegion(db.DBUtil, db.Conn, 1, 12))

        Assert.Equal("10.0.0.2:dbB", Rows(ImportDataMySQL.GetIPAndDBNameFromShop(db.DBUtil, db.Conn, 2), "IPAddress", "DatabaseName"))
        Assert.Equal(0, ImportDataMySQL.GetIPAndDBNameFromShop(db.DBUtil, db.Conn, 99).Rows.Count)
        ' The deleted shop 4 still counts as existing.
        Assert.True(ImportDataMySQL.IsShopExistInDatabase(db.DBUtil, db.Conn, 4))
        Assert.False(ImportDataMySQL.IsShopExistInDatabase(db.DBUtil, db.Conn, 99))

        db.Exec("Insert INTO TransferDataType(DataTypeID, DataTypeName) VALUES (1, 'Sale'), (2, 'Member'), (3, 'Stock')")
        ' DataTypeFor is stored as text, and the rows come back in DataTypeID order.
        db.Exec("Insert INTO TransferDataTypeFor(DataTypeFor, DataTypeID) VALUES ('1', 3), ('1', 1), ('2', 2)")
        Assert.Equal("1:Sale 3:Stock", Rows(regions.ListDataTypeFor(db.Conn, 1), "DataTypeID", "DataTypeName"))
        Assert.Equal(0, regions.ListDataTypeFor(db.Conn, 9).Rows.Count)
    End Sub

End Class
