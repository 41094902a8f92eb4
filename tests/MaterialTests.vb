''' <summary>
''' Materials (master, cost and transfer price, minimum stock) to the branch and to HQ; replace at the branch.
''' </summary>
Public Class MaterialTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>
    ''' Builds the material fixture. Rows with AddingFromBranch 0 are what the export sends to a
    ''' branch, and rows with 5 are what branch 5 sends to HQ, so one data set serves both
    ''' directions. ProductLevel 1 has MasterShop 10 and level 2 has MasterShopLink 10; the
    ''' assertion comment below calls shop 1 the master shop of shop 2.
    ''' MaterialDeptForViewFrontSaleStock has rows only for level 1.
    ''' </summary>
    Private Sub AddMaterials()
        db.ClearAll()
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink) VALUES (1, 10, 0), (2, 0, 10);" &
                "Insert INTO MaterialGroup(AddingFromBranch) VALUES (0), (0), (5);" &
                "Insert INTO MaterialDept(AddingFromBranch) VALUES (0), (5);" &
                "Insert INTO Materials(MaterialID, AddingFromBranch) VALUES (1, 0), (2, 0), (9, 5);" &
                "Insert INTO MaterialComponent(MaterialID) VALUES (1), (9);" &
                "Insert INTO BarCodeDetail(MaterialID) VALUES (1);" &
                "Insert INTO UnitLarge(AddingFromBranch) VALUES (0), (5);" &
                "Insert INTO UnitSmall(AddingFromBranch) VALUES (0), (5);" &
                "Insert INTO UnitRatio(AddingFromBranch) VALUES (0), (5), (5);" &
                "Insert INTO MaterialGroupSettingStockCountAmount(ProductLevelID) VALUES (2), (3);" &
                "Insert INTO MaterialDeptForViewFrontSaleStock(MaterialDeptID, ProductLevelID) VALUES (7, 1), (8, 1);")
    End Sub

    <Fact>
    Public Sub ExportMaterialSetToBranchAndToHQ_ExportHQMaterialsToTheBranchAndBranchMaterialsToHQ()
        AddMaterials()

        ' Export to shop 2. The expected sets below hold only the AddingFromBranch 0 rows: groups
        ' 0,0, dept 0, materials 1 and 2, and the component of material 1. Every row added by
        ' branch 5, including material 9 and its component, stays behind.
        Dim ds As DataSet = ExportDataMySQL.ExportMaterialSetToBranch(db.DBUtil, db.Conn, db.AllTables(), New DataSet, 2)

        Assert.Equal("0,0|0|1,2|1", Sets(ds, "MaterialGroup.AddingFromBranch", "MaterialDept.AddingFromBranch", "Materials.MaterialID", "MaterialComponent.MaterialID"))
        ' BarCodeDetail rows are expected under the table name BarCodeDetailFromMaterial.
        ' UnitRatio gives only its one 0 row of three. Of the two stock-count settings, only the
        ' one for ProductLevelID 2, the target shop, is expected.
        Assert.Equal("1|0|0|0|2", Sets(ds, "BarCodeDetailFromMaterial.MaterialID", "UnitLarge.AddingFromBranch", "UnitSmall.AddingFromBranch", "UnitRatio.AddingFromBranch", "MaterialGroupSettingStockCountAmount.ProductLevelID"))
        ' Shop 2 has none of its own, so those of its master shop (1) come relabelled for shop 2.
        Assert.Equal("7:2,8:2", Sets(ds, "MaterialDeptForViewFrontSaleStock.MaterialDeptID.ProductLevelID"))
        ' These three tables must be in the set even though the fixture puts no rows into them.
        Assert.True(ds.Tables.Contains("BarCodeSupplierInfo") AndAlso ds.Tables.Contains("MappingConvertMaterialByDeptSetting") AndAlso ds.Tables.Contains("MaterialAccountData"))

        ' Optional tables that are absent are skipped.
        ds = ExportDataMySQL.ExportMaterialSetToBranch(db.DBUtil, db.Conn, db.AllTables("BarCodeDetail", "BarCodeSupplierInfo", "MaterialDeptForViewFrontSaleStock",
                                                                                    "MappingConvertMaterialByDeptSetting", "MaterialAccountData"), New DataSet, 2)
        ' With the five optional tables left out, eight remain. That count matches the eight other
        ' tables read in the assertions above.
        Assert.Equal(8, ds.Tables.Count)

        ' To HQ: only what branch 5 added; a branch that added nothing gets empty tables.
        ds = ExportDataMySQL.ExportMaterialSetToHQ(db.DBUtil, db.Conn, New DataSet, 5)
        ' Branch 5 gets back exactly its own rows: one group, one dept, material 9 and its
        ' component, one row each of UnitLarge and UnitSmall, and both UnitRatio rows marked 5.
        Assert.Equal("5|5|9|9|5|5|5,5", Sets(ds, "MaterialGroup.AddingFromBranch", "MaterialDept.AddingFromBranch", "Materials.MaterialID", "MaterialComponent.MaterialID", "UnitLarge.AddingFromBranch", "UnitSmall.AddingFromBranch", "UnitRatio.AddingFromBranch"))
        ds = ExportDataMySQL.ExportMaterialSetToHQ(db.DBUtil, db.Conn, New DataSet, 6)
        ' Tables may still be present for branch 6, but summing row counts over all of them proves
        ' that every one is empty.
        Assert.Equal(0, ds.Tables.Cast(Of DataTable).Sum(Function(t) t.Rows.Count))
    End Sub

    <Fact>
    Public Sub ExportMaterialCostData_ExportsCostAndTransferPriceGroupsChangedInTheRange()
        db.ClearAll()
        ' Cost group 1 is dated @d1, group 2 @d30 and group 3 has a NULL UpdateDate. The transfer
        ' price groups repeat 1 and 2 with no NULL case. Group 3 has cost rows but no inventory
        ' link.
        db.Exec("Insert INTO MaterialCostGroup(MaterialCostGroupID, UpdateDate) VALUES (1, @d1), (2, @d30), (3, NULL);" &
                "Insert INTO MaterialCostTable(MaterialCostGroupID, MaterialID) VALUES (1, 1), (2, 1), (3, 2);" &
                "Insert INTO MaterialCostGroupLinkInventory(MaterialCostGroupID, InventoryID) VALUES (1, 1), (2, 1);" &
                "Insert INTO ProductCostTable(ProductCode) VALUES ('P1'), ('P2');" &
                "Insert INTO MaterialTransferPriceGroup(MaterialCostGroupID, UpdateDate) VALUES (1, @d1), (2, @d30);" &
                "Insert INTO MaterialTransferPriceTable(MaterialCostGroupID, MaterialID) VALUES (1, 1), (2, 1);" &
                "Insert INTO MaterialTransferPriceGroupLinkInventory(MaterialCostGroupID, InventoryID) VALUES (1, 1), (2, 1);" &
                "Insert INTO MaterialMinimumStockGroup(MinimumStockGroupID, UpdateDate) VALUES (1, @d30);")

        ' The expectations for this call keep group 1 and drop group 2. So, against the range from
        ' Ago(5) to Ago(-1), @d1 counts as inside and @d30 as before it.
        Dim ds As DataSet = ExportDataMySQL.ExportMaterialCostData(db.DBUtil, db.Conn, New DataSet, 1, 2, Ago(5), Ago(-1), db.AllTables(), ManageDataTypeMode.NormalMode)

        ' Groups without UpdateDate always go.
        Assert.Equal("1,3|1:1,3:2|1|P1,P2", Sets(ds, "MaterialCostGroup.MaterialCostGroupID", "MaterialCostTable.MaterialCostGroupID.MaterialID", "MaterialCostGroupLinkInventory.MaterialCostGroupID", "ProductCostTable.ProductCode"))
        ' MaterialCostTable is expected with the rows of groups 1 and 3 ("1:1,3:2"), and the link
        ' table only with group 1, because group 3 has none. ProductCostTable has no group column,
        ' and both products are expected anyway. Transfer price data follows the same date rule
        ' and gives only group 1 in each of its three tables.
        Assert.Equal("1|1|1", Sets(ds, "MaterialTransferPriceGroup.MaterialCostGroupID", "MaterialTransferPriceTable.MaterialCostGroupID", "MaterialTransferPriceGroupLinkInventory.MaterialCostGroupID"))

        ' Only an end date: everything up to it (minimum stock groups are read the same way).
        ds = ExportDataMySQL.ExportMaterialCostData(db.DBUtil, db.Conn, New DataSet, 1, 2, "", Ago(-1), db.AllTables(), ManageDataTypeMode.NormalMode)
        ' With an empty start only the end bounds the range, so group 2, dated @d30, now comes
        ' too.
        Assert.Equal("1,2,3", Sets(ds, "MaterialCostGroup.MaterialCostGroupID"))
        ' Minimum stock group 1, dated @d30 like cost group 2, is expected under the same open
        ' start.
        ds = ExportDataMySQL.ExportMaterialMinimumStock(db.DBUtil, db.Conn, New DataSet, 1, 2, "", Ago(-1), db.AllTables(), ManageDataTypeMode.NormalMode)
        Assert.Equal("1", Sets(ds, "MaterialMinimumStockGroup.MinimumStockGroupID"))

        ' Without the optional link and transfer price tables those are not exported.
        ds = ExportDataMySQL.ExportMaterialCostData(db.DBUtil, db.Conn, New DataSet, 1, 2, Ago(5), Ago(-1), db.AllTables("MaterialCostGroupLinkInventory", "MaterialTransferPriceGroup"), ManageDataTypeMode.NormalMode)
        ' The names are compared in order. Besides the two excluded tables,
        ' MaterialTransferPriceTable and MaterialTransferPriceGroupLinkInventory are also expected
        ' to be missing, although only MaterialTransferPriceGroup was left out of AllTables.
        Assert.Equal("MaterialCostGroup,MaterialCostTable,ProductCostTable", String.Join(",", ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName)))
    End Sub

    <Fact>
    Public Sub DeleteAllRelatedMaterialTableAndAddMaterialDataForImportToBrach_ReplacesHQMaterialsKeepingBranchOnes()
        db.ClearAll()
        ' HQ materials 1 and 2 and branch material 9 each have a component. The received rows are
        ' 1 and 3, so 2 has to go and 3 has to appear.
        db.Exec("Insert INTO Materials(MaterialID, AddingFromBranch) VALUES (1, 0), (2, 0), (9, 5);" &
                "Insert INTO MaterialComponent(MaterialID) VALUES (1), (2), (9);")
        ' Where 1 = 0 returns no rows but gives the table the Materials columns, so the rows added
        ' below fit the import's expected shape.
        Dim received As DataTable = db.List("Select MaterialID, AddingFromBranch From Materials Where 1 = 0")
        received.Rows.Add(1, 0)
        received.Rows.Add(3, 0)

        ' As the import does at branch 2: save the current IDs, replace, then put new materials into the monthly stock.
        Dim result As String
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' The IDs saved here (1, 2, 9) are what makes material 3 count as new afterwards. The
            ' expected monthly stock row holds only material 3, so the order save, replace, insert
            ' matters.
            ImportDataMySQL.SaveCurrentMaterialID(db.DBUtil, db.Conn, tr, 2)
            result = ImportDataMySQL.DeleteAllRelatedMaterialTableAndAddMaterialDataForImportToBrach(db.DBUtil, db.Conn, tr, received, 0, False, "")
            ImportDataMySQL.InsertNewMaterialIntoMonthlyStock(db.DBUtil, db.Conn, tr, 2)
            tr.Commit()
        End Using

        ' The returned text is the delete that was run. It removes only rows with AddingFromBranch
        ' 0, the value passed in, which is why branch material 9 survives.
        Assert.Equal("Delete From Materials Where AddingFromBranch = 0", result)
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.SaveCurrentMaterialID(db.DBUtil, db.Conn, tr, 2)))
        ' Material 2 is gone, 3 was added and branch material 9 is kept.
        Assert.Equal("1,3,9", db.Sets("Materials.MaterialID"))
        Assert.Equal("9", db.Sets("MaterialComponent.MaterialID"))     ' HQ components come in their own table
        ' ProductLevelID and ShopID both come out as 2, the shop passed to
        ' InsertNewMaterialIntoMonthlyStock.
        Assert.Equal("2:2:3", db.Sets("MonthlyStockMaterial.ProductLevelID.ShopID.MaterialID"))

        ' At HQ, a branch with no materials sending an empty table changes nothing.
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' DataTable.Clone copies only the schema, so the import receives an empty table for
            ' branch 7 and must delete nothing.
            ImportDataMySQL.DeleteAllRelatedMaterialTableAndAddMaterialDataForImportToBrach(db.DBUtil, db.Conn, tr, received.Clone(), 7, False, "")
            tr.Commit()
        End Using
        ' Both tables are exactly as they were after the first import.
        Assert.Equal("1,3,9|9", db.Sets("Materials.MaterialID", "MaterialComponent.MaterialID"))
    End Sub

End Class
