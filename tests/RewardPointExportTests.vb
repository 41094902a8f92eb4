''' <summary>
''' Reward point history (CRM names for -89) and reward/redeem point settings; unlinked settings marked deleted.
''' </summary>
Public Class RewardPointExportTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    <Fact>
    Public Sub ExportRewardPointHistory_ExportsTheShopsHistoryByRangeOrUnsentAndCrmNamesForHQ()
        ' ClearAll runs first, so the only rows present are the ones seeded below.
        db.ClearAll()
        db.Exec("Insert INTO ProductLevel(ProductLevelID, ProductLevelCode, ProductLevelName) VALUES (1, 'HQ', 'Head office'), (2, 'S2', 'Shop 2');" &
                "Insert INTO Property(BrandID, BrandName) VALUES (7, 'Brand');" &
                "Insert INTO RewardPointHistory(HistoryComputerID, HistoryID, ShopID, HistoryDateTime, AlreadyExportToHQ) VALUES " &
                "(1, 'R1', 2, @d1, 0), (1, 'R2', 2, @d30, 0), (1, 'R3', 3, @d1, 0), (2, 'R4', 2, @d2, 1);" &
                "Insert INTO Members(MemberID, AlreadyExportToHQ, UpdateDate) VALUES (1, 0, Now()), (2, 1, Now());" &
                "Insert INTO RewardPointTransactionOfflineMember(ComputerID, TransactionID, AlreadyExportToHQ, HistoryDateTime) VALUES (1, 1, 0, Now()), (1, 2, 1, Now());")

        ' The range export for shop 2 returns R1 and R4 whether or not they were sent. R3 is
        ' dropped as shop 3's, and R2 because its date lies outside the range. Only one table
        ' comes back.
        Dim ds As DataSet = ExportDataMySQL.ExportRewardPointHistory(db.DBUtil, db.Conn, Ago(5), Ago(-1), 2, 1, New DataSet, 14, ManageDataTypeMode.NormalMode, db.AllTables(), "", False)
        Assert.Equal("R1,R4", Sets(ds, "RewardPointHistory.HistoryID"))
        Assert.Equal(1, ds.Tables.Count)

        ' Auto export to HQ: the rows not yet sent, with the members and offline-member transactions not yet sent.
        ds = ExportDataMySQL.ExportRewardPointHistory(db.DBUtil, db.Conn, "", "", 2, 1, New DataSet, 14, ManageDataTypeMode.AutoExportToHQ, db.AllTables(), "", False)
        Assert.Equal("R1,R2|1|1", Sets(ds, "RewardPointHistory.HistoryID", "Members.MemberID", "RewardPointTransactionOfflineMember.TransactionID"))

        ' CRM type at HQ (from shop 1, so toShopID's rows) with shop and brand; the offline table absent is skipped.
        ds = ExportDataMySQL.ExportRewardPointHistory(db.DBUtil, db.Conn, "", "", 1, 2, New DataSet, ExportDataTypeForHq.BranchRewardPoint, ManageDataTypeMode.NormalMode,
                                                     db.AllTables("RewardPointTransactionOfflineMember"), "", False)
        Assert.Equal("R1:S2:Shop 2:7:Brand,R2:S2:Shop 2:7:Brand", Sets(ds, "CRMRewardPointHistory.HistoryID.ShopCode.ShopName.BrandID.BrandName"))
        Assert.Equal("1", Sets(ds, "Members.MemberID"))
        Assert.Equal(2, ds.Tables.Count)
    End Sub

    <Fact>
    Public Sub ExportRewardRedeemPointSetting_ExportsSettingsLinkedToTheShopAndListsUnlinkedOnesForDelete()
        db.ClearAll()
        ' The product-to-shop path is Products → ProductDept → ProductGroup → ProductLevel. So 101
        ' and 102 belong to shop 2, and 901 belongs to shop 1.
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShopLink) VALUES (1, 0), (2, 0);" &
                "Insert INTO ProductGroup(ProductGroupID, ProductLevelID) VALUES (10, 1), (20, 2);" &
                "Insert INTO ProductDept(ProductDeptID, ProductGroupID) VALUES (100, 10), (200, 20);" &
                "Insert INTO Products(ProductID, ProductDeptID, Deleted) VALUES (101, 200, 0), (102, 200, 0), (901, 100, 0);" &
                "Insert INTO RewardPointSetting(RewardSettingID, UpdateDate) VALUES (1, @d1), (2, @d1), (3, @d30), (4, NULL);" &
                "Insert INTO RewardPointShopLink(RewardSettingID, ShopID) VALUES (1, 2), (2, 3), (3, 2), (4, 2), (1, 3);" &
                "Insert INTO RewardPointProductSetting(RewardSettingID, ProductID) VALUES (1, 101), (1, 901), (3, 102);" &
                "Insert INTO RewardPointPaymentSetting(RewardSettingID) VALUES (4), (3);" &
                "Insert INTO RedeemPointSetting(RedeemID, UpdateDate) VALUES (10, @d1), (11, @d1);" &
                "Insert INTO RedeemPointShopLink(RedeemID, ShopID) VALUES (10, 2), (11, 3);" &
                "Insert INTO RedeemPointProduct(RedeemID, ProductID) VALUES (10, 101), (10, 901);" &
                "Insert INTO RedeemPointPaymentAmountButton(RedeemAmountID, RedeemID) VALUES (1, 10), (2, 11);")

        ' Settings must be linked to shop 2 and either dated in the range or have no UpdateDate.
        ' Only links to shop 2 are exported, so 1:3 is left out.
        Dim ds As DataSet = ExportDataMySQL.ExportRewardRedeemPointSetting(db.DBUtil, db.Conn, New DataSet, Ago(5), Ago(-1), 2, db.AllTables(), ManageDataTypeMode.NormalMode)

        ' 2 is not linked to shop 2, 3 changed before the range; 4 has no UpdateDate and always goes. 901 is not a product of the shop.
        Assert.Equal("1,4|1:2,4:2|1:101|4", Sets(ds, "RewardPointSetting.RewardSettingID", "RewardPointShopLink.RewardSettingID.ShopID", "RewardPointProductSetting.RewardSettingID.ProductID", "RewardPointPaymentSetting.RewardSettingID"))
        Assert.Equal("10|10|10:101|1", Sets(ds, "RedeemPointSetting.RedeemID", "RedeemPointShopLink.RedeemID", "RedeemPointProduct.RedeemID.ProductID", "RedeemPointPaymentAmountButton.RedeemAmountID"))
        ' Reward 2 and redeem 11 have no link to shop 2 and are listed for delete. Reward 3 is
        ' linked but out of range, so it is neither exported nor deleted.
        ' AllProductForRedeemReward holds every live product of the shop.
        Assert.Equal("2|11|101,102", Sets(ds, "DeleteRewardPointSetting.RewardSettingID", "DeleteRedeemPointSetting.RedeemID", "AllProductForRedeemReward.ProductID"))
        ' No ProductInShop work table may be left after the export.
        Assert.Equal(0L, db.Scalar("Select Count(*) From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'ProductInShop'"))

        ' Optional setting tables that are absent are left out.
        ds = ExportDataMySQL.ExportRewardRedeemPointSetting(db.DBUtil, db.Conn, New DataSet, Ago(5), Ago(-1), 2,
                                                           db.AllTables("RewardPointMemberGroupSetting", "RewardPointSpecialDaySetting", "RewardPointPaymentSetting", "RedeemPointPaymentAmountButton"), ManageDataTypeMode.NormalMode)
        ' With the four optional setting tables taken off the table list, their tables are left
        ' out of the result.
        Assert.Equal(10, ds.Tables.Count)
    End Sub

    <Fact>
    Public Sub SetDeleteRewardRedeemNotInAllShopLink_UnlinksTheShopAndFlagsSettingsLinkedToNoShop()
        db.ClearAll()
        db.Exec("Insert INTO RewardPointSetting(RewardSettingID, Deleted) VALUES (1, 0), (2, 0), (3, 0), (5, 0);" &
                "Insert INTO RewardPointShopLink(RewardSettingID, ShopID) VALUES (1, 2), (2, 2), (2, 3), (5, 3);" &
                "Insert INTO RedeemPointSetting(RedeemID, Deleted) VALUES (10, 0), (11, 0);" &
                "Insert INTO RedeemPointShopLink(RedeemID, ShopID) VALUES (10, 2), (11, 4);")
        Dim rewards As DataTable = db.List("Select RewardSettingID From RewardPointSetting Where RewardSettingID IN (1, 2)")
        Dim redeems As DataTable = db.List("Select RedeemID From RedeemPointSetting Where RedeemID = 10")

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' True points the call at the reward tables, and False at the redeem tables. Each
            ' removes the given settings' links to shop 2.
            ImportDataMySQL.SetDeleteRewardRedeemNotInAllShopLink(db.DBUtil, db.Conn, tr, rewards, 2, True)
            ImportDataMySQL.SetDeleteRewardRedeemNotInAllShopLink(db.DBUtil, db.Conn, tr, redeems, 2, False)
            tr.Commit()
        End Using

        Assert.Equal("2:3,5:3", db.Sets("RewardPointShopLink.RewardSettingID.ShopID"))
        ' Setting 1 lost its only link and is flagged, while 2 still links to shop 3. Setting 3
        ' was never passed in but had no link at all, so it is flagged too. Setting 5 keeps its
        ' link.
        Assert.Equal("1:1,2:0,3:1,5:0", db.Sets("RewardPointSetting.RewardSettingID.Deleted"))
        ' Redeem 10 lost its only link and is flagged. Redeem 11 still links to shop 4.
        Assert.Equal("10:1,11:0", db.Sets("RedeemPointSetting.RedeemID.Deleted"))

        ' An empty table unlinks nothing; settings already without a link are flagged again.
        db.Exec("Update RewardPointSetting Set Deleted = 0")
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' An empty clone removes no links. The flag pass still runs and marks 1 and 3 again,
            ' since neither has any link left.
            ImportDataMySQL.SetDeleteRewardRedeemNotInAllShopLink(db.DBUtil, db.Conn, tr, rewards.Clone(), 3, True)
            tr.Commit()
        End Using
        Assert.Equal("2:3,5:3", db.Sets("RewardPointShopLink.RewardSettingID.ShopID"))
        Assert.Equal("1:1,2:0,3:1,5:0", db.Sets("RewardPointSetting.RewardSettingID.Deleted"))
    End Sub

End Class
