''' <summary>
''' Vendors, commissions and exchange rates export.
''' </summary>
Public Class VendorCommissionExchangeTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' The database is shared by the tests of this class, so each test starts with ClearAll.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    <Fact>
    Public Sub ExportVendorSet_ExportsAllVendorGroupsAndVendorsChangedInTheRange()
        ' ClearAll also sets @d1 and @d30 on this connection, and the insert below uses them as
        ' dates.
        db.ClearAll()
        ' Vendor 1 changed a day ago, vendor 2 thirty days ago, and vendor 3 has no UpdateDate.
        db.Exec("Insert INTO VendorGroup(ShopID, VendorGroupID) VALUES (2, 1), (1, 1), (1, 2);" &
                "Insert INTO Vendors(VendorID, UpdateDate) VALUES (1, @d1), (2, @d30), (3, NULL);")

        ' The range runs from five days ago to tomorrow. All three vendor groups come back,
        ' including shop 2's, but only vendor 1 does: vendor 2 is too old and vendor 3 with NULL
        ' is excluded.
        Dim ds As DataSet = ExportDataMySQL.ExportVendorSet(db.DBUtil, db.Conn, New DataSet, 1, 2, Ago(5), Ago(-1), ManageDataTypeMode.NormalMode)
        Assert.Equal("1:1,1:2,2:1|1", Sets(ds, "VendorGroup.ShopID.VendorGroupID", "Vendors.VendorID"))
    End Sub

    <Fact>
    Public Sub ExportCommissionSet_ExportsCommissionsWithTheProductsOfTheShop()
        db.ClearAll()
        ' In shop 2, group 21, department 201 and product 102 are deleted. Product 103 sits under
        ' a deleted department, 104 under a deleted group, and 901 belongs to shop 1.
        db.Exec("Insert INTO ProductGroup(ProductGroupID, ProductLevelID, Deleted) VALUES (10, 1, 0), (20, 2, 0), (21, 2, 1);" &
                "Insert INTO ProductDept(ProductDeptID, ProductGroupID, Deleted) VALUES (100, 10, 0), (200, 20, 0), (201, 20, 1), (210, 21, 0);" &
                "Insert INTO Products(ProductID, ProductDeptID, Deleted) VALUES (101, 200, 0), (102, 200, 1), (103, 201, 0), (104, 210, 0), (901, 100, 0);" &
                "Insert INTO Commission(CommissionID) VALUES (1), (2);" &
                "Insert INTO CommissionLevels(CommissionLevelsID) VALUES (1);" &
                "Insert INTO CommissionStaff(CommissionStaffID) VALUES (1);" &
                "Insert INTO CommissionProducts(ProductID) VALUES (101), (102), (103), (104), (901);")

        Dim ds As DataSet = ExportDataMySQL.ExportCommissionSet(db.DBUtil, db.Conn, New DataSet, 2)

        ' Only live products in live departments and groups of shop 2.
        Assert.Equal("1,2|1|1|101", Sets(ds, "Commission.CommissionID", "CommissionLevels.CommissionLevelsID", "CommissionStaff.CommissionStaffID", "CommissionProducts.ProductID"))

        ' A shop without products gets the commissions but no commission products.
        ds = ExportDataMySQL.ExportCommissionSet(db.DBUtil, db.Conn, New DataSet, 9)
        ' The empty text after "|" shows that the CommissionProducts table is present but has no
        ' rows.
        Assert.Equal("1,2|", Sets(ds, "Commission.CommissionID", "CommissionProducts.ProductID"))
    End Sub

    <Fact>
    Public Sub ExportExchangeCurrncyRateData_ExportsChangedExchangeGroupsWithTheShopsLinks()
        db.ClearAll()
        db.Exec("Insert INTO ExchangeRate_Currency(UpdateDate) VALUES (Now()), (@d30);" &
                "Insert INTO ExchangeRate_ExchangeGroup(ExchangeGroupID, UpdateDate) VALUES (1, @d1), (2, @d30), (3, NULL);" &
                "Insert INTO ExchangeRate_ExchangeTable(ExchangeGroupID, CurrencyID) VALUES (1, 1), (2, 1), (3, 2);" &
                "Insert INTO ExchangeRate_ShopLink(ExchangeGroupID, ProductLevelID) VALUES (1, 2), (1, 3), (3, 2), (2, 2);" &
                "Insert INTO ExchangeRate_Config(ExchangeRate_ConfigID) VALUES (1);")

        ' Group 1 falls in the range and group 3 has no UpdateDate, so both are kept, unlike
        ' vendors with NULL. Group 2 is dropped together with its rate and its link. The link of
        ' group 1 to shop 3 is left out.
        Dim ds As DataSet = ExportDataMySQL.ExportExchangeCurrncyRateData(db.DBUtil, db.Conn, New DataSet, 1, 2, Ago(5), Ago(-1), db.AllTables(), ManageDataTypeMode.NormalMode)

        ' All currencies; groups changed in the range or without UpdateDate, with their rates and their links to shop 2.
        Assert.Equal(2, ds.Tables("ExchangeRate_Currency").Rows.Count)
        Assert.Equal("1,3|1:1,3:2|1:2,3:2|1", Sets(ds, "ExchangeRate_ExchangeGroup.ExchangeGroupID", "ExchangeRate_ExchangeTable.ExchangeGroupID.CurrencyID", "ExchangeRate_ShopLink.ExchangeGroupID.ProductLevelID", "ExchangeRate_Config.ExchangeRate_ConfigID"))

        ' Only an end date: every group up to it; the optional config table absent is skipped.
        ds = ExportDataMySQL.ExportExchangeCurrncyRateData(db.DBUtil, db.Conn, New DataSet, 1, 2, "", Ago(-1), db.AllTables("ExchangeRate_Config"), ManageDataTypeMode.NormalMode)
        ' With no start date, group 2 from thirty days ago and group 3 with NULL are both
        ' included.
        Assert.Equal("1,2,3", Sets(ds, "ExchangeRate_ExchangeGroup.ExchangeGroupID"))
        Assert.False(ds.Tables.Contains("ExchangeRate_Config"))

        ' Without the exchange group table the data set comes back unchanged.
        Dim given As New DataSet
        ' Assert.Same requires the very DataSet object that was passed in, not a copy.
        Assert.Same(given, ExportDataMySQL.ExportExchangeCurrncyRateData(db.DBUtil, db.Conn, given, 1, 2, "", "", db.AllTables("ExchangeRate_ExchangeGroup"), ManageDataTypeMode.NormalMode))
        Assert.Equal(0, given.Tables.Count)
    End Sub

End Class
