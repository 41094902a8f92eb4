''' <summary>
''' Job 11: reward point history (CRM names for -89) and reward/redeem point settings; unlinked settings marked deleted.
''' </summary>
Public Class Job11Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    Private ReadOnly fromDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(-5))
    Private ReadOnly toDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(1))

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub Reset()
        For Each t As String In {"ProductLevel", "ProductGroup", "ProductDept", "Products", "Property", "Members", "RewardPointHistory",
                                 "RewardPointTransactionOfflineMember", "RewardPointSetting", "RewardPointShopLink", "RewardPointSettingPriceLevel",
                                 "RewardPointProductSetting", "RewardPointMemberGroupSetting", "RewardPointSpecialDaySetting", "RewardPointPaymentSetting",
                                 "RedeemPointSetting", "RedeemPointShopLink", "RedeemPointProduct", "RedeemPointPaymentAmountButton", "TransferDataLog"}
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
    Public Sub ExportRewardPointHistory_ExportsTheShopsHistoryByRangeOrUnsentAndCrmNamesForHQ()
        Reset()
        db.Exec("Insert INTO ProductLevel(ProductLevelID, ProductLevelCode, ProductLevelName) VALUES (1, 'HQ', 'Head office'), (2, 'S2', 'Shop 2');" &
                "Insert INTO Property(BrandID, BrandName) VALUES (7, 'Brand');" &
                "Insert INTO RewardPointHistory(HistoryComputerID, HistoryID, ShopID, HistoryDateTime, AlreadyExportToHQ) VALUES " &
                "(1, 'R1', 2, Now() - INTERVAL 1 DAY, 0), (1, 'R2', 2, Now() - INTERVAL 30 DAY, 0), (1, 'R3', 3, Now() - INTERVAL 1 DAY, 0), (2, 'R4', 2, Now() - INTERVAL 2 DAY, 1);" &
                "Insert INTO Members(MemberID, AlreadyExportToHQ, UpdateDate) VALUES (1, 0, Now()), (2, 1, Now());" &
                "Insert INTO RewardPointTransactionOfflineMember(ComputerID, TransactionID, AlreadyExportToHQ, HistoryDateTime) VALUES (1, 1, 0, Now()), (1, 2, 1, Now());")

        Dim ds As DataSet = ExportDataMySQL.ExportRewardPointHistory(db.DBUtil, db.Conn, fromDate, toDate, 2, 1, New DataSet, 14, ManageDataTypeMode.NormalMode, AllTables(), "", False)
        Assert.Equal("R1,R4", Ids(ds.Tables("RewardPointHistory"), "HistoryID"))
        Assert.Equal(1, ds.Tables.Count)

        ' Auto export to HQ: the rows not yet sent, with members and offline-member transactions not yet sent.
        ds = ExportDataMySQL.ExportRewardPointHistory(db.DBUtil, db.Conn, "", "", 2, 1, New DataSet, 14, ManageDataTypeMode.AutoExportToHQ, AllTables(), "", False)
        Assert.Equal("R1,R2", Ids(ds.Tables("RewardPointHistory"), "HistoryID"))
        Assert.Equal("1", Ids(ds.Tables("Members"), "MemberID"))
        Assert.Equal("1", Ids(ds.Tables("RewardPointTransactionOfflineMember"), "TransactionID"))

        ' CRM type at HQ (from shop 1): toShopID's unsent history with shop and brand; offline table absent is skipped.
        ds = ExportDataMySQL.ExportRewardPointHistory(db.DBUtil, db.Conn, "", "", 1, 2, New DataSet, ExportDataTypeForHq.BranchRewardPoint, ManageDataTypeMode.NormalMode,
                                                     AllTables("RewardPointTransactionOfflineMember"), "", False)
        Dim crm As DataTable = ds.Tables("CRMRewardPointHistory")
        Assert.Equal("R1,R2", Ids(crm, "HistoryID"))
        Assert.Equal("S2|Shop 2|7|Brand", crm.Rows(0)("ShopCode") & "|" & crm.Rows(0)("ShopName") & "|" & crm.Rows(0)("BrandID") & "|" & crm.Rows(0)("BrandName"))
        Assert.Equal("1", Ids(ds.Tables("Members"), "MemberID"))
        Assert.False(ds.Tables.Contains("RewardPointHistory") OrElse ds.Tables.Contains("RewardPointTransactionOfflineMember"))
    End Sub

    <Fact>
    Public Sub ExportRewardRedeemPointSetting_ExportsSettingsLinkedToTheShopAndListsUnlinkedOnesForDelete()
        Reset()
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink) VALUES (1, 0, 0), (2, 0, 0);" &
                "Insert INTO ProductGroup(ProductGroupID, ProductLevelID) VALUES (10, 1), (20, 2);" &
                "Insert INTO ProductDept(ProductDeptID, ProductGroupID) VALUES (100, 10), (200, 20);" &
                "Insert INTO Products(ProductID, ProductDeptID, Deleted) VALUES (101, 200, 0), (102, 200, 0), (901, 100, 0);" &
                "Insert INTO RewardPointSetting(RewardSettingID, UpdateDate) VALUES (1, Now() - INTERVAL 1 DAY), (2, Now() - INTERVAL 1 DAY), (3, Now() - INTERVAL 30 DAY), (4, NULL);" &
                "Insert INTO RewardPointShopLink(RewardSettingID, ShopID) VALUES (1, 2), (2, 3), (3, 2), (4, 2), (1, 3);" &
                "Insert INTO RewardPointSettingPriceLevel(RewardSettingID) VALUES (1), (3);" &
                "Insert INTO RewardPointProductSetting(RewardSettingID, ProductID) VALUES (1, 101), (1, 901), (3, 102);" &
                "Insert INTO RewardPointMemberGroupSetting(RewardSettingID, MemberGroupID) VALUES (1, 5);" &
                "Insert INTO RewardPointSpecialDaySetting(RewardSettingID) VALUES (1), (3);" &
                "Insert INTO RewardPointPaymentSetting(RewardSettingID) VALUES (4);" &
                "Insert INTO RedeemPointSetting(RedeemID, UpdateDate) VALUES (10, Now() - INTERVAL 1 DAY), (11, Now() - INTERVAL 1 DAY);" &
                "Insert INTO RedeemPointShopLink(RedeemID, ShopID) VALUES (10, 2), (11, 3);" &
                "Insert INTO RedeemPointProduct(RedeemID, ProductID) VALUES (10, 101), (10, 901);" &
                "Insert INTO RedeemPointPaymentAmountButton(RedeemAmountID, RedeemID) VALUES (1, 10), (2, 11);")

        Dim ds As DataSet = ExportDataMySQL.ExportRewardRedeemPointSetting(db.DBUtil, db.Conn, New DataSet, fromDate, toDate, 2, AllTables(), ManageDataTypeMode.NormalMode)

        ' 2 is not linked to shop 2, 3 changed before the range; 4 has no UpdateDate and always goes.
        Assert.Equal("1,4", Ids(ds.Tables("RewardPointSetting"), "RewardSettingID"))
        Assert.Equal("1:2,4:2", String.Join(",", ds.Tables("RewardPointShopLink").Rows.Cast(Of DataRow).Select(Function(r) r("RewardSettingID") & ":" & r("ShopID"))))
        Assert.Equal("1", Ids(ds.Tables("RewardPointSettingPriceLevel"), "RewardSettingID"))
        Assert.Equal("101", Ids(ds.Tables("RewardPointProductSetting"), "ProductID"))      ' 901 is not a product of the shop
        Assert.Equal("1", Ids(ds.Tables("RewardPointMemberGroupSetting"), "RewardSettingID"))
        Assert.Equal("1", Ids(ds.Tables("RewardPointSpecialDaySetting"), "RewardSettingID"))
        Assert.Equal("4", Ids(ds.Tables("RewardPointPaymentSetting"), "RewardSettingID"))
        Assert.Equal("2", Ids(ds.Tables("DeleteRewardPointSetting"), "RewardSettingID"))
        Assert.Equal("10", Ids(ds.Tables("RedeemPointSetting"), "RedeemID"))
        Assert.Equal("10", Ids(ds.Tables("RedeemPointShopLink"), "RedeemID"))
        Assert.Equal("101", Ids(ds.Tables("RedeemPointProduct"), "ProductID"))
        Assert.Equal("1", Ids(ds.Tables("RedeemPointPaymentAmountButton"), "RedeemAmountID"))
        Assert.Equal("11", Ids(ds.Tables("DeleteRedeemPointSetting"), "RedeemID"))
        Assert.Equal("101,102", Ids(ds.Tables("AllProductForRedeemReward"), "ProductID"))
        Assert.Equal(0L, db.Scalar("Select Count(*) From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'ProductInShop'"))

        ' Optional setting tables that are absent are left out.
        ds = ExportDataMySQL.ExportRewardRedeemPointSetting(db.DBUtil, db.Conn, New DataSet, fromDate, toDate, 2,
                                                           AllTables("RewardPointMemberGroupSetting", "RewardPointSpecialDaySetting", "RewardPointPaymentSetting", "RedeemPointPaymentAmountButton"), ManageDataTypeMode.NormalMode)
        Assert.Equal(10, ds.Tables.Count)
        Assert.Equal("1,4", Ids(ds.Tables("RewardPointSetting"), "RewardSettingID"))
    End Sub

    <Fact>
    Public Sub SetDeleteRewardRedeemNotInAllShopLink_UnlinksTheShopAndFlagsSettingsLinkedToNoShop()
        Reset()
        db.Exec("Insert INTO RewardPointSetting(RewardSettingID, Deleted) VALUES (1, 0), (2, 0), (3, 0), (5, 0);" &
                "Insert INTO RewardPointShopLink(RewardSettingID, ShopID) VALUES (1, 2), (2, 2), (2, 3), (5, 3);" &
                "Insert INTO RedeemPointSetting(RedeemID, Deleted) VALUES (10, 0), (11, 0);" &
                "Insert INTO RedeemPointShopLink(RedeemID, ShopID) VALUES (10, 2), (11, 4);")
        Dim rewards As New DataTable("DeleteRewardPointSetting")
        rewards.Columns.Add("RewardSettingID", GetType(Integer))
        rewards.Rows.Add(1)
        rewards.Rows.Add(2)
        Dim redeems As New DataTable("DeleteRedeemPointSetting")
        redeems.Columns.Add("RedeemID", GetType(Integer))
        redeems.Rows.Add(10)

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.SetDeleteRewardRedeemNotInAllShopLink(db.DBUtil, db.Conn, tr, rewards, 2, True)
            ImportDataMySQL.SetDeleteRewardRedeemNotInAllShopLink(db.DBUtil, db.Conn, tr, redeems, 2, False)
            tr.Commit()
        End Using

        Assert.Equal("2:3,5:3", String.Join(",", db.List("Select RewardSettingID, ShopID From RewardPointShopLink Order by RewardSettingID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1))))
        Assert.Equal("1:1,2:0,3:1,5:0", String.Join(",", db.List("Select RewardSettingID, Deleted From RewardPointSetting Order by RewardSettingID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1))))
        Assert.Equal("10:1,11:0", String.Join(",", db.List("Select RedeemID, Deleted From RedeemPointSetting Order by RedeemID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1))))

        ' An empty table unlinks nothing; settings already without a link stay flagged.
        db.Exec("Update RewardPointSetting Set Deleted = 0")
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.SetDeleteRewardRedeemNotInAllShopLink(db.DBUtil, db.Conn, tr, rewards.Clone(), 3, True)
            tr.Commit()
        End Using
        Assert.Equal(2L, db.Scalar("Select Count(*) From RewardPointShopLink"))
        Assert.Equal("1,3", Ids(db.List("Select RewardSettingID From RewardPointSetting Where Deleted = 1"), "RewardSettingID"))
    End Sub

End Class
