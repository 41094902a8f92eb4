''' <summary>
''' Job 6: configuration, permissions, pay types, discount buttons, user-define structures and transfer type settings,
''' one DataTable per table under the table's own name.
''' </summary>
Public Class Job06Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Shared Function IDs(ByVal dt As DataTable, ByVal column As String) As String
        Dim list As New List(Of String)
        For Each r As DataRow In dt.Rows
            list.Add(CStr(r(column)))
        Next
        Return String.Join(",", list)
    End Function

    Private Shared Sub AssertTables(ByVal ds As DataSet, ByVal names As String)
        For Each name As String In names.Split(","c)
            Assert.True(ds.Tables.Contains(name.Trim()), name.Trim() & " missing")
            Assert.Equal(name.Trim(), ds.Tables(name.Trim()).TableName)   ' same letter case
        Next
    End Sub

    <Fact>
    Public Sub ConfigDataIsExportedPerTableForTheShop()
        For Each t As String In {"ProductLevel", "Printers", "DepositShopBank", "IDRange", "DeliveryTransactionConfigSetting_PrintProduct", "QRSurvey_ShopLink", "QueueTransactionConfigSetting", "TableNameForManageData"}
            db.Exec("Delete From " & t)
        Next
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink) VALUES (1, 5, 0), (2, 0, 5), (3, 0, 0)")
        db.Exec("Insert INTO Printers(PrinterID) VALUES (2), (1)")
        db.Exec("Insert INTO DepositShopBank(ShopID) VALUES (2), (3)")
        db.Exec("Insert INTO IDRange(ProductLevelID) VALUES (2), (3)")
        db.Exec("Insert INTO QRSurvey_ShopLink(ProductLevelID) VALUES (2), (3)")
        db.Exec("Insert INTO QueueTransactionConfigSetting(ProductLevelID) VALUES (3)")
        db.Exec("Insert INTO DeliveryTransactionConfigSetting_PrintProduct(ProductLevelID) VALUES (1), (1), (3)")
        db.Exec("Drop Table If Exists EDC_TypeName")   ' an optional table this database lacks
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)

        Dim ds As DataSet = ExportDataMySQL.ExportConfigData(db.DBUtil, db.Conn, dtAllTable, New DataSet, 2)
        AssertTables(ds, "Property, BankName, CreditCardType, Printers, MaterialGroupType, MagneticCardReaderSetting, MaterialBarCodeReadingSetting, " &
                     "ReasonText, ReasonTextGroup, DepositBank, DepositShopBank, SaleMode, MappingSessionDataGroupCode, MappingSessionDataGroupCodeType, " &
                     "IDRange, PropertyFunctionGroup, PropertyTextDesp, PropertyOption, FrontConfigSetting, CAC_ConfigSetting, DepositProductSetting, " &
                     "Cancan_ConfigSetting, Cancan_PaymentConfigSetting, RBSC_PaymentSetting, QRSurvey_ConfigSetting, QRSurvey_ShopLink, " &
                     "QRSurveyFullLoop_ConfigSetting, QRSurveyFullLoop_ShopCode, QueueTransactionConfigSetting, QueueTransactionConfigSaleMode, " &
                     "DeliveryTransactionConfigSetting, DeliveryTransactionConfigSetting_PrintProduct, LinkOtherSystemFeature, PrepaidCardConfig, " &
                     "iNetLoga_ConfigSetting, iNetLoga_APIType, iNetLoga_MemberGroupLink, MemberFrontFeature, MemberActivateRenewSetting, MemberActivateSetting_MemberGroup")
        Assert.False(ds.Tables.Contains("EDC_TypeName"))
        Assert.False(ds.Tables.Contains("EDC_MappingBankDetail"))
        Assert.Equal("1,2", IDs(ds.Tables("Printers"), "PrinterID"))
        Assert.Equal("2", IDs(ds.Tables("DepositShopBank"), "ShopID"))
        Assert.Equal("2", IDs(ds.Tables("IDRange"), "ProductLevelID"))
        Assert.Equal("2", IDs(ds.Tables("QRSurvey_ShopLink"), "ProductLevelID"))
        Assert.Equal(0, ds.Tables("QueueTransactionConfigSetting").Rows.Count)
        ' The master shop's print products, given to the shop.
        Assert.Equal("2,2", IDs(ds.Tables("DeliveryTransactionConfigSetting_PrintProduct"), "ProductLevelID"))
    End Sub

    <Fact>
    Public Sub PermissionPayTypeButtonUserDefineAndTransferTypeTables()
        For Each t As String In {"ComputerAccess", "ComputerName", "BuzzeBee_ShopSetting", "BuzzeBee_ComputerSetting", "ValueDesign_ComputerSetting", "PayType", "DiscountButton", "TransferDataType"}
            db.Exec("Delete From " & t)
        Next
        db.Exec("Insert INTO ComputerAccess(ComputerID, ProductLevelID) VALUES (21, 2), (22, 2), (31, 3)")
        db.Exec("Insert INTO ComputerName(ComputerID) VALUES (22), (31), (21)")
        db.Exec("Insert INTO BuzzeBee_ShopSetting(ProductLevelID) VALUES (2), (3)")
        db.Exec("Insert INTO BuzzeBee_ComputerSetting(ComputerID) VALUES (21), (31)")
        db.Exec("Insert INTO ValueDesign_ComputerSetting(ComputerID) VALUES (22), (31)")
        db.Exec("Insert INTO PayType(PayTypeID) VALUES (1), (2)")
        db.Exec("Insert INTO DiscountButton(Type) VALUES (1)")
        db.Exec("Insert INTO TransferDataType(DataTypeID) VALUES (1), (2), (11)")
        Dim dtAllTable As DataTable = ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn)

        Dim ds As New DataSet
        ds = ExportDataMySQL.ExportPermissionData(db.DBUtil, db.Conn, ds, 2)
        ds = ExportDataMySQL.ExportPayTypeData(db.DBUtil, db.Conn, ds, 2, dtAllTable)
        ds = ExportDataMySQL.ExportDiscountButtonData(db.DBUtil, db.Conn, ds)
        ds = ExportDataMySQL.ExportUserDefineStructureData(db.DBUtil, db.Conn, ds, 2)
        ds = ExportDataMySQL.ExportTransferDataTypeSetting(db.DBUtil, db.Conn, ds)
        AssertTables(ds, "PermissionGroup, PermissionGroupName, PermissionItem, PermissionItemName, PermissionCategory, PermissionCategoryName, " &
                     "PayType, PayTypeGroup, PaymentTypeMaterialDocument, PayTypeReferenceValidateSetting, PayTypeInComputer, PaymentAmountButton, " &
                     "PayType_QRPaymentConfig, PayType_PayTypeInRedeemPayment, PayType_PTTWalletPaymentConfig, BuzzeBee_ConfigSetting, " &
                     "BuzzeBee_ShopSetting, BuzzeBee_ComputerSetting, BuzzBee_APIType, BuzzeBee_PayTypeCheckCodeCondition, ValueDesign_ConfigSetting, " &
                     "ValueDesign_ComputerSetting, ValueDesign_FunctionType, ValueDesign_APIResultCodeDescription, DiscountButton, " &
                     "UserDefineData, UserDefineDataGroup, UserDefineOption, UDDType, UDDProp, MemberFrontUDD, " &
                     "TransferDataType, TransferDataTypeFor, TransferDataTypeGroupSetting, TransferDataTypeSetting, TransferDataExceptTable")
        Assert.Equal(36, ds.Tables.Count)
        Assert.Equal("1,2", IDs(ds.Tables("PayType"), "PayTypeID"))
        Assert.Equal("21,22", IDs(ds.Tables("PayTypeInComputer"), "ComputerID"))   ' ComputerName of the shop's computers
        Assert.Equal("2", IDs(ds.Tables("BuzzeBee_ShopSetting"), "ProductLevelID"))
        Assert.Equal("21", IDs(ds.Tables("BuzzeBee_ComputerSetting"), "ComputerID"))
        Assert.Equal("22", IDs(ds.Tables("ValueDesign_ComputerSetting"), "ComputerID"))
        Assert.Equal(1, ds.Tables("DiscountButton").Rows.Count)
        Assert.Equal("1,2,11", IDs(ds.Tables("TransferDataType"), "DataTypeID"))

        ' A shop without computers gets no computer rows.
        ds = ExportDataMySQL.ExportPayTypeData(db.DBUtil, db.Conn, New DataSet, 9, dtAllTable)
        Assert.Equal(0, ds.Tables("PayTypeInComputer").Rows.Count)
        Assert.Equal(0, ds.Tables("BuzzeBee_ComputerSetting").Rows.Count)
    End Sub
End Class
