''' <summary>
''' Job 8: promotions, coupons, vouchers and packages (export at HQ, promotion/voucher replace at the branch).
''' </summary>
Public Class Job08Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub Reset()
        For Each t As String In {"ProductLevel", "ProductGroup", "ProductDept", "Products", "PromotionPriceGroup", "PromotionDiscount",
                                 "PromotionProducts", "PromotionBonusProduct", "PromotionLevels", "PromotionShopLink", "PromotionLink",
                                 "ReceiptPromotionHeaderFooter", "PromotionLockPayType", "MemberPromotionPackageSetting",
                                 "MemberPromotionPackageMemberGroupSetting", "MemberPromotionPackageComponentSetting", "VoucherDetail",
                                 "VoucherRange", "Vouchers", "RedeemPointSetting", "RedeemPointShopLink", "DiscountButton",
                                 "PackageDetail", "PackageHistory", "PackageFreeProductHistory", "TransferDataLog"}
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

    Private Function TableExists(ByVal name As String) As Boolean
        Return CLng(db.Scalar("Select Count(*) From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME = '" & name & "'")) > 0
    End Function

    Private Sub AddPromotions()
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink) VALUES (1, 0, 0), (2, 0, 0), (3, 0, 0);" &
                "Insert INTO ProductGroup(ProductGroupID, ProductLevelID, Deleted) VALUES (10, 1, 0), (20, 2, 0);" &
                "Insert INTO ProductDept(ProductDeptID, ProductGroupID, Deleted) VALUES (100, 10, 0), (200, 20, 0);" &
                "Insert INTO Products(ProductID, ProductDeptID, Deleted) VALUES (101, 200, 0), (102, 200, 0), (103, 200, 1), (901, 100, 0);" &
                "Insert INTO PromotionPriceGroup(PriceGroupID, TypeID, AmountType, PriceToDate, NextReceiptCouponVoucherTypeID, Deleted, UpdateDate) VALUES " &
                "(10, 4, 0, NULL, 0, 0, Now()), (11, 1, 1, NULL, 0, 0, Now()), (12, 4, 0, NULL, 0, 0, Now()), (13, 7, 0, NULL, 0, 0, Now())," &
                "(14, 4, 0, CurDate() - INTERVAL 1 DAY, 0, 0, Now() - INTERVAL 30 DAY), (15, 4, NULL, NULL, 0, 0, Now()), (16, 4, 1, NULL, 0, 0, Now());" &
                "Insert INTO PromotionDiscount(PriceGroupID, ProductID, SaleMode, DiscountAmount) VALUES (10, 101, 1, 5), (12, 101, 1, 5), (13, 101, 1, 5), (14, 101, 1, 5), (16, 901, 1, 5);" &
                "Insert INTO PromotionProducts(PriceGroupID, ProductID) VALUES (11, 102), (11, 103);" &
                "Insert INTO PromotionBonusProduct(PriceGroupID, ProductID) VALUES (10, 102);" &
                "Insert INTO PromotionLevels(PromotionLevelID, PriceGroupID, SubPriceGroupID) VALUES (1, 10, 15);" &
                "Insert INTO PromotionShopLink(PriceGroupID, ShopID) VALUES (10, 2), (11, 2), (13, 2), (14, 2), (15, 2), (16, 2), (12, 3), (10, 3);" &
                "Insert INTO PromotionLink(PriceGroupID, LinkID) VALUES (10, 50), (10, 51);" &
                "Insert INTO VoucherDetail(VoucherTypeID, Activated, Deleted, ExpireDate) VALUES (50, 1, 0, NULL), (51, 1, 0, CurDate() - INTERVAL 1 DAY);" &
                "Insert INTO Vouchers(VoucherTypeID, VoucherID, ComputerID) VALUES (50, 2, 1), (50, 1, 1), (51, 1, 1);" &
                "Insert INTO ReceiptPromotionHeaderFooter(PriceGroupID) VALUES (10), (12);" &
                "Insert INTO PromotionLockPayType(PriceGroupID) VALUES (11);" &
                "Insert INTO MemberPromotionPackageSetting(PromotionPackageID, UpdateDate) VALUES (1, Now()), (2, Now() - INTERVAL 30 DAY);" &
                "Insert INTO MemberPromotionPackageMemberGroupSetting(PromotionPackageID, MemberGroupID) VALUES (1, 5), (2, 5);" &
                "Insert INTO MemberPromotionPackageComponentSetting(PromotionPackageID, VoucherTypeID) VALUES (1, 50);" &
                "Insert INTO DiscountButton(Type) VALUES (5), (6), (1);")
    End Sub

    <Fact>
    Public Sub ExportPromotionSet_ExportsPromotionsOfTheShopWithTheirProductsAndVouchers()
        Reset()
        AddPromotions()
        Dim fromDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(-5))

        Dim ds As DataSet = ExportDataMySQL.ExportPromotionSet(db.DBUtil, db.Conn, New DataSet, fromDate, "", 1, 2, AllTables(), ManageDataTypeMode.NormalMode)

        ' 13 is type 7, 14 expired and old, 12 not linked, 16 only has a product of another shop; 15 comes as sub level of 10.
        Assert.Equal("10,11,15", Ids(ds.Tables("PromotionPriceGroup"), "PriceGroupID"))
        Dim del As DataRow = ds.Tables("ExportPromotionDeleteData").Rows(0)
        Assert.Equal("(10, 11, 15)", CStr(del("PromotionPriceGroupData")))
        Assert.Equal("101,102,103", String.Join(",", CStr(del("ProductData")).Trim("("c, ")"c).Split(New String() {", "}, StringSplitOptions.None).OrderBy(Function(s) s)))
        Assert.Equal("(12)", CStr(del("PromotionPriceNotInShop")))
        Assert.Equal("10:101", CStr(ds.Tables("PromotionDiscount").Rows(0)("PriceGroupID")) & ":" & CStr(ds.Tables("PromotionDiscount").Rows(0)("ProductID")))
        Assert.Equal(1, ds.Tables("PromotionDiscount").Rows.Count)
        Assert.Equal("102", Ids(ds.Tables("PromotionProducts"), "ProductID"))      ' deleted product 103 left out
        Assert.Equal("102", Ids(ds.Tables("PromotionBonusProduct"), "ProductID"))
        Assert.Equal("15", Ids(ds.Tables("PromotionLevels"), "SubPriceGroupID"))
        Assert.Equal("10,11,15", Ids(ds.Tables("PromotionShopLink"), "PriceGroupID"))
        Assert.Equal("50,51", Ids(ds.Tables("PromotionLink"), "LinkID"))
        Assert.Equal("10", Ids(ds.Tables("ReceiptPromotionHeaderFooter"), "PriceGroupID"))
        Assert.Equal("11", Ids(ds.Tables("PromotionLockPayType"), "PriceGroupID"))
        Assert.Equal("1", Ids(ds.Tables("MemberPromotionPackageSetting"), "PromotionPackageID"))
        Assert.Equal(1, ds.Tables("MemberPromotionPackageMemberGroupSetting").Rows.Count)
        Assert.Equal(1, ds.Tables("MemberPromotionPackageComponentSetting").Rows.Count)
        ' Voucher 51 of the same promotion is expired.
        Assert.Equal("50", Ids(ds.Tables("PromotionVoucherDetail"), "VoucherTypeID"))
        Assert.Equal("1,2", String.Join(",", ds.Tables("PromotionVouchers").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VoucherID")))))
        Assert.Equal(0, ds.Tables("PromotionStaffs").Rows.Count)
        Assert.True(ds.Tables.Contains("PromotionMembers") AndAlso ds.Tables.Contains("PromotionMemberGroup") AndAlso ds.Tables.Contains("PromotionStaffRole"))
        ' The work tables are dropped again.
        Assert.False(TableExists("ProductInShop") OrElse TableExists("PromotionProductInShop") OrElse TableExists("ExportVoucherDetail"))
    End Sub

    <Fact>
    Public Sub ExportPromotionSet_SkipsAbsentOptionalTablesAndWebServiceTakesOnlyLocalPromotions()
        Reset()
        AddPromotions()

        ' Without a transfer log every promotion since ten years back counts; optional tables absent are not exported.
        Dim ds As DataSet = ExportDataMySQL.ExportPromotionSet(db.DBUtil, db.Conn, New DataSet, "", "", 1, 2,
                                                               AllTables("ReceiptPromotionHeaderFooter", "PromotionLockPayType", "MemberPromotionPackageSetting"), ManageDataTypeMode.NormalMode)
        ' 14 has expired but changed within those ten years.
        Assert.Equal("10,11,14,15", Ids(ds.Tables("PromotionPriceGroup"), "PriceGroupID"))
        Assert.False(ds.Tables.Contains("ReceiptPromotionHeaderFooter") OrElse ds.Tables.Contains("PromotionLockPayType") OrElse ds.Tables.Contains("MemberPromotionPackageSetting"))

        ' From the web service only types 4/5 with amount type 0 or 100, and their products and coupons.
        ds = ExportDataMySQL.ExportPromotionSet(db.DBUtil, db.Conn, New DataSet, pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(-5)), "", 1, 2, AllTables(), ManageDataTypeMode.FromWebService)
        Assert.Equal("10", Ids(ds.Tables("PromotionPriceGroup"), "PriceGroupID"))
        Assert.Equal("10:0", String.Join(",", ds.Tables("PromotionProductDiscount").Rows.Cast(Of DataRow).Select(Function(r) r("PriceGroupID") & ":" & CInt(r("DiscountAmount")))))
        Assert.Equal("10:50,10:51", String.Join(",", ds.Tables("VoucherDetail").Rows.Cast(Of DataRow).Select(Function(r) r("PriceGroupID") & ":" & r("VoucherTypeID")).OrderBy(Function(x) x)))
        Assert.Equal("5,6", Ids(ds.Tables("DiscountButton"), "Type"))
        Assert.False(ds.Tables.Contains("PromotionDiscount") OrElse ds.Tables.Contains("ExportPromotionDeleteData"))
    End Sub

    <Fact>
    Public Sub ExportCouponSetFromHQ_ExportsVouchersThatAreNotExpiredOrDeleted()
        Reset()
        db.Exec("Insert INTO VoucherDetail(VoucherTypeID, Activated, Deleted, ExpireDate) VALUES (50, 1, 0, NULL), (51, 1, 0, CurDate() - INTERVAL 1 DAY)," &
                "(52, 1, 1, CurDate() + INTERVAL 9 DAY), (53, 0, 0, CurDate() + INTERVAL 1 DAY);" &
                "Insert INTO VoucherRange(VoucherTypeID) VALUES (50), (51), (53);" &
                "Insert INTO Vouchers(VoucherTypeID, VoucherID, ComputerID) VALUES (53, 1, 1), (50, 2, 1), (50, 1, 2), (51, 1, 1);")

        Dim ds As DataSet = ExportDataMySQL.ExportCouponSetFromHQ(db.DBUtil, db.Conn, New DataSet)

        Assert.Equal("50,53", Ids(ds.Tables("VoucherDetail"), "VoucherTypeID"))
        Assert.Equal("50,53", Ids(ds.Tables("VoucherRange"), "VoucherTypeID"))
        Assert.Equal("50:1:2,50:2:1,53:1:1", String.Join(",", ds.Tables("Vouchers").Rows.Cast(Of DataRow).Select(Function(r) r("VoucherTypeID") & ":" & r("VoucherID") & ":" & r("ComputerID"))))
        Assert.False(TableExists("ExportVoucherDetail"))

        ' With no voucher at all the three tables come back empty.
        db.Exec("Delete From VoucherDetail")
        ds = ExportDataMySQL.ExportCouponSetFromHQ(db.DBUtil, db.Conn, New DataSet)
        Assert.Equal(0, ds.Tables("VoucherDetail").Rows.Count + ds.Tables("VoucherRange").Rows.Count + ds.Tables("Vouchers").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportProductPackageSet_ExportsPackagesChangedInTheRangeWithTheirHistory()
        Reset()
        db.Exec("Insert INTO PackageDetail(ProductLevelID, PackageID, UpdateDate) VALUES (2, 'P1', Now() - INTERVAL 1 DAY), (2, 'P2', Now() - INTERVAL 30 DAY), (3, 'P1', Now());" &
                "Insert INTO PackageHistory(ProductLevelID, PackageID) VALUES (2, 'P1'), (2, 'P1'), (2, 'P2'), (3, 'P1');" &
                "Insert INTO PackageFreeProductHistory(ProductLevelID, PackageID) VALUES (2, 'P1'), (2, 'P2');")
        Dim fromDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(-5))
        Dim toDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(1))

        Dim ds As DataSet = ExportDataMySQL.ExportProductPackageSet(db.DBUtil, db.Conn, New DataSet, 2, 1, fromDate, toDate, ManageDataTypeMode.NormalMode)

        Assert.Equal("2P1,3P1", String.Join(",", ds.Tables("PackageDetail").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ProductLevelID")) & CStr(r("PackageID"))).OrderBy(Function(s) s)))
        Assert.Equal(3, ds.Tables("PackageHistory").Rows.Count)
        Assert.Equal("P1", Ids(ds.Tables("PackageFreeProductHistory"), "PackageID"))

        ' With no transfer logged yet, the whole ten years back are exported.
        ds = ExportDataMySQL.ExportProductPackageSet(db.DBUtil, db.Conn, New DataSet, 2, 1, "", "", ManageDataTypeMode.NormalMode)
        Assert.Equal(3, ds.Tables("PackageDetail").Rows.Count)
        Assert.Equal(4, ds.Tables("PackageHistory").Rows.Count)
    End Sub

    Private Shared Function DeleteData(ByVal priceGroups As String, ByVal products As String, ByVal notInShop As String) As DataTable
        Dim dt As New DataTable("ExportPromotionDeleteData")
        dt.Columns.Add("PromotionPriceGroupData", GetType(String))
        dt.Columns.Add("ProductData", GetType(String))
        dt.Columns.Add("PromotionPriceNotInShop", GetType(String))
        If priceGroups IsNot Nothing Then dt.Rows.Add(priceGroups, products, notInShop)
        Return dt
    End Function

    <Fact>
    Public Sub DeleteAllPromotionDataInDatabase_RemovesTheShopsPromotionRowsAndFlagsPromotionsWithoutProducts()
        Reset()
        db.Exec("Insert INTO PromotionPriceGroup(PriceGroupID, TypeID, Deleted) VALUES (10, 4, 0), (20, 4, 0), (30, 4, 0), (40, 4, 0);" &
                "Insert INTO PromotionDiscount(PriceGroupID, ProductID) VALUES (10, 101), (20, 201);" &
                "Insert INTO PromotionProducts(PriceGroupID, ProductID) VALUES (10, 101), (40, 401);" &
                "Insert INTO PromotionLevels(PromotionLevelID, PriceGroupID, SubPriceGroupID) VALUES (1, 10, 11), (2, 40, 30);" &
                "Insert INTO PromotionLink(PriceGroupID, LinkID) VALUES (10, 50), (20, 60);" &
                "Insert INTO PromotionShopLink(PriceGroupID, ShopID) VALUES (10, 2), (12, 2), (12, 3), (20, 2);" &
                "Insert INTO ReceiptPromotionHeaderFooter(PriceGroupID) VALUES (10), (20);" &
                "Insert INTO PromotionLockPayType(PriceGroupID) VALUES (10);")
        Dim dsUpdate As New DataSet
        dsUpdate.Tables.Add(DeleteData("(10)", "(101)", "(12)"))
        dsUpdate.Tables.Add(New DataTable("ReceiptPromotionHeaderFooter"))

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteAllPromotionDataInDatabase(db.DBUtil, db.Conn, tr, dsUpdate.Tables(0), dsUpdate, 2)
            tr.Commit()
        End Using

        Assert.Equal("201", Ids(db.List("Select ProductID From PromotionDiscount"), "ProductID"))
        Assert.Equal("401", Ids(db.List("Select ProductID From PromotionProducts"), "ProductID"))
        Assert.Equal("40", Ids(db.List("Select PriceGroupID From PromotionLevels"), "PriceGroupID"))
        Assert.Equal("20", Ids(db.List("Select PriceGroupID From PromotionLink"), "PriceGroupID"))
        Assert.Equal("12:3,20:2", String.Join(",", db.List("Select PriceGroupID, ShopID From PromotionShopLink Order by PriceGroupID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1))))
        Assert.Equal("20", Ids(db.List("Select PriceGroupID From ReceiptPromotionHeaderFooter"), "PriceGroupID"))
        Assert.Equal(1L, db.Scalar("Select Count(*) From PromotionLockPayType"))   ' not in the received set: kept
        ' 10 is deleted; of the rest only those with products (20, 40) or a sub level of them (30) stay active.
        Assert.Equal("20:0,30:0,40:0", String.Join(",", db.List("Select PriceGroupID, Deleted From PromotionPriceGroup Order by PriceGroupID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1))))

        ' An empty delete table deletes nothing; promotions left without products are flagged.
        db.Exec("Delete From PromotionProducts Where PriceGroupID = 40")
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteAllPromotionDataInDatabase(db.DBUtil, db.Conn, tr, DeleteData(Nothing, Nothing, Nothing), New DataSet, 2)
            tr.Commit()
        End Using
        Assert.Equal(2L, db.Scalar("Select Count(*) From PromotionShopLink"))
        Assert.Equal("20:0,30:1,40:1", String.Join(",", db.List("Select PriceGroupID, Deleted From PromotionPriceGroup Order by PriceGroupID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1))))
    End Sub

    <Fact>
    Public Sub DeleteAllVoucherDetailAndAddDataToDatabase_ReplacesReceivedVouchersAndFlagsUnusedOnes()
        Reset()
        db.Exec("Insert INTO VoucherDetail(VoucherTypeID, Activated, Deleted, ExpireDate) VALUES (50, 0, 0, NULL), (60, 1, 0, NULL), (80, 1, 0, NULL);" &
                "Insert INTO VoucherRange(VoucherTypeID) VALUES (50), (60);" &
                "Insert INTO PromotionPriceGroup(PriceGroupID, TypeID, Deleted, NextReceiptCouponVoucherTypeID) VALUES (10, 4, 0, 80), (11, 1, 0, 0);" &
                "Insert INTO PromotionLink(PriceGroupID, LinkID) VALUES (10, 50), (11, 60);" &
                "Insert INTO RedeemPointSetting(RedeemID, RedeemTypeID, Deleted, CouponVoucherTypeID) VALUES (1, 2, 0, 70);")
        Dim dt As DataTable = db.List("Select * From VoucherDetail Where 1 = 0")
        For Each id As Integer In {50, 70}
            Dim r As DataRow = dt.NewRow()
            r("VoucherTypeID") = id
            r("Activated") = 1
            r("Deleted") = 0
            r("ExpireDate") = Now.Date.AddDays(10)
            dt.Rows.Add(r)
        Next

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteAllVoucherDetailAndAddDataToDatabase(db.DBUtil, db.Conn, tr, dt, False, "")
            tr.Commit()
        End Using

        ' 50 replaced, 70 added, 60 (linked only to a type-1 promotion) flagged deleted, 80 kept as next-receipt coupon.
        Assert.Equal("50:1:0,60:1:1,70:1:0,80:1:0", String.Join(",", db.List("Select VoucherTypeID, Activated, Deleted From VoucherDetail Order by VoucherTypeID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2))))
        Assert.Equal(Now.Date.AddDays(10), CDate(db.Scalar("Select ExpireDate From VoucherDetail Where VoucherTypeID = 50")))
        Assert.Equal("60", Ids(db.List("Select VoucherTypeID From VoucherRange"), "VoucherTypeID"))

        ' An empty table deletes and adds nothing.
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteAllVoucherDetailAndAddDataToDatabase(db.DBUtil, db.Conn, tr, dt.Clone(), False, "")
            tr.Commit()
        End Using
        Assert.Equal(4L, db.Scalar("Select Count(*) From VoucherDetail"))
        Assert.Equal(1L, db.Scalar("Select Count(*) From VoucherRange"))
    End Sub

End Class
