Imports System.Linq

''' <summary>
''' The product set of a shop for a branch (HQ to branch) and of a branch to HQ.
''' </summary>
Public Class ProductSetTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Shared fixture; SetUp below clears the tables these tests read.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ' Shop 2 takes the products of master shop 1 (its MasterShopLink 5 is the MasterShop of shop 1) and has a checker
    ' system; shop 3 has its own products; shop 2 added group 20 itself.
    Private Sub SetUp()
        ' Clears every table the product-set exports read, including ProgramPropertyValue and
        ' TableNameForManageData. Rows left by other tests on the shared fixture would otherwise
        ' appear in the key lists.
        For Each t As String In {"ProductLevel", "ProductGroup", "ProductGroupOverWrite", "ProductDept", "Products", "ProductPrice", "ProductPriceOverWrite",
                                 "PComponentGroup", "ProductComponent", "MenuGroup", "MenuDept", "MenuItem", "MenuComment", "KDS_ProductSetting",
                                 "TransferDataLog", "ProgramPropertyValue", "CompanyProfile", "TableNameForManageData"}
            db.Exec("Delete From " & t)
        Next
        ' Within level 1, products 1000, 1002 and 1003 carry 2024 dates and 1001 a 2023 date. 1002
        ' sits in department 101, which branch 2 added, and 1003 is itself flagged as added from
        ' branch 2. Shop 2's own additions are group 20, department 200 and products 2000 (2024)
        ' and 2001 (2023). Shop 3's products 1200 and 1201 are dated one day and thirty days
        ' before now, for the since-last-transfer case.
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink, HasCheckerSystem) VALUES (1, 5, 0, 0), (2, 0, 5, 3); " &
                "Insert INTO ProductLevel(ProductLevelID) VALUES (3); " &   ' master link and checker system left unset
                "Insert INTO CompanyProfile(CompanyID) VALUES (1), (2); " &
                "Insert INTO ProductGroup(ProductGroupID, ProductLevelID, AddingFromBranch) VALUES (10, 1, 0), (11, 1, 2), (12, 3, 0), (20, 2, 2); " &
                "Insert INTO ProductGroupOverWrite(ProductLevelID, ProductGroupID) VALUES (2, 10), (3, 10); " &
                "Insert INTO ProductDept(ProductDeptID, ProductGroupID, AddingFromBranch) VALUES (100, 10, 0), (101, 10, 2), (120, 12, 0), (200, 20, 2); " &
                "Insert INTO Products(ProductID, ProductDeptID, AddingFromBranch, UpdateDate) VALUES (1000, 100, 0, '2024-06-01'), (1001, 100, 0, '2023-06-01'), " &
                "(1002, 101, 0, '2024-06-01'), (1003, 100, 2, '2024-06-01'), (2000, 200, 2, '2024-06-01'), (2001, 200, 2, '2023-06-01'), " &
                "(1200, 120, 0, DATE_SUB(NOW(), INTERVAL 1 DAY)), (1201, 120, 0, DATE_SUB(NOW(), INTERVAL 30 DAY)); " &
                "Insert INTO ProductPrice(ProductPriceID, ProductID) VALUES (1, 1000), (2, 1001), (3, 2000), (4, 1200); " &
                "Insert INTO ProductPriceOverWrite(ProductLevelID, ProductPriceID, ProductID) VALUES (2, 1, 1000), (3, 1, 1000); " &
                "Insert INTO PComponentGroup(ProductID, PGroupID, SaleMode) VALUES (1000, 1, 0), (1001, 1, 0), (2000, 5, 0); " &
                "Insert INTO ProductComponent(ProductID, PGroupID, SaleMode, MaterialID) VALUES (1000, 1, 0, 7), (2000, 5, 0, 9); " &
                "Insert INTO MenuGroup(MenuGroupID, ProductLevelID) VALUES (10, 1); Insert INTO MenuDept(MenuDeptID, MenuGroupID) VALUES (100, 10); " &
                "Insert INTO MenuItem(MenuItemID, ProductID) VALUES (1, 1000), (2, 1001); Insert INTO MenuComment(MenuCommentID) VALUES (1000); " &
                "Insert INTO KDS_ProductSetting(ProductLevelID, ProductID) VALUES (1, 1000)")
    End Sub

    ''' <summary>
    ''' Wraps the branch export with a fresh DataSet and the full table list. Dates are passed
    ''' already quoted as SQL literals, and an empty string means no date.
    ''' </summary>
    Private Function Export(ByVal shopID As Integer, ByVal fromDate As String, ByVal toDate As String, ByVal selected As String) As DataSet
        Return ExportDataMySQL.ExportProductSetToBranch(db.DBUtil, db.Conn, New DataSet, shopID, fromDate, toDate, selected, ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn), ManageDataTypeMode.NormalMode)
    End Function

    ''' <summary>
    ''' Shop 2 gets master shop 1's rows for the range, with ProductLevelID rewritten to 2 where
    ''' shown. Only 1000 qualifies: 1001 is dated 2023, 1002 is in a department added by a branch,
    ''' and 1003 was itself added by one.
    ''' </summary>
    <Fact>
    Public Sub ProductSetToBranchTakesMasterShopProductsOfTheDateRange()
        SetUp()
        ' The table stays dropped for the rest of the fixture's life. The export has to skip it
        ' rather than fail.
        db.Exec("Drop Table If Exists ProductEVoucherSetting")   ' an optional table this database lacks
        Dim ds As DataSet = Export(2, "'2024-01-01'", "'2024-12-31'", "")
        ' Rows of master shop 1 given to shop 2, and its KDS settings as shop 2 has none.
        For Each check As String In {"ProductLevel.ProductLevelID=1,2", "CompanyProfile.CompanyID=2", "ProductGroup.ProductGroupID=10", "ProductGroup.ProductLevelID=2",
                                     "ProductGroupOverWrite.ProductLevelID=2", "ProductDept.ProductDeptID=100", "Products.ProductID=1000", "ProductPrice.ProductPriceID=1",
                                     "ProductPriceOverWrite.ProductLevelID=2", "PComponentGroup.ProductID=1000", "ProductComponent.MaterialID=7", "MenuGroup.ProductLevelID=2",
                                     "MenuDept.MenuDeptID=100", "MenuItem.MenuItemID=1", "MenuComment.ProductLevelID=2", "KDS_ProductSetting.ProductLevelID=2"}
            ' Each check such as "ProductLevel.ProductLevelID=1,2" splits on both '.' and '=' into
            ' table, column and expected value. It is then rebuilt with the actual key list, so a
            ' failure shows the whole check next to what came back.
            Dim part As String() = check.Split("."c, "="c)
            Assert.Equal(check, part(0) & "." & part(1) & "=" & Keys(ds.Tables(part(0)), part(1)))
        Next
        Assert.True(ds.Tables.Contains("ShopExtData"))
        Assert.False(ds.Tables.Contains("ProductEVoucherSetting"))
        ' PackageSessionComponent has no rows after SetUp, so the table is expected to be absent
        ' rather than empty.
        Assert.False(ds.Tables.Contains("PackageSessionComponent"))   ' left out when empty
    End Sub

    ''' <summary>
    ''' No dates are given, so the export starts from shop 3's last logged transfer, ten days ago.
    ''' It takes 1200 (updated one day ago) and its price 4, but not 1201 (thirty days ago).
    ''' </summary>
    <Fact>
    Public Sub ProductSetToBranchSinceLastTransferOrForSelectedProducts()
        SetUp()
        db.Exec("Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, ResultCode, IsFromLastUpdate, LogDateTime) " &
                "VALUES (1, 1, 1, 1, 3, 2, 1, DATE_SUB(NOW(), INTERVAL 10 DAY))")
        Dim ds As DataSet = Export(3, "", "", "")
        Assert.Equal("1200", Keys(ds.Tables("Products"), "ProductID"))
        Assert.Equal("4", Keys(ds.Tables("ProductPrice"), "ProductPriceID"))
        ' Level 3 left HasCheckerSystem unset, so no KDS table is produced.
        Assert.False(ds.Tables.Contains("KDS_ProductSetting"))   ' no checker system

        ' Selected products: exported whatever their date, and stamped as updated now.
        Assert.Equal("1201", Keys(Export(3, "", "", "1201").Tables("Products"), "ProductID"))
        ' Exporting a selected product also rewrites its UpdateDate in the database; five minutes
        ' is the tolerance for "now".
        Assert.True(CDate(db.Scalar("Select UpdateDate From Products Where ProductID = 1201")) > Now.AddMinutes(-5))

        ' Prices from price groups when program property 14 says so.
        db.Exec("Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 14, 1, 1); Delete From ProductPriceGroup; " &
                "Delete From ProductPriceGroupShop; Delete From ProductPriceGroupDate; Delete From ProductPriceGroupData; " &
                "Insert INTO ProductPriceGroup(PriceGroupID, Deleted) VALUES (1, 0), (2, 0); Insert INTO ProductPriceGroupShop(PriceGroupID, ShopID) VALUES (1, 3), (2, 2); " &
                "Insert INTO ProductPriceGroupDate(PriceGroupDateID, PriceGroupID, Deleted, FromDate) VALUES (1, 1, 0, '2024-01-01'), (2, 2, 0, '2024-01-01'); " &
                "Insert INTO ProductPriceGroupData(PriceGroupDateID, PriceGroupID, ProductID) VALUES (1, 1, 1200), (2, 2, 1200)")
        ds = Export(3, "'2024-01-01'", "", "")
        ' Only shop 3's group 1 supplies the price row for 1200. Its FromDate comes from the
        ' group's date row.
        Assert.Equal("1:1200", Keys(ds.Tables("ProductPrice"), "PriceGroupID") & ":" & Keys(ds.Tables("ProductPrice"), "ProductID"))
        Assert.Equal(#1/1/2024#, CDate(ds.Tables("ProductPrice").Rows(0)("FromDate")))
        ' With prices taken from price groups, no ProductPriceOverWrite table is exported.
        Assert.False(ds.Tables.Contains("ProductPriceOverWrite"))
    End Sub

    ''' <summary>
    ''' The HQ export takes only what shop 2 added itself within the range. That is group 20,
    ''' department 200, product 2000 (2001 is dated 2023), price 3 and the component rows of 2000.
    ''' Product 1003 is also flagged as added by a branch but sits in group 10, so it is not taken.
    ''' </summary>
    <Fact>
    Public Sub ProductSetToHQTakesWhatTheBranchAddedItself()
        SetUp()
        Dim names As String() = {"ProductGroup", "ProductDept", "Products", "ProductPrice", "PComponentGroup", "ProductComponent"}
        Dim ds As DataSet = ExportDataMySQL.ExportProductSetToHQ(db.DBUtil, db.Conn, New DataSet, 2, "'2024-01-01'", "'2024-12-31'", ManageDataTypeMode.NormalMode)
        Dim got As New List(Of String)
        For Each t As String In names
            ' The first column of each table is taken as its key.
            got.Add(Keys(ds.Tables(t), ds.Tables(t).Columns(0).ColumnName))
        Next
        Assert.Equal("20|200|2000|3|2000|2000", String.Join("|", got))

        ' A shop that added nothing: the same tables, empty.
        ds = ExportDataMySQL.ExportProductSetToHQ(db.DBUtil, db.Conn, New DataSet, 3, "'2024-01-01'", "'2024-12-31'", ManageDataTypeMode.NormalMode)
        ' Every table must still be present for shop 3, otherwise ds.Tables(t) is Nothing and the
        ' Rows call throws.
        For Each t As String In names
            Assert.Equal(0, ds.Tables(t).Rows.Count)
        Next
    End Sub
End Class
