''' <summary>
''' Job 15: vendors, commissions and exchange rates export.
''' </summary>
Public Class Job15Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    Private ReadOnly fromDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(-5))
    Private ReadOnly toDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(1))

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub Reset()
        For Each t As String In {"VendorGroup", "Vendors", "ProductGroup", "ProductDept", "Products", "Commission", "CommissionLevels", "CommissionProducts",
                                 "CommissionStaff", "ExchangeRate_Currency", "ExchangeRate_ExchangeGroup", "ExchangeRate_ExchangeTable",
                                 "ExchangeRate_ShopLink", "ExchangeRate_Config", "TransferDataLog"}
            db.Exec("Delete From " & t)
        Next
    End Sub

    Private Function AllTables(ByVal ParamArray absent() As String) As DataTable
        Dim dt As DataTable = db.List("Select TABLE_NAME as Name From information_schema.TABLES Where TABLE_SCHEMA = DATABASE()")
        For Each name As String In absent
            dt.Select("Name = '" & name & "'")(0).Delete()
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    Private Shared Function Ids(ByVal dt As DataTable, ByVal column As String) As String
        Dim values As New List(Of String)
        For Each r As DataRow In dt.Rows
            values.Add(CStr(r(column)))
        Next
        values.Sort(StringComparer.Ordinal)
        Return String.Join(",", values)
    End Function

    <Fact>
    Public Sub ExportVendorSet_ExportsAllVendorGroupsAndVendorsChangedInTheRange()
        Reset()
        db.Exec("Insert INTO VendorGroup(ShopID, VendorGroupID) VALUES (2, 1), (1, 1), (1, 2);" &
                "Insert INTO Vendors(VendorID, UpdateDate) VALUES (1, Now() - INTERVAL 1 DAY), (2, Now() - INTERVAL 30 DAY), (3, NULL);")

        Dim ds As DataSet = ExportDataMySQL.ExportVendorSet(db.DBUtil, db.Conn, New DataSet, 1, 2, fromDate, toDate, ManageDataTypeMode.NormalMode)

        Assert.Equal("1:1,1:2,2:1", String.Join(",", ds.Tables("VendorGroup").Rows.Cast(Of DataRow).Select(Function(r) r("ShopID") & ":" & r("VendorGroupID"))))
        Assert.Equal("1", Ids(ds.Tables("Vendors"), "VendorID"))

        ' With no transfer logged, everything changed in the last ten years (vendors without UpdateDate are not sent).
        ds = ExportDataMySQL.ExportVendorSet(db.DBUtil, db.Conn, New DataSet, 1, 2, "", "", ManageDataTypeMode.NormalMode)
        Assert.Equal("1,2", Ids(ds.Tables("Vendors"), "VendorID"))
    End Sub

    <Fact>
    Public Sub ExportCommissionSet_ExportsCommissionsWithTheProductsOfTheShop()
        Reset()
        db.Exec("Insert INTO ProductGroup(ProductGroupID, ProductLevelID, Deleted) VALUES (10, 1, 0), (20, 2, 0), (21, 2, 1);" &
                "Insert INTO ProductDept(ProductDeptID, ProductGroupID, Deleted) VALUES (100, 10, 0), (200, 20, 0), (201, 20, 1), (210, 21, 0);" &
                "Insert INTO Products(ProductID, ProductDeptID, Deleted) VALUES (101, 200, 0), (102, 200, 1), (103, 201, 0), (104, 210, 0), (901, 100, 0);" &
                "Insert INTO Commission(CommissionID) VALUES (1), (2);" &
                "Insert INTO CommissionLevels(CommissionLevelsID) VALUES (1);" &
                "Insert INTO CommissionStaff(CommissionStaffID) VALUES (1);" &
                "Insert INTO CommissionProducts(ProductID) VALUES (101), (102), (103), (104), (901);")

        Dim ds As DataSet = ExportDataMySQL.ExportCommissionSet(db.DBUtil, db.Conn, New DataSet, 2)

        Assert.Equal("1,2", Ids(ds.Tables("Commission"), "CommissionID"))
        Assert.Equal(1, ds.Tables("CommissionLevels").Rows.Count)
        Assert.Equal(1, ds.Tables("CommissionStaff").Rows.Count)
        ' Only live products in live departments and groups of shop 2.
        Assert.Equal("101", Ids(ds.Tables("CommissionProducts"), "ProductID"))

        ' A shop without products gets no commission products.
        ds = ExportDataMySQL.ExportCommissionSet(db.DBUtil, db.Conn, New DataSet, 9)
        Assert.Equal(0, ds.Tables("CommissionProducts").Rows.Count)
        Assert.Equal(2, ds.Tables("Commission").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportExchangeCurrncyRateData_ExportsChangedExchangeGroupsWithTheShopsLinks()
        Reset()
        db.Exec("Insert INTO ExchangeRate_Currency(UpdateDate) VALUES (Now()), (Now() - INTERVAL 30 DAY);" &
                "Insert INTO ExchangeRate_ExchangeGroup(ExchangeGroupID, UpdateDate) VALUES (1, Now() - INTERVAL 1 DAY), (2, Now() - INTERVAL 30 DAY), (3, NULL);" &
                "Insert INTO ExchangeRate_ExchangeTable(ExchangeGroupID, CurrencyID) VALUES (1, 1), (2, 1), (3, 2);" &
                "Insert INTO ExchangeRate_ShopLink(ExchangeGroupID, ProductLevelID) VALUES (1, 2), (1, 3), (3, 2), (2, 2);" &
                "Insert INTO ExchangeRate_Config(ExchangeRate_ConfigID) VALUES (1);")

        Dim ds As DataSet = ExportDataMySQL.ExportExchangeCurrncyRateData(db.DBUtil, db.Conn, New DataSet, 1, 2, fromDate, toDate, AllTables(), ManageDataTypeMode.NormalMode)

        Assert.Equal(2, ds.Tables("ExchangeRate_Currency").Rows.Count)
        Assert.Equal("1,3", Ids(ds.Tables("ExchangeRate_ExchangeGroup"), "ExchangeGroupID"))       ' no UpdateDate always goes
        Assert.Equal("1:1,3:2", String.Join(",", ds.Tables("ExchangeRate_ExchangeTable").Rows.Cast(Of DataRow).Select(Function(r) r("ExchangeGroupID") & ":" & r("CurrencyID"))))
        Assert.Equal("1:2,3:2", String.Join(",", ds.Tables("ExchangeRate_ShopLink").Rows.Cast(Of DataRow).Select(Function(r) r("ExchangeGroupID") & ":" & r("ProductLevelID"))))
        Assert.Equal(1, ds.Tables("ExchangeRate_Config").Rows.Count)

        ' Only an end date: every group up to it; the optional config table absent is skipped.
        ds = ExportDataMySQL.ExportExchangeCurrncyRateData(db.DBUtil, db.Conn, New DataSet, 1, 2, "", toDate, AllTables("ExchangeRate_Config"), ManageDataTypeMode.NormalMode)
        Assert.Equal("1,2,3", Ids(ds.Tables("ExchangeRate_ExchangeGroup"), "ExchangeGroupID"))
        Assert.False(ds.Tables.Contains("ExchangeRate_Config"))

        ' Without the exchange group table the data set comes back unchanged.
        Dim given As New DataSet
        Assert.Same(given, ExportDataMySQL.ExportExchangeCurrncyRateData(db.DBUtil, db.Conn, given, 1, 2, "", "", AllTables("ExchangeRate_ExchangeGroup"), ManageDataTypeMode.NormalMode))
        Assert.Equal(0, given.Tables.Count)
    End Sub

End Class
