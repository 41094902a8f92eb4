''' <summary>
''' Job 14: materials (master, cost and transfer price, minimum stock) to the branch and to HQ; replace at the branch.
''' </summary>
Public Class Job14Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub Reset()
        For Each t As String In {"ProductLevel", "MaterialGroup", "MaterialDept", "Materials", "MaterialComponent", "BarCodeDetail", "BarCodeSupplierInfo",
                                 "UnitLarge", "UnitSmall", "UnitRatio", "MaterialGroupSettingStockCountAmount", "MaterialDeptForViewFrontSaleStock",
                                 "MappingConvertMaterialByDeptSetting", "MaterialAccountData", "MaterialCostGroup", "MaterialCostTable",
                                 "MaterialCostGroupLinkInventory", "ProductCostTable", "MaterialTransferPriceGroup", "MaterialTransferPriceTable",
                                 "MaterialTransferPriceGroupLinkInventory", "MaterialMinimumStockGroup", "MonthlyStockMaterial", "TransferDataLog"}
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

    Private Sub AddMaterials()
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink) VALUES (1, 10, 0), (2, 0, 10);" &
                "Insert INTO MaterialGroup(AddingFromBranch) VALUES (0), (0), (5);" &
                "Insert INTO MaterialDept(AddingFromBranch) VALUES (0), (5);" &
                "Insert INTO Materials(MaterialID, AddingFromBranch) VALUES (1, 0), (2, 0), (9, 5);" &
                "Insert INTO MaterialComponent(MaterialID) VALUES (1), (9);" &
                "Insert INTO BarCodeDetail(MaterialID) VALUES (1);" &
                "Insert INTO BarCodeSupplierInfo(BarCodeSupplierInfoID) VALUES (1);" &
                "Insert INTO UnitLarge(AddingFromBranch) VALUES (0), (5);" &
                "Insert INTO UnitSmall(AddingFromBranch) VALUES (0), (5);" &
                "Insert INTO UnitRatio(AddingFromBranch) VALUES (0), (5), (5);" &
                "Insert INTO MaterialGroupSettingStockCountAmount(ProductLevelID) VALUES (2), (3);" &
                "Insert INTO MaterialDeptForViewFrontSaleStock(MaterialDeptID, ProductLevelID) VALUES (7, 1), (8, 1);" &
                "Insert INTO MappingConvertMaterialByDeptSetting(MappingConvertMaterialByDeptSettingID) VALUES (1);" &
                "Insert INTO MaterialAccountData(MaterialAccountDataID) VALUES (1);")
    End Sub

    <Fact>
    Public Sub ExportMaterialSetToBranch_ExportsHQMaterialsAndTheMasterShopsFrontSaleDepartments()
        Reset()
        AddMaterials()

        Dim ds As DataSet = ExportDataMySQL.ExportMaterialSetToBranch(db.DBUtil, db.Conn, AllTables(), New DataSet, 2)

        Assert.Equal(2, ds.Tables("MaterialGroup").Rows.Count)
        Assert.Equal(1, ds.Tables("MaterialDept").Rows.Count)
        Assert.Equal("1,2", Ids(ds.Tables("Materials"), "MaterialID"))
        Assert.Equal("1", Ids(ds.Tables("MaterialComponent"), "MaterialID"))
        Assert.Equal(1, ds.Tables("BarCodeDetailFromMaterial").Rows.Count)
        Assert.Equal(1, ds.Tables("BarCodeSupplierInfo").Rows.Count)
        Assert.Equal("0|0|0", Ids(ds.Tables("UnitLarge"), "AddingFromBranch") & "|" & Ids(ds.Tables("UnitSmall"), "AddingFromBranch") & "|" & Ids(ds.Tables("UnitRatio"), "AddingFromBranch"))
        Assert.Equal("2", Ids(ds.Tables("MaterialGroupSettingStockCountAmount"), "ProductLevelID"))
        ' The branch has none of its own, so the master shop's (1) come relabelled for shop 2.
        Assert.Equal("7:2,8:2", String.Join(",", ds.Tables("MaterialDeptForViewFrontSaleStock").Rows.Cast(Of DataRow).Select(Function(r) r("MaterialDeptID") & ":" & r("ProductLevelID"))))
        Assert.Equal("1|1", ds.Tables("MappingConvertMaterialByDeptSetting").Rows.Count & "|" & ds.Tables("MaterialAccountData").Rows.Count)

        ' Once the branch has its own front-sale departments only those go; optional tables absent are skipped.
        db.Exec("Insert INTO MaterialDeptForViewFrontSaleStock(MaterialDeptID, ProductLevelID) VALUES (9, 2)")
        ds = ExportDataMySQL.ExportMaterialSetToBranch(db.DBUtil, db.Conn, AllTables(), New DataSet, 2)
        Assert.Equal("9", Ids(ds.Tables("MaterialDeptForViewFrontSaleStock"), "MaterialDeptID"))
        ds = ExportDataMySQL.ExportMaterialSetToBranch(db.DBUtil, db.Conn, AllTables("BarCodeDetail", "BarCodeSupplierInfo", "MaterialDeptForViewFrontSaleStock",
                                                                                     "MappingConvertMaterialByDeptSetting", "MaterialAccountData"), New DataSet, 2)
        Assert.Equal("MaterialComponent,MaterialDept,MaterialGroup,MaterialGroupSettingStockCountAmount,Materials,UnitLarge,UnitRatio,UnitSmall",
                     String.Join(",", ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).OrderBy(Function(n) n, StringComparer.Ordinal)))
    End Sub

    <Fact>
    Public Sub ExportMaterialSetToHQ_ExportsOnlyWhatTheBranchAdded()
        Reset()
        AddMaterials()

        Dim ds As DataSet = ExportDataMySQL.ExportMaterialSetToHQ(db.DBUtil, db.Conn, New DataSet, 5)

        Assert.Equal(1, ds.Tables("MaterialGroup").Rows.Count)
        Assert.Equal(1, ds.Tables("MaterialDept").Rows.Count)
        Assert.Equal("9", Ids(ds.Tables("Materials"), "MaterialID"))
        Assert.Equal("9", Ids(ds.Tables("MaterialComponent"), "MaterialID"))
        Assert.Equal("1|1|2", ds.Tables("UnitLarge").Rows.Count & "|" & ds.Tables("UnitSmall").Rows.Count & "|" & ds.Tables("UnitRatio").Rows.Count)

        ' A branch that added nothing gets empty tables.
        ds = ExportDataMySQL.ExportMaterialSetToHQ(db.DBUtil, db.Conn, New DataSet, 6)
        Assert.Equal(0, ds.Tables.Cast(Of DataTable).Sum(Function(t) t.Rows.Count))
    End Sub

    <Fact>
    Public Sub ExportMaterialCostData_ExportsCostAndTransferPriceGroupsChangedInTheRange()
        Reset()
        db.Exec("Insert INTO MaterialCostGroup(MaterialCostGroupID, UpdateDate) VALUES (1, Now() - INTERVAL 1 DAY), (2, Now() - INTERVAL 30 DAY), (3, NULL);" &
                "Insert INTO MaterialCostTable(MaterialCostGroupID, MaterialID) VALUES (1, 1), (2, 1), (3, 2);" &
                "Insert INTO MaterialCostGroupLinkInventory(MaterialCostGroupID, InventoryID) VALUES (1, 1), (2, 1);" &
                "Insert INTO ProductCostTable(ProductCode) VALUES ('P1'), ('P2');" &
                "Insert INTO MaterialTransferPriceGroup(MaterialCostGroupID, UpdateDate) VALUES (1, Now() - INTERVAL 1 DAY), (2, Now() - INTERVAL 30 DAY);" &
                "Insert INTO MaterialTransferPriceTable(MaterialCostGroupID, MaterialID) VALUES (1, 1), (2, 1);" &
                "Insert INTO MaterialTransferPriceGroupLinkInventory(MaterialCostGroupID, InventoryID) VALUES (1, 1), (2, 1);" &
                "Insert INTO MaterialMinimumStockGroup(MinimumStockGroupID, UpdateDate) VALUES (1, Now() - INTERVAL 30 DAY);")
        Dim fromDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(-5))
        Dim toDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(1))

        Dim ds As DataSet = ExportDataMySQL.ExportMaterialCostData(db.DBUtil, db.Conn, New DataSet, 1, 2, fromDate, toDate, AllTables(), ManageDataTypeMode.NormalMode)

        ' Groups without UpdateDate always go.
        Assert.Equal("1,3", Ids(ds.Tables("MaterialCostGroup"), "MaterialCostGroupID"))
        Assert.Equal("1:1,3:2", String.Join(",", ds.Tables("MaterialCostTable").Rows.Cast(Of DataRow).Select(Function(r) r("MaterialCostGroupID") & ":" & r("MaterialID"))))
        Assert.Equal("1", Ids(ds.Tables("MaterialCostGroupLinkInventory"), "MaterialCostGroupID"))
        Assert.Equal("P1,P2", Ids(ds.Tables("ProductCostTable"), "ProductCode"))
        Assert.Equal("1", Ids(ds.Tables("MaterialTransferPriceGroup"), "MaterialCostGroupID"))
        Assert.Equal("1", Ids(ds.Tables("MaterialTransferPriceTable"), "MaterialCostGroupID"))
        Assert.Equal("1", Ids(ds.Tables("MaterialTransferPriceGroupLinkInventory"), "MaterialCostGroupID"))

        ' Only an end date: everything up to it (the minimum stock groups are read the same way).
        ds = ExportDataMySQL.ExportMaterialCostData(db.DBUtil, db.Conn, New DataSet, 1, 2, "", toDate, AllTables(), ManageDataTypeMode.NormalMode)
        Assert.Equal("1,2,3", Ids(ds.Tables("MaterialCostGroup"), "MaterialCostGroupID"))
        ds = ExportDataMySQL.ExportMaterialMinimumStock(db.DBUtil, db.Conn, New DataSet, 1, 2, "", toDate, AllTables(), ManageDataTypeMode.NormalMode)
        Assert.Equal("1", Ids(ds.Tables("MaterialMinimumStockGroup"), "MinimumStockGroupID"))

        ' Without the optional link and transfer price tables those are not exported.
        ds = ExportDataMySQL.ExportMaterialCostData(db.DBUtil, db.Conn, New DataSet, 1, 2, fromDate, toDate, AllTables("MaterialCostGroupLinkInventory", "MaterialTransferPriceGroup"), ManageDataTypeMode.NormalMode)
        Assert.Equal("MaterialCostGroup,MaterialCostTable,ProductCostTable", String.Join(",", ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName)))
    End Sub

    <Fact>
    Public Sub DeleteAllRelatedMaterialTableAndAddMaterialDataForImportToBrach_ReplacesHQMaterialsKeepingBranchOnes()
        Reset()
        db.Exec("Insert INTO Materials(MaterialID, AddingFromBranch) VALUES (1, 0), (2, 0), (9, 5);" &
                "Insert INTO MaterialComponent(MaterialID) VALUES (1), (2), (9);")
        Dim received As DataTable = db.List("Select * From Materials Where 1 = 0")
        received.TableName = "Materials"
        received.Rows.Add(0, 1)
        received.Rows.Add(0, 3)

        Dim result As String
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.SaveCurrentMaterialID(db.DBUtil, db.Conn, tr, 2)
            result = ImportDataMySQL.DeleteAllRelatedMaterialTableAndAddMaterialDataForImportToBrach(db.DBUtil, db.Conn, tr, received, 0, False, "")
            ImportDataMySQL.InsertNewMaterialIntoMonthlyStock(db.DBUtil, db.Conn, tr, 2)
            tr.Commit()
        End Using

        Assert.Equal("Delete From Materials Where AddingFromBranch = 0", result)
        Assert.Equal("1,3,9", Ids(db.List("Select MaterialID From Materials"), "MaterialID"))
        Assert.Equal("9", Ids(db.List("Select MaterialID From MaterialComponent"), "MaterialID"))     ' components of HQ materials come in their own table
        Assert.Equal("2:2:3", String.Join(",", db.List("Select ProductLevelID, ShopID, MaterialID From MonthlyStockMaterial").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2))))

        ' At HQ with a branch that has no materials (and an empty table) only that branch's rows would go: nothing changes.
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteAllRelatedMaterialTableAndAddMaterialDataForImportToBrach(db.DBUtil, db.Conn, tr, received.Clone(), 7, False, "")
            tr.Commit()
        End Using
        Assert.Equal("1,3,9", Ids(db.List("Select MaterialID From Materials"), "MaterialID"))
        Assert.Equal(1L, db.Scalar("Select Count(*) From MaterialComponent"))
    End Sub

End Class
