Option Strict Off
Option Explicit On

Imports pRoMiSe_ManageData_Class
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports jalneNo.AMS.Profile
Imports jalneNo.jalneNoProgramProperty
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL
Imports ComponentAce.Compression.ZipForge.ZipForge
Imports jalneNo_AMS_Class.ManageBackupAndRestore
Imports jalneNoMySQLBackupAndRestore.GenerateKey
Imports jalneNoMySQLBackupAndRestore.CreateMySQLDumps
Partial Public Class ExportDataMySQL

    ''' <summary>
    ''' Collects rows from the MySQL database into DataTables and appends each one, named after its
    ''' source table, to a DataSet the caller supplies; the same DataSet is returned so it can be
    ''' sent between head office and branches. Date-driven exports either build an UpdateDate or
    ''' LastUpdate window from the caller's strings or, when both strings are empty, start from the
    ''' date GetLastestTransferDataDate reports for the shop pair and data type. Parent group tables
    ''' are read first, and their IDs are joined into an IN list that limits the child tables, so
    ''' each child set follows the groups just exported. Optional tables are read only when
    ''' IsTableExist finds them in dtAllTable, and HasThisColumnName gives a similar check for a
    ''' single column.
    ''' </summary>
    Public Shared Function HasThisColumnName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableName As String, ByVal columnName As String) As Boolean
        Dim dt As DataTable
        Dim i As Integer
        ' SHOW FIELDS returns one row per column of the table, with the column's name in the Field
        ' column; the table name is placed into the SQL unquoted.
        Dim sql As String = "Show FIELDS From " & tableName
        Try
            dt = dbUtil.List(sql, objCnn)
            For i = 0 To dt.Rows.Count - 1
                ' The loop stops at the first row whose Field matches; with Option Strict Off the
                ' cell value is compared late-bound against the string.
                If columnName = dt.Rows(i)("Field") Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            ' Any error, such as a missing table or an unusable connection, also returns False, so
            ' False does not separate "column absent" from "query failed".
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the six document-type selection and unit setting tables. The Shop and Group tables are
    ''' copied whole, while the two per-material tables keep only rows whose material has
    ''' AddingFromBranch = 0, found by joining Materials. DataSet.Tables.Add throws if dsMaterial
    ''' already holds a table of the same name, so this runs at most once per DataSet; a failing
    ''' query leaves the tables added so far in place.
    ''' </summary>
    Public Shared Function ExportMaterialDocumentTypeSettingToBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsMaterial As DataSet) As DataSet
        Dim dt As New DataTable
        Dim sql As String
        sql = "Select * From MaterialDocumentTypeSelectSettingShop "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialDocumentTypeSelectSettingShop"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From MaterialDocumentTypeSelectSettingGroup "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialDocumentTypeSelectSettingGroup"
        dsMaterial.Tables.Add(dt)

        ' The join drops settings for materials a branch added itself, and the ordering groups
        ' rows by SettingGroupID, then MaterialID.
        sql = "Select mss.* From MaterialDocumentTypeSelectSetting mss, Materials m Where m.MaterialID = mss.MaterialID AND m.AddingFromBranch = 0 Order by mss.SettingGroupID, mss.MaterialID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialDocumentTypeSelectSetting"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From MaterialDocumentTypeUnitSettingShop "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialDocumentTypeUnitSettingShop"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From MaterialDocumentTypeUnitSettingGroup "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialDocumentTypeUnitSettingGroup"
        dsMaterial.Tables.Add(dt)

        sql = "Select mus.* From MaterialDocumentTypeUnitSetting mus, Materials m Where m.MaterialID = mus.MaterialID AND m.AddingFromBranch = 0 Order by mus.SettingGroupID, mus.MaterialID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialDocumentTypeUnitSetting"
        dsMaterial.Tables.Add(dt)

        Return dsMaterial
    End Function

    ''' <summary>
    ''' Exports the cost-group family: MaterialCostGroup rows in the date window, their
    ''' MaterialCostTable rows and optional inventory links, the whole ProductCostTable, and, when
    ''' present, the transfer-price groups with their own tables and links.
    ''' </summary>
    Public Shared Function ExportMaterialCostData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsMaterial As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal dtAllTable As DataTable, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As New DataTable
        Dim i As Integer
        Dim lastestTransferDate As Date
        Dim sql, materialCostGroupString, whereDateString As String
        ' Both dates empty selects incremental mode: rows changed since the last recorded transfer
        ' for this shop pair. Otherwise the caller's strings are pasted into the SQL as they are,
        ' so they must already be MySQL date literals.
        If exportFromDate = "" And exportToDate = "" Then
            lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ExportTableType.MaterialCostData, manageDataType)
            whereDateString = " ((UpdateDate >= " & FormatDateTimeForMySQL(lastestTransferDate) & ") Or (UpdateDate Is NULL)) "
        Else
            whereDateString = ""
            If exportFromDate <> "" Then
                whereDateString = " (UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If whereDateString <> "" Then
                    ' When both bounds are given, they are combined with AND inside one extra pair
                    ' of brackets, so the NULL clause added below wraps them as a single
                    ' condition.
                    whereDateString = "(" & whereDateString & " AND (UpdateDate <= " & exportToDate & ")) "
                Else
                    whereDateString = " (UpdateDate <= " & exportToDate & ") "
                End If
            End If
            ' Rows with a NULL UpdateDate are added in every mode; with bounds F and T the clause
            ' becomes " (( (UpdateDate >= F)  AND (UpdateDate <= T))  Or (UpdateDate Is NULL)) ".
            If whereDateString <> "" Then
                whereDateString = " (" & whereDateString & " Or (UpdateDate Is NULL)) "
            Else
                whereDateString = " (UpdateDate Is NULL)) "
            End If
        End If
        ' whereDateString carries its own surrounding spaces, so it is joined straight before
        ' Order by.
        sql = "Select * From MaterialCostGroup Where " & whereDateString & "Order by MaterialCostGroupID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialCostGroup"
        dsMaterial.Tables.Add(dt)

        materialCostGroupString = ""
        ' Builds a comma list of the exported group IDs; for IDs 3 and 7 the loop gives "3, 7, "
        ' and Mid then drops the last two characters to leave "3, 7".
        For i = 0 To dt.Rows.Count - 1
            materialCostGroupString = materialCostGroupString & dt.Rows(i)("MaterialCostGroupID") & ", "
        Next
        If materialCostGroupString <> "" Then
            materialCostGroupString = Mid(materialCostGroupString, 1, Len(materialCostGroupString) - 2)
        Else
            ' With no groups the list becomes "-1", which keeps IN (...) valid SQL and returns no
            ' child rows unless a group with ID -1 exists.
            materialCostGroupString = "-1"
        End If

        ' Child rows are limited to the groups just exported, so a cost table is sent only when
        ' its group falls in the date window.
        sql = "Select * From MaterialCostTable Where MaterialCostGroupID IN (" & materialCostGroupString & ") Order by MaterialCostGroupID, MaterialID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialCostTable"
        dsMaterial.Tables.Add(dt)

        ' The inventory link table is optional and uses the same group list as the cost tables.
        If IsTableExist(dtAllTable, "MaterialCostGroupLinkInventory") Then
            sql = "Select * From MaterialCostGroupLinkInventory Where MaterialCostGroupID IN (" & materialCostGroupString & ") Order by MaterialCostGroupID, InventoryID "
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "MaterialCostGroupLinkInventory"
            dsMaterial.Tables.Add(dt)
        End If

        ' ProductCostTable is copied whole, with no date or group filter.
        sql = "Select * From ProductCostTable Order by ProductCode "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "ProductCostTable"
        dsMaterial.Tables.Add(dt)

        If IsTableExist(dtAllTable, "MaterialTransferPriceGroup") Then
            ' Transfer-price groups reuse the same date clause and are keyed by
            ' MaterialCostGroupID, like the cost groups.
            sql = "Select * From MaterialTransferPriceGroup Where " & whereDateString & "Order by MaterialCostGroupID "
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "MaterialTransferPriceGroup"
            dsMaterial.Tables.Add(dt)

            ' The ID list is rebuilt from the transfer-price groups and overwrites the cost-group
            ' list, which is no longer used after this point.
            materialCostGroupString = ""
            For i = 0 To dt.Rows.Count - 1
                materialCostGroupString = materialCostGroupString & dt.Rows(i)("MaterialCostGroupID") & ", "
            Next
            If materialCostGroupString <> "" Then
                materialCostGroupString = Mid(materialCostGroupString, 1, Len(materialCostGroupString) - 2)
            Else
                materialCostGroupString = "-1"
            End If

            sql = "Select * From MaterialTransferPriceTable Where MaterialCostGroupID IN (" & materialCostGroupString & ") Order by MaterialCostGroupID, MaterialID "
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "MaterialTransferPriceTable"
            dsMaterial.Tables.Add(dt)

            ' MaterialTransferPriceGroupLinkInventory has no IsTableExist check of its own; it is
            ' read whenever MaterialTransferPriceGroup exists.
            sql = "Select * From MaterialTransferPriceGroupLinkInventory Where MaterialCostGroupID IN (" & materialCostGroupString & ") Order by MaterialCostGroupID, InventoryID "
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "MaterialTransferPriceGroupLinkInventory"
            dsMaterial.Tables.Add(dt)
        End If

        Return dsMaterial
    End Function

    ''' <summary>
    ''' Copies the whole MaterialYieldSetting table when dtAllTable lists it, ordered by MaterialID.
    ''' The shop and date arguments do not affect the result, and nothing is added when the table is
    ''' absent.
    ''' </summary>
    Public Shared Function ExportMaterialYieldSettingData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsMaterial As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal dtAllTable As DataTable, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As New DataTable
        If IsTableExist(dtAllTable, "MaterialYieldSetting") Then
            Dim sql As String
            sql = "Select * From MaterialYieldSetting Order by MaterialID "
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "MaterialYieldSetting"
            dsMaterial.Tables.Add(dt)
        End If
        Return dsMaterial
    End Function

    ''' <summary>
    ''' Uses the same group-then-children pattern as ExportMaterialCostData, here for minimum stock
    ''' groups, their per-material rows and their inventory links.
    ''' </summary>
    Public Shared Function ExportMaterialMinimumStock(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsMaterial As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal dtAllTable As DataTable, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As New DataTable
        Dim i As Integer
        Dim lastestTransferDate As Date
        Dim sql, minimumStockGroupIDList, whereDateString As String
        If exportFromDate = "" And exportToDate = "" Then
            ' The incremental start date comes from the record kept under
            ' ExportTableType.MaterialCostData, the same record the cost export reads.
            lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ExportTableType.MaterialCostData, manageDataType)
            whereDateString = " ((UpdateDate >= " & FormatDateTimeForMySQL(lastestTransferDate) & ") Or (UpdateDate Is NULL)) "
        Else
            whereDateString = ""
            If exportFromDate <> "" Then
                whereDateString = " (UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If whereDateString <> "" Then
                    whereDateString = "(" & whereDateString & " AND (UpdateDate <= " & exportToDate & ")) "
                Else
                    whereDateString = " (UpdateDate <= " & exportToDate & ") "
                End If
            End If
            ' As in the cost export, rows with a NULL UpdateDate are always included alongside the
            ' window.
            If whereDateString <> "" Then
                whereDateString = " (" & whereDateString & " Or (UpdateDate Is NULL)) "
            Else
                whereDateString = " (UpdateDate Is NULL)) "
            End If
        End If
        ' Only minimum stock groups inside the window are exported; their IDs then limit both
        ' child tables.
        sql = "Select * From MaterialMinimumStockGroup Where " & whereDateString & "Order by MinimumStockGroupID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialMinimumStockGroup"
        dsMaterial.Tables.Add(dt)

        minimumStockGroupIDList = ""
        For i = 0 To dt.Rows.Count - 1
            minimumStockGroupIDList = minimumStockGroupIDList & dt.Rows(i)("MinimumStockGroupID") & ", "
        Next
        ' For IDs 2 and 5 the list becomes "2, 5"; with no groups it becomes "-1", so both child
        ' queries still run and normally return empty tables.
        If minimumStockGroupIDList <> "" Then
            minimumStockGroupIDList = Mid(minimumStockGroupIDList, 1, Len(minimumStockGroupIDList) - 2)
        Else
            minimumStockGroupIDList = "-1"
        End If

        sql = "Select * From MaterialMinimumStockTable Where MinimumStockGroupID IN (" & minimumStockGroupIDList & ") Order by MinimumStockGroupID, MaterialID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialMinimumStockTable"
        dsMaterial.Tables.Add(dt)

        ' The inventory link table is read without an existence check, unlike the optional link
        ' table in the cost export.
        sql = "Select * From MaterialMinimumStockGroupLinkInventory Where MinimumStockGroupID IN (" & minimumStockGroupIDList & ") Order by MinimumStockGroupID, InventoryID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialMinimumStockGroupLinkInventory"
        dsMaterial.Tables.Add(dt)

        Return dsMaterial
    End Function

    ''' <summary>
    ''' Exports exchange-rate data only when ExchangeRate_ExchangeGroup exists. Currencies are sent
    ''' whole, groups in the date window, and group tables and shop links for those groups only;
    ''' ExchangeRate_Config is added when present.
    ''' </summary>
    Public Shared Function ExportExchangeCurrncyRateData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsExchange As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal dtAllTable As DataTable, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As New DataTable
        ' Without the group table, dsExchange is returned untouched before any query runs.
        If IsTableExist(dtAllTable, "ExchangeRate_ExchangeGroup") = False Then
            Return dsExchange
        End If

        Dim i As Integer
        Dim lastestTransferDate As Date
        Dim sql, exchangeGroupString, whereDateString As String
        If exportFromDate = "" And exportToDate = "" Then
            ' Incremental mode reads the last transfer date recorded for
            ' ExportTableType.ExportExchangeCurrncyRate for this shop pair.
            lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ExportTableType.ExportExchangeCurrncyRate, manageDataType)
            whereDateString = " ((UpdateDate >= " & FormatDateTimeForMySQL(lastestTransferDate) & ") Or (UpdateDate Is NULL)) "
        Else
            whereDateString = ""
            If exportFromDate <> "" Then
                whereDateString = " (UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If whereDateString <> "" Then
                    whereDateString = "(" & whereDateString & " AND (UpdateDate <= " & exportToDate & ")) "
                Else
                    whereDateString = " (UpdateDate <= " & exportToDate & ") "
                End If
            End If
            If whereDateString <> "" Then
                whereDateString = " (" & whereDateString & " Or (UpdateDate Is NULL)) "
            Else
                whereDateString = " (UpdateDate Is NULL)) "
            End If
        End If

        ' Currencies are copied whole, whatever the date window.
        sql = "Select * From ExchangeRate_Currency "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "ExchangeRate_Currency"
        dsExchange.Tables.Add(dt)

        sql = "Select * From ExchangeRate_ExchangeGroup Where " & whereDateString & "Order by ExchangeGroupID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "ExchangeRate_ExchangeGroup"
        dsExchange.Tables.Add(dt)

        ' Same ID-list build as the other group exports: "4, 9" for IDs 4 and 9, or "-1" when no
        ' group is in the window.
        exchangeGroupString = ""
        For i = 0 To dt.Rows.Count - 1
            exchangeGroupString = exchangeGroupString & dt.Rows(i)("ExchangeGroupID") & ", "
        Next
        If exchangeGroupString <> "" Then
            exchangeGroupString = Mid(exchangeGroupString, 1, Len(exchangeGroupString) - 2)
        Else
            exchangeGroupString = "-1"
        End If

        sql = "Select * From ExchangeRate_ExchangeTable Where ExchangeGroupID IN (" & exchangeGroupString & ") Order by ExchangeGroupID, CurrencyID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "ExchangeRate_ExchangeTable"
        dsExchange.Tables.Add(dt)

        ' Shop links are narrowed to the exported groups and also to the receiving shop, whose ID
        ' is matched against ProductLevelID.
        sql = "Select * From ExchangeRate_ShopLink Where ExchangeGroupID IN (" & exchangeGroupString & ") AND ProductLevelID = " & toShopID & " Order by ExchangeGroupID, ProductLevelID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "ExchangeRate_ShopLink"
        dsExchange.Tables.Add(dt)

        If IsTableExist(dtAllTable, "ExchangeRate_Config") Then
            sql = "Select * From ExchangeRate_Config "
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "ExchangeRate_Config"
            dsExchange.Tables.Add(dt)
        End If

        Return dsExchange
    End Function

    ''' <summary>
    ''' Builds the master material set for a branch: groups, departments, materials, components and
    ''' unit tables whose AddingFromBranch is 0, unlike ExportMaterialSetToHQ, which picks rows
    ''' tagged with the sending shop's ID. Several per-shop and optional tables follow, each added
    ''' only if dtAllTable lists it.
    ''' </summary>
    Public Shared Function ExportMaterialSetToBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dtAllTable As DataTable, ByVal dsMaterial As DataSet, ByVal toShopID As Integer) As DataSet
        Dim dt As New DataTable
        Dim sql As String
        Dim rowIdx As Integer
        Dim masterShopID As Integer

        sql = "Select * From MaterialGroup Where AddingFromBranch = 0 "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialGroup"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From MaterialDept Where AddingFromBranch = 0 "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialDept"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From Materials Where AddingFromBranch = 0 Order by MaterialID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "Materials"
        dsMaterial.Tables.Add(dt)

        ' Components are selected through their parent material, so a component row follows its
        ' material's AddingFromBranch value.
        sql = "Select mc.* From MaterialComponent mc, Materials m Where m.MaterialID = mc.MaterialID AND m.AddingFromBranch = 0 Order by mc.MaterialID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialComponent"
        dsMaterial.Tables.Add(dt)

        If IsTableExist(dtAllTable, "BarCodeDetail") Then
            sql = "Select * From BarCodeDetail "
            dt = dbUtil.List(sql, objCnn)
            ' The DataTable is named BarCodeDetailFromMaterial instead of its source name, so the
            ' receiving side must look for it under that name.
            dt.TableName = "BarCodeDetailFromMaterial"
            dsMaterial.Tables.Add(dt)
        End If

        If IsTableExist(dtAllTable, "BarCodeSupplierInfo") Then
            sql = "Select * From BarCodeSupplierInfo "
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "BarCodeSupplierInfo"
            dsMaterial.Tables.Add(dt)
        End If

        sql = "Select * From UnitLarge Where AddingFromBranch = 0 "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "UnitLarge"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From UnitSmall Where AddingFromBranch = 0 "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "UnitSmall"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From UnitRatio Where AddingFromBranch = 0 "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "UnitRatio"
        dsMaterial.Tables.Add(dt)

        ' Stock-count amount settings are filtered to the receiving shop only.
        sql = "Select * From MaterialGroupSettingStockCountAmount Where ProductLevelID = " & toShopID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialGroupSettingStockCountAmount"
        dsMaterial.Tables.Add(dt)

        ' The master shop ID is fetched in every call, but it is used only by the fallback below.
        masterShopID = GetMasterShopID(dbUtil, objCnn, toShopID)

        If IsTableExist(dtAllTable, "MaterialDeptForViewFrontSaleStock") Then
            sql = "Select * From MaterialDeptForViewFrontSaleStock Where ProductLevelID = " & toShopID & " Order by ProductLevelID, MaterialDeptID "
            dt = dbUtil.List(sql, objCnn)
            ' A shop with no rows of its own takes its master shop's rows. For toShopID 12 with
            ' master 1, shop 1's rows are sent with ProductLevelID changed to 12. Only the
            ' in-memory rows change; nothing is written back here.
            If dt.Rows.Count = 0 Then
                sql = "Select * From MaterialDeptForViewFrontSaleStock Where ProductLevelID = " & masterShopID & " Order by ProductLevelID, MaterialDeptID "
                dt = dbUtil.List(sql, objCnn)
                For rowIdx = 0 To dt.Rows.Count - 1
                    dt.Rows(rowIdx)("ProductLevelID") = toShopID
                Next
            End If
            dt.TableName = "MaterialDeptForViewFrontSaleStock"
            dsMaterial.Tables.Add(dt)
        End If

        If IsTableExist(dtAllTable, "MappingConvertMaterialByDeptSetting") Then
            sql = "Select * From MappingConvertMaterialByDeptSetting "
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "MappingConvertMaterialByDeptSetting"
            dsMaterial.Tables.Add(dt)
        End If

        If IsTableExist(dtAllTable, "MaterialAccountData") Then
            sql = "Select * From MaterialAccountData "
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "MaterialAccountData"
            dsMaterial.Tables.Add(dt)
        End If

        Return dsMaterial
    End Function

    ''' <summary>
    ''' Sends to head office the material master rows that a branch created itself, identified by
    ''' AddingFromBranch equal to fromShopID. It covers the same groups, departments, materials,
    ''' components and unit tables as the branch export, but has no optional or per-shop tables.
    ''' </summary>
    Public Shared Function ExportMaterialSetToHQ(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsMaterial As DataSet, ByVal fromShopID As Integer) As DataSet
        Dim dt As New DataTable
        Dim sql As String

        sql = "Select * From MaterialGroup Where AddingFromBranch = " & fromShopID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialGroup"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From MaterialDept Where AddingFromBranch = " & fromShopID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialDept"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From Materials Where AddingFromBranch = " & fromShopID & " Order by MaterialID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "Materials"
        dsMaterial.Tables.Add(dt)

        ' Components are again selected through their material, so only components of
        ' branch-created materials are sent.
        sql = "Select mc.* From MaterialComponent mc, Materials m Where m.MaterialID = mc.MaterialID AND m.AddingFromBranch = " & fromShopID & " Order by mc.MaterialID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "MaterialComponent"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From UnitLarge Where AddingFromBranch = " & fromShopID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "UnitLarge"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From UnitSmall Where AddingFromBranch = " & fromShopID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "UnitSmall"
        dsMaterial.Tables.Add(dt)

        sql = "Select * From UnitRatio Where AddingFromBranch = " & fromShopID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "UnitRatio"
        dsMaterial.Tables.Add(dt)

        Return dsMaterial
    End Function

    ''' <summary>
    ''' Exports Vouchers rows in a date window. In incremental mode, rows with a NULL UpdateDate are
    ''' included. With explicit dates they are excluded, which differs from the material exports.
    ''' </summary>
    Public Shared Function ExportCouponSetFromBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsPromo As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As New DataTable
        Dim lastestTransferDate As Date
        Dim sql, whereDateString As String
        If exportFromDate = "" And exportToDate = "" Then
            lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ExportTableType.CouponSetFromBranch, manageDataType)
            ' This fragment starts with Where because it is placed directly after the FROM clause.
            ' The OR is left without outer brackets, which is harmless because no other condition
            ' follows.
            whereDateString = "Where (v.UpdateDate >= " & FormatDateTimeForMySQL(lastestTransferDate) & ") OR (v.UpdateDate Is NULL) "
        Else
            whereDateString = ""
            If exportFromDate <> "" Then
                whereDateString = " (v.UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If whereDateString <> "" Then
                    whereDateString = whereDateString & " AND "
                End If
                whereDateString = whereDateString & " (v.UpdateDate <= " & exportToDate & ") "
            End If
            ' With bounds F and T the clause becomes Where (( (v.UpdateDate >= F)  AND
            ' (v.UpdateDate <= T) ) AND (UpdateDate Is NOT NULL)); the unaliased UpdateDate still
            ' resolves to Vouchers, the only table in the query.
            If whereDateString <> "" Then
                whereDateString = "Where ((" & whereDateString & ") AND (UpdateDate Is NOT NULL)) "
            End If
        End If

        sql = "Select v.* From Vouchers v " & whereDateString & "Order by VoucherTypeID, VoucherID, ComputerID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "Vouchers"
        dsPromo.Tables.Add(dt)

        Return dsPromo
    End Function

    ''' <summary>
    ''' Exports the voucher types that are still valid, meaning not deleted and with an ExpireDate
    ''' from today onward or none at all, along with their ranges and vouchers. The qualifying
    ''' VoucherTypeIDs are staged in a scratch table, ExportVoucherDetail, so the three queries
    ''' share one selection.
    ''' </summary>
    Public Shared Function ExportCouponSetFromHQ(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsPromo As DataSet) As DataSet
        Dim dt As New DataTable
        Dim sql As String

        ' Dropping the table first clears a scratch table left by an earlier run that failed
        ' before its final drop.
        sql = "Drop Table If Exists ExportVoucherDetail;"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists ExportVoucherDetail (VoucherTypeID int Not Null); "
        dbUtil.sqlExecute(sql, objCnn)

        ' Expiry is compared with today's date from FormatDateForMySQL(Now), so a voucher type
        ' expiring today still counts as valid.
        sql = "Insert INTO ExportVoucherDetail Select VoucherTypeID From VoucherDetail Where ((ExpireDate >= " & FormatDateForMySQL(Now) & ") OR (ExpireDate Is NULL)) And Deleted = 0 "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Select vd.* From VoucherDetail vd, ExportVoucherDetail exd Where vd.VoucherTypeID = exd.VoucherTypeID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "VoucherDetail"
        dsPromo.Tables.Add(dt)

        sql = "Select vr.* From VoucherRange vr, ExportVoucherDetail exd Where vr.VoucherTypeID = exd.VoucherTypeID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "VoucherRange"
        dsPromo.Tables.Add(dt)

        ' Vouchers are joined on the staged type IDs, so every voucher of a valid type is sent,
        ' whatever its own dates.
        sql = "Select v.* From Vouchers v, ExportVoucherDetail exd Where v.VoucherTypeID = exd.VoucherTypeID Order by VoucherTypeID, VoucherID, ComputerID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "Vouchers"
        dsPromo.Tables.Add(dt)

        ' The scratch table is removed again only after all three queries succeed; if one throws,
        ' the table stays until the next call's first drop.
        sql = "Drop Table If Exists ExportVoucherDetail;"
        dbUtil.sqlExecute(sql, objCnn)

        Return dsPromo
    End Function

    ''' <summary>
    ''' Exports smartcards whose MemberID is at least 0, together with their history, filtered by
    ''' the card's LastUpdate rather than by any date on the history rows.
    ''' </summary>
    Public Shared Function ExportSmartcardSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dscard As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As New DataTable
        Dim lastestTransferDate As Date
        Dim sql, whereDateString As String
        If exportFromDate = "" And exportToDate = "" Then
            lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ExportTableType.SmartcardSet, manageDataType)
            ' Here the fragment starts with AND because both queries already have a Where clause.
            ' Cards with a NULL LastUpdate fail the comparison and are left out.
            whereDateString = " AND LastUpdate >= " & FormatDateTimeForMySQL(lastestTransferDate) & " "
        Else
            whereDateString = ""
            If exportFromDate <> "" Then
                ' Explicit bounds are appended one after another, so either one or both may be
                ' given.
                whereDateString = whereDateString & " AND LastUpdate >= " & exportFromDate & " "
            End If
            If exportToDate <> "" Then
                whereDateString = whereDateString & " AND LastUpdate <= " & exportToDate & " "
            End If
        End If

        sql = "Select * From SmartcardInfo Where MemberID >= 0 " & whereDateString & " Order by ProductLevelID, CardID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "SmartcardInfo"
        dscard.Tables.Add(dt)

        ' History is chosen through its card, matched on both CardID and ProductLevelID, so every
        ' history row of a card that passes the filter is sent, not only recent ones. Unlike the
        ' card query, this one has no MemberID condition.
        sql = " Select smh.* From SmartcardInfo sm, SmartcardHistory smh " & _
                " Where sm.CardID = smh.CardID AND sm.ProductLevelID = smh.ProductLevelID " & whereDateString & _
                " Order by smh.ProductLevelID, smh.CardID, smh.HistoryID, smh.TransactionID, smh.ComputerID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "SmartcardHistory"
        dscard.Tables.Add(dt)

        Return dscard
    End Function

End Class
