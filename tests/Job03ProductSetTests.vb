''' <summary>
''' Job 3: the product set of a shop for a branch (HQ to branch) and of a branch to HQ.
''' </summary>
Public Class Job03Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ' Shop 2 takes its products from master shop 1 (MasterShopLink 5 = MasterShop of shop 1) and has a checker system;
    ' shop 3 has its own products; shop 2 also added group 20 itself.
    Private Sub SetUp()
        For Each t As String In {"ProductLevel", "ProductGroup", "ProductGroupOverWrite", "ProductDept", "Products", "ProductPrice", "ProductPriceOverWrite",
                                 "PComponentGroup", "ProductComponent", "MenuGroup", "MenuDept", "MenuItem", "MenuComment", "KDS_ProductSetting",
                                 "TransferDataLog", "ProgramPropertyValue", "ProductPriceGroup", "ProductPriceGroupShop", "ProductPriceGroupDate",
                                 "ProductPriceGroupData", "CompanyProfile", "TableNameForManageData"}
            db.Exec("Delete From " & t)
        Next
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink, HasCheckerSystem) VALUES (1, 5, 0, 0), (2, 0, 5, 3)")
        db.Exec("Insert INTO ProductLevel(ProductLevelID) VALUES (3)")   ' master link and checker system left unset
        db.Exec("Insert INTO CompanyProfile(CompanyID) VALUES (1), (2)")
        db.Exec("Insert INTO ProductGroup(ProductGroupID, ProductLevelID, AddingFromBranch, ProductGroupCode) VALUES " &
                "(10, 1, 0, 'G10'), (11, 1, 2, 'G11'), (12, 3, 0, 'G12'), (20, 2, 2, 'G20')")
        db.Exec("Insert INTO ProductGroupOverWrite(ProductLevelID, ProductGroupID) VALUES (2, 10), (3, 10)")
        db.Exec("Insert INTO ProductDept(ProductDeptID, ProductGroupID, AddingFromBranch) VALUES (100, 10, 0), (101, 10, 2), (120, 12, 0), (200, 20, 2)")
        db.Exec("Insert INTO Products(ProductID, ProductDeptID, AddingFromBranch, Deleted, ProductCode, UpdateDate) VALUES " &
                "(1000, 100, 0, 0, 'P1000', '2024-06-01'), (1001, 100, 0, 0, 'P1001', '2023-06-01'), (1002, 101, 0, 0, 'P1002', '2024-06-01'), " &
                "(1003, 100, 2, 0, 'P1003', '2024-06-01'), (2000, 200, 2, 0, 'P2000', '2024-06-01'), (2001, 200, 2, 0, 'P2001', '2023-06-01'), " &
                "(1200, 120, 0, 0, 'P1200', DATE_SUB(NOW(), INTERVAL 1 DAY)), (1201, 120, 0, 0, 'P1201', DATE_SUB(NOW(), INTERVAL 30 DAY))")
        db.Exec("Insert INTO ProductPrice(ProductPriceID, ProductID) VALUES (1, 1000), (2, 1001), (3, 2000), (4, 1200)")
        db.Exec("Insert INTO ProductPriceOverWrite(ProductLevelID, ProductPriceID, ProductID) VALUES (2, 1, 1000), (3, 1, 1000)")
        db.Exec("Insert INTO PComponentGroup(ProductID, PGroupID, SaleMode) VALUES (1000, 1, 0), (1001, 1, 0), (2000, 5, 0)")
        db.Exec("Insert INTO ProductComponent(ProductID, PGroupID, SaleMode, MaterialID) VALUES (1000, 1, 0, 7), (2000, 5, 0, 9)")
        db.Exec("Insert INTO MenuGroup(MenuGroupID, ProductLevelID) VALUES (10, 1)")
        db.Exec("Insert INTO MenuDept(MenuDeptID, MenuGroupID, ProductLevelID) VALUES (100, 10, 1)")
        db.Exec("Insert INTO MenuItem(MenuItemID, ProductID, ProductLevelID) VALUES (1, 1000, 1), (2, 1001, 1)")
        db.Exec("Insert INTO MenuComment(MenuCommentID, ProductLevelID) VALUES (1000, 1)")
        db.Exec("Insert INTO KDS_ProductSetting(ProductLevelID, ProductID) VALUES (1, 1000)")
    End Sub

    Private Shared Function IDs(ByVal dt As DataTable, ByVal column As String) As String
        Dim list As New List(Of String)
        For Each r As DataRow In dt.Rows
            list.Add(CStr(r(column)))
        Next
        Return String.Join(",", list)
    End Function

    <Fact>
    Public Sub ProductSetToBranchTakesMasterShopProductsOfTheDateRange()
        SetUp()
        db.Exec("Drop Table If Exists ProductEVoucherSetting")   ' an optional table this shop database lacks
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)
        Dim ds As DataSet = ExportDataMySQL.ExportProductSetToBranch(db.DBUtil, db.Conn, New DataSet, 2, "'2024-01-01'", "'2024-12-31'", "", dtAllTable, ManageDataTypeMode.NormalMode)

        Assert.Equal("1,2", IDs(ds.Tables("ProductLevel"), "ProductLevelID"))
        Assert.Equal("2", IDs(ds.Tables("CompanyProfile"), "CompanyID"))
        Assert.Equal("10", IDs(ds.Tables("ProductGroup"), "ProductGroupID"))
        Assert.Equal("2", IDs(ds.Tables("ProductGroup"), "ProductLevelID"))   ' rows of master shop 1 given to shop 2
        Assert.Equal("2", IDs(ds.Tables("ProductGroupOverWrite"), "ProductLevelID"))
        Assert.Equal("100", IDs(ds.Tables("ProductDept"), "ProductDeptID"))
        Assert.Equal("1000", IDs(ds.Tables("Products"), "ProductID"))
        Assert.Equal("1", IDs(ds.Tables("ProductPrice"), "ProductPriceID"))
        Assert.Equal("2", IDs(ds.Tables("ProductPriceOverWrite"), "ProductLevelID"))
        Assert.Equal("1000", IDs(ds.Tables("PComponentGroup"), "ProductID"))
        Assert.Equal("7", IDs(ds.Tables("ProductComponent"), "MaterialID"))
        Assert.Equal("2", IDs(ds.Tables("MenuGroup"), "ProductLevelID"))
        Assert.Equal("100", IDs(ds.Tables("MenuDept"), "MenuDeptID"))
        Assert.Equal("1", IDs(ds.Tables("MenuItem"), "MenuItemID"))
        Assert.Equal("2", IDs(ds.Tables("MenuComment"), "ProductLevelID"))
        ' Checker system: the master shop's KDS settings when the shop has none.
        Assert.Equal("2", IDs(ds.Tables("KDS_ProductSetting"), "ProductLevelID"))
        Assert.True(ds.Tables.Contains("ShopExtData"))
        Assert.False(ds.Tables.Contains("ProductEVoucherSetting"))
        Assert.False(ds.Tables.Contains("PackageSessionComponent"))   ' left out when empty
    End Sub

    <Fact>
    Public Sub ProductSetForTheWebServiceHasItsOwnShape()
        SetUp()
        db.Exec("Delete From ProductType")
        db.Exec("Insert INTO ProductType(ProductTypeID, ComponentLevel) VALUES (0, 2), (1, 0)")
        db.Exec("Update Products Set ProductSet = 1; Update ProductGroup Set IsComment = 0, Deleted = 0")
        db.Exec("Insert INTO ProductGroup(ProductGroupID, ProductLevelID, AddingFromBranch, IsComment, Deleted) VALUES (13, 1, 0, 1, 0)")
        db.Exec("Insert INTO ProductDept(ProductDeptID, ProductGroupID, AddingFromBranch) VALUES (130, 13, 0)")
        db.Exec("Insert INTO Products(ProductID, ProductDeptID, AddingFromBranch, ProductSet, UpdateDate) VALUES (1300, 130, 0, 0, '2024-06-01')")
        db.Exec("Insert INTO PComponentGroup(ProductID, PGroupID, SaleMode) VALUES (1300, 3, 0)")
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)
        Dim ds As DataSet = ExportDataMySQL.ExportProductSetToBranch(db.DBUtil, db.Conn, New DataSet, 2, "'2024-01-01'", "'2024-12-31'", "", dtAllTable, ManageDataTypeMode.FromWebService)
        Assert.False(ds.Tables.Contains("AccountData") OrElse ds.Tables.Contains("ShopExtData") OrElse ds.Tables.Contains("MenuGroup"))
        Assert.True(ds.Tables.Contains("SaleMode") AndAlso ds.Tables.Contains("CommentTransDept"))
        Assert.Equal("1000,1300", IDs(ds.Tables("Products"), "ProductID"))
        Assert.True(ds.Tables("Products").Columns.Contains("MenuImageLink"))
        Assert.Equal("1300", IDs(ds.Tables("PComponentGroup"), "ProductID"))   ' only products whose type has component level 2
        Assert.Equal("1300", IDs(ds.Tables("MenuComment"), "ProductID"))      ' products of the comment group ...
        Assert.Equal("2", IDs(ds.Tables("MenuComment"), "ProductLevelID"))     ' ... given to the shop
    End Sub

    <Fact>
    Public Sub ProductSetToBranchSinceLastTransferOrForSelectedProducts()
        SetUp()
        db.Exec("Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, ResultCode, IsFromLastUpdate, LogDateTime) " &
                "VALUES (1, 1, 1, 1, 3, 2, 1, DATE_SUB(NOW(), INTERVAL 10 DAY))")
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)
        Dim ds As DataSet = ExportDataMySQL.ExportProductSetToBranch(db.DBUtil, db.Conn, New DataSet, 3, "", "", "", dtAllTable, ManageDataTypeMode.NormalMode)
        Assert.Equal("1200", IDs(ds.Tables("Products"), "ProductID"))
        Assert.Equal("4", IDs(ds.Tables("ProductPrice"), "ProductPriceID"))
        Assert.False(ds.Tables.Contains("KDS_ProductSetting"))   ' no checker system

        ' Selected products: exported whatever their date, and stamped as updated now.
        ds = ExportDataMySQL.ExportProductSetToBranch(db.DBUtil, db.Conn, New DataSet, 3, "", "", "1201", dtAllTable, ManageDataTypeMode.NormalMode)
        Assert.Equal("1201", IDs(ds.Tables("Products"), "ProductID"))
        Assert.True(CDate(db.Scalar("Select UpdateDate From Products Where ProductID = 1201")) > Now.AddMinutes(-5))

        ' Prices from price groups when program property 14 says so.
        db.Exec("Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 14, 1, 1)")
        db.Exec("Insert INTO ProductPriceGroup(PriceGroupID, Deleted) VALUES (1, 0), (2, 0)")
        db.Exec("Insert INTO ProductPriceGroupShop(PriceGroupID, ShopID) VALUES (1, 3), (2, 2)")
        db.Exec("Insert INTO ProductPriceGroupDate(PriceGroupDateID, PriceGroupID, Deleted, FromDate, ToDate) VALUES (1, 1, 0, '2024-01-01', '2024-12-31'), (2, 2, 0, '2024-01-01', '2024-12-31')")
        db.Exec("Insert INTO ProductPriceGroupData(PriceGroupDateID, PriceGroupID, ProductID) VALUES (1, 1, 1200), (2, 2, 1200)")
        ds = ExportDataMySQL.ExportProductSetToBranch(db.DBUtil, db.Conn, New DataSet, 3, "'2024-01-01'", "", "", dtAllTable, ManageDataTypeMode.NormalMode)
        Assert.Equal("1,1200", IDs(ds.Tables("ProductPrice"), "PriceGroupID") & "," & IDs(ds.Tables("ProductPrice"), "ProductID"))
        Assert.Equal(#1/1/2024#, CDate(ds.Tables("ProductPrice").Rows(0)("FromDate")))
        Assert.False(ds.Tables.Contains("ProductPriceOverWrite"))
    End Sub

    <Fact>
    Public Sub ProductSetToHQTakesWhatTheBranchAddedItself()
        SetUp()
        Dim ds As DataSet = ExportDataMySQL.ExportProductSetToHQ(db.DBUtil, db.Conn, New DataSet, 2, "'2024-01-01'", "'2024-12-31'", ManageDataTypeMode.NormalMode)
        Assert.Equal("20", IDs(ds.Tables("ProductGroup"), "ProductGroupID"))
        Assert.Equal("200", IDs(ds.Tables("ProductDept"), "ProductDeptID"))
        Assert.Equal("2000", IDs(ds.Tables("Products"), "ProductID"))
        Assert.Equal("3", IDs(ds.Tables("ProductPrice"), "ProductPriceID"))
        Assert.Equal("5", IDs(ds.Tables("PComponentGroup"), "PGroupID"))
        Assert.Equal("9", IDs(ds.Tables("ProductComponent"), "MaterialID"))

        ' A shop that added nothing: the same tables, empty.
        ds = ExportDataMySQL.ExportProductSetToHQ(db.DBUtil, db.Conn, New DataSet, 3, "'2024-01-01'", "'2024-12-31'", ManageDataTypeMode.NormalMode)
        For Each t As String In {"ProductGroup", "ProductDept", "Products", "ProductPrice", "PComponentGroup", "ProductComponent"}
            Assert.Equal(0, ds.Tables(t).Rows.Count)
        Next
    End Sub
End Class
