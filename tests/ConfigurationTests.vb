Imports System.Linq

''' <summary>
''' Configuration, permissions, pay types, discount buttons, user-define structures and transfer type settings,
''' one DataTable per table under the table's own name.
''' </summary>
Public Class ConfigurationTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' One TestDatabase instance is shared by every test in this class, so each test first deletes
    ''' and inserts the rows its assertions depend on.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ' Every DataTable is named exactly (letter case too) like a table of the database, apart from the given exceptions.
    Private Shared Sub AssertOwnNames(ByVal ds As DataSet, ByVal dtAllTable As DataTable, ByVal count As Integer, ParamArray exceptions As String())
        ' The count is checked before the names, so an extra or missing DataTable fails even when
        ' every name present matches.
        Assert.Equal(count, ds.Tables.Count)
        ' With CaseSensitive on, Select matches names with letter case, so a DataTable called
        ' "printers" would not count as table "Printers". The caller's name list keeps this
        ' setting for the rest of the test.
        dtAllTable.CaseSensitive = True
        For Each t As DataTable In ds.Tables
            ' The name must match exactly one row of the table list unless it is a listed
            ' exception. The table name is passed as the message so that a failure names the
            ' offending DataTable.
            Assert.True(Array.IndexOf(exceptions, t.TableName) >= 0 OrElse dtAllTable.Select("Name = '" & t.TableName & "'").Length = 1, t.TableName)
        Next
    End Sub

    <Fact>
    Public Sub ConfigDataIsExportedPerTableForTheShop()
        ' Shop 1 has MasterShop 5 and shop 2 has MasterShopLink 5, which is how shop 2 receives
        ' shop 1's two print-product rows. Printers and DepositShopBank are inserted out of key
        ' order. QueueTransactionConfigSetting gets only a shop-3 row, so shop 2 should get none.
        db.Exec("Delete From ProductLevel; Delete From Printers; Delete From DepositShopBank; Delete From IDRange; Delete From QRSurvey_ShopLink; " &
                "Delete From QueueTransactionConfigSetting; Delete From DeliveryTransactionConfigSetting_PrintProduct; Delete From TableNameForManageData; " &
                "Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink) VALUES (1, 5, 0), (2, 0, 5), (3, 0, 0); " &
                "Insert INTO Printers(PrinterID) VALUES (2), (1); Insert INTO DepositShopBank(ShopID) VALUES (2), (3); " &
                "Insert INTO IDRange(ProductLevelID) VALUES (2), (3); Insert INTO QRSurvey_ShopLink(ProductLevelID) VALUES (2), (3); " &
                "Insert INTO QueueTransactionConfigSetting(ProductLevelID) VALUES (3); " &
                "Insert INTO DeliveryTransactionConfigSetting_PrintProduct(ProductLevelID) VALUES (1), (1), (3); " &
                "Drop Table If Exists EDC_TypeName")   ' an optional table this database lacks
        ' The table list is read after EDC_TypeName is dropped, so the export sees that optional
        ' table as absent.
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)

        ' The last argument is the shop being exported, which is shop 2 here.
        Dim ds As DataSet = ExportDataMySQL.ExportConfigData(db.DBUtil, db.Conn, dtAllTable, New DataSet, 2)
        ' 40 DataTables are expected, and every one must carry a database table's name.
        AssertOwnNames(ds, dtAllTable, 40)
        Assert.False(ds.Tables.Contains("EDC_TypeName") OrElse ds.Tables.Contains("EDC_MappingBankDetail"))
        Assert.Equal("1,2", Keys(ds.Tables("Printers"), "PrinterID"))
        ' The empty part after the last bar is QueueTransactionConfigSetting, whose only row
        ' belongs to shop 3. Each of the other three tables keeps only its shop-2 row.
        Assert.Equal("2|2|2|", Keys(ds.Tables("DepositShopBank"), "ShopID") & "|" & Keys(ds.Tables("IDRange"), "ProductLevelID") & "|" &
                     Keys(ds.Tables("QRSurvey_ShopLink"), "ProductLevelID") & "|" & Keys(ds.Tables("QueueTransactionConfigSetting"), "ProductLevelID"))
        ' The master shop's print products, given to the shop.
        Assert.Equal("2,2", Keys(ds.Tables("DeliveryTransactionConfigSetting_PrintProduct"), "ProductLevelID"))
    End Sub

    <Fact>
    Public Sub TELROMEXSettingsGoToAFeature119ShopAndReplaceItsRowsThere()
        ' Log 1 records data type 11 going from shop 1 to shop 2. The ProgramPropertyValue row
        ' with PropertyID 119 and KeyID 2 puts shop 2 under feature 119. Feature rows exist for
        ' shops 2 and 3, and the wallet config has one row.
        db.Exec("Delete From ProductLevel; Delete From TransferDataLog; Delete From ProgramPropertyValue; Delete From TELROMEXFeatureConfigSetting; Delete From PayType_TELROMEXWalletConfig; Delete From TransferDataType; " &
                "Insert INTO ProductLevel(ProductLevelID) VALUES (2); Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, StaffID, LogDateTime, IsFromLastUpdate, ResultCode, FileName) VALUES (1, 1, 11, 1, 2, 0, NOW(), 1, 1, ''); " &
                "Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1, 119, 2, 1); " &
                "Insert INTO TELROMEXFeatureConfigSetting(ProductLevelID) VALUES (2), (3); Insert INTO PayType_TELROMEXWalletConfig VALUES (1)")
        Dim ds As DataSet = ExportDataMySQL.ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, 1, 11, 1, 0, ProgramFor.HeadQuarter, ManageDataTypeMode.NormalMode)
        ' Only shop 2's feature row is exported, even though shop 3's row also exists.
        ds = ExportDataMySQL.ExportTELROMEXLoyaltyAndEDCSettingDataSet(db.DBUtil, db.Conn, ds, 2, ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn))
        Assert.Equal("2", Keys(ds.Tables("TELROMEXFeatureConfigSetting"), "ProductLevelID"))

        ' The branch import replaces the shop's feature rows and the whole wallet config, adding no copies.
        ManageTransferLogMySQL.CreateTransferLogTempForCurrentImport(db.DBUtil, db.Conn)
        ' The data set is imported as a branch. The expected set "2,3" shows shop 2's row
        ' replacing its old copy, not adding a second one. Shop 3's row is untouched, and the
        ' wallet config still has exactly one row.
        Assert.True(UpdateDataSetInToDatabase(db.Conn, "", ds, ProgramFor.Branch, 0, 0, False, False, ""))
        Assert.Equal("2,3|1", db.Sets("TELROMEXFeatureConfigSetting.ProductLevelID", "PayType_TELROMEXWalletConfig.PayType_TELROMEXWalletConfigID"))
    End Sub

    <Fact>
    Public Sub PermissionPayTypeButtonUserDefineAndTransferTypeTables()
        ' Computers 21 and 22 belong to shop 2 and computer 31 to shop 3. The computer-keyed
        ' settings tables each hold one shop-2 computer and computer 31.
        db.Exec("Delete From ComputerAccess; Delete From ComputerName; Delete From BuzzeBee_ShopSetting; Delete From BuzzeBee_ComputerSetting; " &
                "Delete From ValueDesign_ComputerSetting; Delete From PayType; Delete From DiscountButton; Delete From TransferDataType; " &
                "Insert INTO ComputerAccess(ComputerID, ProductLevelID) VALUES (21, 2), (22, 2), (31, 3); Insert INTO ComputerName(ComputerID) VALUES (22), (31), (21); " &
                "Insert INTO BuzzeBee_ShopSetting(ProductLevelID) VALUES (2), (3); Insert INTO BuzzeBee_ComputerSetting(ComputerID) VALUES (21), (31); " &
                "Insert INTO ValueDesign_ComputerSetting(ComputerID) VALUES (22), (31); Insert INTO PayType(PayTypeID) VALUES (1), (2); " &
                "Insert INTO DiscountButton(Type) VALUES (1); Insert INTO TransferDataType(DataTypeID) VALUES (1), (2), (11)")
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)

        Dim ds As New DataSet
        ' All five exports add their tables to the same DataSet, and each call returns it for the
        ' next one.
        ds = ExportDataMySQL.ExportPermissionData(db.DBUtil, db.Conn, ds, 2)
        ds = ExportDataMySQL.ExportPayTypeData(db.DBUtil, db.Conn, ds, 2, dtAllTable)
        ds = ExportDataMySQL.ExportDiscountButtonData(db.DBUtil, db.Conn, ds)
        ds = ExportDataMySQL.ExportUserDefineStructureData(db.DBUtil, db.Conn, ds, 2)
        ds = ExportDataMySQL.ExportTransferDataTypeSetting(db.DBUtil, db.Conn, ds)
        ' 6 + 18 + 1 + 6 + 5 = 36 tables. PayTypeInComputer is the only one allowed a name that is
        ' not a database table.
        AssertOwnNames(ds, dtAllTable, 6 + 18 + 1 + 6 + 5, "PayTypeInComputer")
        Assert.Equal("1,2", Keys(ds.Tables("PayType"), "PayTypeID"))
        ' Computer 31 is left out because ComputerAccess ties it to shop 3.
        Assert.Equal("21,22", Keys(ds.Tables("PayTypeInComputer"), "ComputerID"))   ' ComputerName rows of the shop's computers
        ' BuzzeBee_ComputerSetting keeps 21 and ValueDesign_ComputerSetting keeps 22. Each had one
        ' shop-2 computer and computer 31, and only the shop-2 one is kept.
        Assert.Equal("2|21|22", Keys(ds.Tables("BuzzeBee_ShopSetting"), "ProductLevelID") & "|" & Keys(ds.Tables("BuzzeBee_ComputerSetting"), "ComputerID") & "|" &
                     Keys(ds.Tables("ValueDesign_ComputerSetting"), "ComputerID"))
        Assert.Equal(1, ds.Tables("DiscountButton").Rows.Count)
        ' TransferDataType is not filtered by shop, so all three types come out.
        Assert.Equal("1,2,11", Keys(ds.Tables("TransferDataType"), "DataTypeID"))

        ' Shop 9 has no ComputerAccess rows.
        ds = ExportDataMySQL.ExportPayTypeData(db.DBUtil, db.Conn, New DataSet, 9, dtAllTable)   ' a shop without computers
        ' Both computer-keyed tables must still be present in the DataSet, with no rows.
        Assert.Equal(0, ds.Tables("PayTypeInComputer").Rows.Count + ds.Tables("BuzzeBee_ComputerSetting").Rows.Count)
    End Sub
End Class
