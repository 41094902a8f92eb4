''' <summary>Promotions, coupons, vouchers and packages; promotion and voucher replace at the branch.</summary>
Public Class PromotionTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Shared fixture; each test starts with ClearAll.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub AddPromotions()
        db.ClearAll()
        ' Shop 2's products are in department 200, and 103 is flagged deleted; 901 belongs to
        ' level 1. Promotion 15's only product is 901, but it is reachable from 10 as a sub level.
        ' Promotion 10 links voucher types 50 and 51, and 51 carries an expiry date.
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShopLink) VALUES (1, 0), (2, 0);" &
                "Insert INTO ProductGroup(ProductGroupID, ProductLevelID) VALUES (10, 1), (20, 2);" &
                "Insert INTO ProductDept(ProductDeptID, ProductGroupID) VALUES (100, 10), (200, 20);" &
                "Insert INTO Products(ProductID, ProductDeptID, Deleted) VALUES (101, 200, 0), (102, 200, 0), (103, 200, 1), (901, 100, 0);" &
                "Insert INTO PromotionPriceGroup(PriceGroupID, TypeID, PriceToDate, NextReceiptCouponVoucherTypeID, UpdateDate) VALUES " &
                "(10, 4, NULL, 0, Now()), (11, 1, NULL, 0, Now()), (12, 4, NULL, 0, Now()), (13, 7, NULL, 0, Now()), (14, 4, @d1, 0, @d30), (15, 4, NULL, 0, Now());" &
                "Insert INTO PromotionDiscount(PriceGroupID, ProductID) VALUES (10, 101), (12, 101), (13, 101), (14, 101), (15, 901);" &
                "Insert INTO PromotionProducts(PriceGroupID, ProductID) VALUES (11, 102), (11, 103);" &
                "Insert INTO PromotionLevels(PromotionLevelID, PriceGroupID, SubPriceGroupID) VALUES (1, 10, 15);" &
                "Insert INTO PromotionShopLink(PriceGroupID, ShopID) VALUES (10, 2), (11, 2), (13, 2), (14, 2), (15, 2), (12, 3);" &
                "Insert INTO PromotionLink(PriceGroupID, LinkID) VALUES (10, 50), (10, 51);" &
                "Insert INTO VoucherDetail(VoucherTypeID, Activated, Deleted, ExpireDate) VALUES (50, 1, 0, NULL), (51, 1, 0, @d1);" &
                "Insert INTO Vouchers(VoucherTypeID, VoucherID, ComputerID) VALUES (50, 2, 1), (50, 1, 1), (51, 1, 1);" &
                "Insert INTO ReceiptPromotionHeaderFooter(PriceGroupID) VALUES (10), (12);")
    End Sub

    <Fact>
    Public Sub ExportPromotionSet_ExportsTheShopsPromotionsWithProductsAndVouchers()
        AddPromotions()

        ' Exports for shop 2 from five days back, with no end date and every table.
        Dim ds As DataSet = ExportDataMySQL.ExportPromotionSet(db.DBUtil, db.Conn, New DataSet, Ago(5), "", 1, 2, db.AllTables(), ManageDataTypeMode.NormalMode)

        ' 12 is not linked to shop 2, 13 is type 7, 14 expired before the range; 15 has only another shop's product but is a sub level of 10.
        Assert.Equal("10,11,15", Sets(ds, "PromotionPriceGroup.PriceGroupID"))
        ' The delete data holds SQL lists: the exported promotions, and those linked only to other
        ' shops, here 12.
        Assert.Equal("(10, 11, 15):(12)", Sets(ds, "ExportPromotionDeleteData.PromotionPriceGroupData.PromotionPriceNotInShop"))
        ' Several tables are joined by "|". Promotion 11 keeps product 102 only, and promotion 15
        ' appears through PromotionLevels as the sub level of 10.
        Assert.Equal("10:101|11:102|15", Sets(ds, "PromotionDiscount.PriceGroupID.ProductID", "PromotionProducts.PriceGroupID.ProductID", "PromotionLevels.SubPriceGroupID"))   ' deleted product 103 left out
        Assert.Equal("10:2,11:2,15:2", Sets(ds, "PromotionShopLink.PriceGroupID.ShopID"))
        Assert.Equal("10", Sets(ds, "ReceiptPromotionHeaderFooter.PriceGroupID"))
        ' Only voucher type 50 survives, with its vouchers listed by VoucherID, 1 before 2.
        Assert.Equal("50|50:1,50:2", Sets(ds, "PromotionVoucherDetail.VoucherTypeID", "PromotionVouchers.VoucherTypeID.VoucherID"))   ' 51 expired
        ' None of the named work tables may still exist after the export. COUNT comes back as a
        ' Long, hence 0L.
        Assert.Equal(0L, db.Scalar("Select Count(*) From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME IN ('ProductInShop', 'PromotionProductInShop', 'ExportVoucherDetail')"))

        ' No transfer logged: ten years back (14 too); absent optional tables are not exported.
        ds = ExportDataMySQL.ExportPromotionSet(db.DBUtil, db.Conn, New DataSet, "", "", 1, 2, db.AllTables("ReceiptPromotionHeaderFooter"), ManageDataTypeMode.NormalMode)
        Assert.Equal("10,11,14,15", Sets(ds, "PromotionPriceGroup.PriceGroupID"))
        Assert.False(ds.Tables.Contains("ReceiptPromotionHeaderFooter"))

        ' A next-receipt coupon goes as the voucher type it names, not as a promotion whose links are read.
        db.Exec("Update PromotionPriceGroup Set NextReceiptCouponVoucherTypeID = 11 Where PriceGroupID = 10;" &
                "Insert INTO VoucherDetail(VoucherTypeID, Activated, Deleted) VALUES (11, 1, 0), (60, 1, 0); Insert INTO PromotionLink(PriceGroupID, LinkID) VALUES (11, 60)")
        ds = ExportDataMySQL.ExportPromotionSet(db.DBUtil, db.Conn, New DataSet, Ago(5), "", 1, 2, db.AllTables(), ManageDataTypeMode.NormalMode)
        Assert.Equal("11,50", Sets(ds, "PromotionVoucherDetail.VoucherTypeID"))
    End Sub

    <Fact>
    Public Sub ExportCouponSetFromHQ_ExportsVouchersNotExpiredOrDeleted()
        ' Voucher 51 is expected to drop out as expired and 52 as deleted. Ranges and vouchers
        ' follow the voucher types kept.
        db.ClearAll()
        db.Exec("Insert INTO VoucherDetail(VoucherTypeID, Deleted, ExpireDate) VALUES (50, 0, NULL), (51, 0, @d1), (52, 1, NULL), (53, 0, @f1);" &
                "Insert INTO VoucherRange(VoucherTypeID) VALUES (50), (51), (53);" &
                "Insert INTO Vouchers(VoucherTypeID, VoucherID, ComputerID) VALUES (53, 1, 1), (50, 2, 1), (51, 1, 1);")

        Dim ds As DataSet = ExportDataMySQL.ExportCouponSetFromHQ(db.DBUtil, db.Conn, New DataSet)
        ' Vouchers are listed as type:ID in type order, whatever order they were inserted in.
        Assert.Equal("50,53|50,53|50:2,53:1", Sets(ds, "VoucherDetail.VoucherTypeID", "VoucherRange.VoucherTypeID", "Vouchers.VoucherTypeID.VoucherID"))
    End Sub

    <Fact>
    Public Sub ExportProductPackageSet_ExportsPackagesChangedInTheRangeWithHistory()
        ' Level 2's P1 is dated inside the range and P2 outside it; level 3's P1 is dated now.
        db.ClearAll()
        db.Exec("Insert INTO PackageDetail(ProductLevelID, PackageID, UpdateDate) VALUES (2, 'P1', @d1), (2, 'P2', @d30), (3, 'P1', Now());" &
                "Insert INTO PackageHistory(ProductLevelID, PackageID) VALUES (2, 'P1'), (2, 'P2'), (3, 'P1');" &
                "Insert INTO PackageFreeProductHistory(ProductLevelID, PackageID) VALUES (2, 'P1'), (2, 'P2');")

        Dim ds As DataSet = ExportDataMySQL.ExportProductPackageSet(db.DBUtil, db.Conn, New DataSet, 2, 1, Ago(5), Ago(-1), ManageDataTypeMode.NormalMode)

        ' Level 3's P1 is exported too, and the history tables follow the packages exported.
        ' Free-product history has no level-3 row, so it gives only 2:P1.
        Assert.Equal("2:P1,3:P1|2:P1,3:P1|2:P1", Sets(ds, "PackageDetail.ProductLevelID.PackageID", "PackageHistory.ProductLevelID.PackageID", "PackageFreeProductHistory.ProductLevelID.PackageID"))
    End Sub

    <Fact>
    Public Sub DeleteAllPromotionDataInDatabase_RemovesTheShopsRowsAndFlagsPromotionsWithoutProducts()
        db.ClearAll()
        ' Promotions 20 and 40 have products, 30 is a sub level of 40, and 10 is the one being
        ' deleted. Shop links cover shops 2 and 3.
        db.Exec("Insert INTO PromotionPriceGroup(PriceGroupID, Deleted) VALUES (10, 0), (20, 0), (30, 0), (40, 0);" &
                "Insert INTO PromotionDiscount(PriceGroupID, ProductID) VALUES (10, 101), (20, 201);" &
                "Insert INTO PromotionProducts(PriceGroupID, ProductID) VALUES (10, 101), (40, 401);" &
                "Insert INTO PromotionLevels(PromotionLevelID, PriceGroupID, SubPriceGroupID) VALUES (1, 10, 11), (2, 40, 30);" &
                "Insert INTO PromotionShopLink(PriceGroupID, ShopID) VALUES (10, 2), (12, 2), (12, 3), (20, 2);" &
                "Insert INTO ReceiptPromotionHeaderFooter(PriceGroupID) VALUES (10), (20);" &
                "Insert INTO PromotionLockPayType(PriceGroupID) VALUES (10);")
        ' The delete table carries SQL lists in string columns: promotion IDs, product IDs and
        ' promotions not in the shop.
        Dim del As New DataTable("ExportPromotionDeleteData")
        del.Columns.Add("PromotionPriceGroupData")
        del.Columns.Add("ProductData")
        del.Columns.Add("PromotionPriceNotInShop")
        Dim dsUpdate As New DataSet
        ' A clone is added, so del itself stays empty for the second call.
        dsUpdate.Tables.Add(del.Clone())
        dsUpdate.Tables(0).Rows.Add("(10)", "(101)", "(12)")
        ' An empty ReceiptPromotionHeaderFooter marks that table as received, which is why its
        ' rows for promotion 10 are removed.
        dsUpdate.Tables.Add(New DataTable("ReceiptPromotionHeaderFooter"))

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteAllPromotionDataInDatabase(db.DBUtil, db.Conn, tr, dsUpdate.Tables(0), dsUpdate, 2)
            tr.Commit()
        End Using

        ' Rows of promotion 10 and product 101 go. Shop 2's links to 10 and 12 go, while 12:3 and
        ' 20:2 stay.
        Assert.Equal("201|401|40|12:3,20:2", db.Sets("PromotionDiscount.ProductID", "PromotionProducts.ProductID", "PromotionLevels.PriceGroupID", "PromotionShopLink.PriceGroupID.ShopID"))
        ' Header/footer rows go as that table was received; the pay-type lock was not, so it stays.
        Assert.Equal("20|10", db.Sets("ReceiptPromotionHeaderFooter.PriceGroupID", "PromotionLockPayType.PriceGroupID"))
        ' 10 is gone; those with products (20, 40) or a sub level of them (30) stay active.
        Assert.Equal("20:0,30:0,40:0", db.Sets("PromotionPriceGroup.PriceGroupID.Deleted"))

        ' An empty delete table deletes nothing; promotions left without products are flagged.
        db.Exec("Delete From PromotionProducts")
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteAllPromotionDataInDatabase(db.DBUtil, db.Conn, tr, del, New DataSet, 2)
            tr.Commit()
        End Using
        ' Now 40 has no products and 30 hangs only off 40, so both are flagged deleted. 20 keeps
        ' its discount product and stays active, and the shop links are untouched.
        Assert.Equal("12:3,20:2|20:0,30:1,40:1", db.Sets("PromotionShopLink.PriceGroupID.ShopID", "PromotionPriceGroup.PriceGroupID.Deleted"))
    End Sub

    <Fact>
    Public Sub DeleteAllVoucherDetailAndAddDataToDatabase_ReplacesReceivedVouchersAndFlagsUnusedOnes()
        db.ClearAll()
        ' 50 is not yet activated, 60 is linked only to a type-1 promotion, 70 is not in the table
        ' yet and is referenced by a redeem setting, and 80 is a next-receipt coupon.
        db.Exec("Insert INTO VoucherDetail(VoucherTypeID, Activated, Deleted) VALUES (50, 0, 0), (60, 1, 0), (80, 1, 0);" &
                "Insert INTO VoucherRange(VoucherTypeID) VALUES (50), (60);" &
                "Insert INTO PromotionPriceGroup(PriceGroupID, TypeID, Deleted, NextReceiptCouponVoucherTypeID) VALUES (10, 4, 0, 80), (11, 1, 0, 0);" &
                "Insert INTO PromotionLink(PriceGroupID, LinkID) VALUES (10, 50), (11, 60);" &
                "Insert INTO RedeemPointSetting(RedeemID, RedeemTypeID, Deleted, CouponVoucherTypeID) VALUES (1, 2, 0, 70);")
        ' The "1 = 0" filter gives an empty table with VoucherDetail's column types for the
        ' received rows.
        Dim dt As DataTable = db.List("Select VoucherTypeID, Activated, Deleted, ExpireDate From VoucherDetail Where 1 = 0")
        dt.Rows.Add(50, 1, 0, Now.Date.AddDays(10))
        dt.Rows.Add(70, 1, 0, DBNull.Value)

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteAllVoucherDetailAndAddDataToDatabase(db.DBUtil, db.Conn, tr, dt, False, "")
            tr.Commit()
        End Using

        ' 50 replaced, 70 added; 60 (only on a type-1 promotion) flagged deleted, 80 kept as next-receipt coupon; range of 50 removed.
        Assert.Equal("50:1:0,60:1:1,70:1:0,80:1:0|60", db.Sets("VoucherDetail.VoucherTypeID.Activated.Deleted", "VoucherRange.VoucherTypeID"))

        ' An empty table deletes and adds nothing.
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteAllVoucherDetailAndAddDataToDatabase(db.DBUtil, db.Conn, tr, dt.Clone(), False, "")
            tr.Commit()
        End Using
        ' Four voucher types (50, 60, 70, 80) and 60's range remain unchanged.
        Assert.Equal("4|1", db.Scalar("Select Count(*) From VoucherDetail") & "|" & db.Scalar("Select Count(*) From VoucherRange"))
    End Sub


    <Fact>
    Public Sub MemberPromotionPackageCheckKeepsTheCallersTransaction()
        ' A received package P1 stamped now.
        Dim package As DataTable = db.Shape("MemberPromotionPackage", {"PackageID", "P1", "UpdateDate", Now})
        ' The call is made inside the fixture's RolledBack check with the caller's transaction,
        ' and that check must report true.
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CheckAndRemoveMemberPromotionPackageDataThatNotToBeUpdate(db.DBUtil, db.Conn, tr, package, db.Shape("MemberPromotionPackageComponent"), 2, False)))
        ' The received package row is not removed from the table.
        Assert.Equal(1, package.Rows.Count)
    End Sub
End Class
