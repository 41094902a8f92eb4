Imports POSMySQL.POSControl

Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class ExportDataMySQL

#Region "Data Export User Define Structure"
    ''' <summary>
    ''' Copies six user-defined-data tables in full into the caller's DataSet, with no shop or date
    ''' filter, and names each table after its source. The DataSet is a reference type, so the
    ''' caller's instance gets the tables and the same instance is returned. DataSet.Tables.Add
    ''' throws if a table of the same name is already in the set, so a DataSet must not pass through
    ''' this function twice.
    ''' </summary>
    Public Shared Function ExportUserDefineStructureData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dsUDD As DataSet, ByVal toShopID As Integer) As DataSet
        Dim listTable As New DataTable
        Dim strSQL As String

        strSQL = "Select * From UserDefineData "
        ' dbUtil.List returns a new DataTable each time, so listTable can be reused for the next
        ' query once this table has been added.
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "UserDefineData"
        dsUDD.Tables.Add(listTable)

        strSQL = "Select * From UserDefineDataGroup "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "UserDefineDataGroup"
        dsUDD.Tables.Add(listTable)

        strSQL = "Select * From UserDefineOption "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "UserDefineOption"
        dsUDD.Tables.Add(listTable)

        strSQL = "Select * From UDDType "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "UDDType"
        dsUDD.Tables.Add(listTable)

        strSQL = "Select * From UDDProp "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "UDDProp"
        dsUDD.Tables.Add(listTable)

        strSQL = "Select * From MemberFrontUDD "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "MemberFrontUDD"
        dsUDD.Tables.Add(listTable)

        Return dsUDD
    End Function

#End Region


#Region "Data Export PayType"
    ''' <summary>
    ''' Builds the payment-type export. The core PayType tables are always exported in full.
    ''' Optional tables are exported only when IsTableExist finds them in dtAllTable, so older
    ''' schemas without them still export. Computer-related rows are limited to computers that
    ''' ComputerAccess links to toShopID.
    ''' </summary>
    Public Shared Function ExportPayTypeData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dsPayType As DataSet, ByVal toShopID As Integer, ByVal dtAllTable As DataTable) As DataSet
        Dim listTable As New DataTable
        Dim i As Integer
        Dim strComputerMatch, strSQL As String

        strSQL = "Select * From PayType "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "PayType"
        dsPayType.Tables.Add(listTable)

        strSQL = "Select * From PayTypeGroup "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "PayTypeGroup"
        dsPayType.Tables.Add(listTable)

        strSQL = "Select * From PaymentTypeMaterialDocument "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "PaymentTypeMaterialDocument"
        dsPayType.Tables.Add(listTable)

        ' Each optional block is skipped when the table is not in dtAllTable, so the resulting
        ' DataSet may hold a different set of tables from one database to another; consumers
        ' should check for a table before using it.
        If IsTableExist(dtAllTable, "PayTypeReferenceValidateSetting") Then
            strSQL = "Select * From PayTypeReferenceValidateSetting "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "PayTypeReferenceValidateSetting"
            dsPayType.Tables.Add(listTable)
        End If


        ' Gathers the computers assigned to the target shop; the list built from these rows feeds
        ' the ComputerName query below.
        strSQL = "Select * From ComputerAccess Where ProductLevelID = " & toShopID
        listTable = dbUtil.List(strSQL, objCnn)

        strComputerMatch = ""
        ' Joins the IDs with a trailing separator, for example IDs 3 and 7 give "3, 7, ".
        For i = 0 To listTable.Rows.Count - 1
            strComputerMatch = strComputerMatch & listTable.Rows(i)("ComputerID") & ", "
        Next
        ' With no rows the list becomes "(-1)", which keeps the IN clause valid SQL and matches
        ' nothing unless a ComputerID of -1 exists. Otherwise Mid drops the last two characters,
        ' so "3, 7, " becomes "(3, 7)".
        If strComputerMatch = "" Then
            strComputerMatch = "(-1)"
        Else
            strComputerMatch = "(" & Mid(strComputerMatch, 1, Len(strComputerMatch) - 2) & ")"
        End If

        strSQL = "Select * From ComputerName Where ComputerID IN " & strComputerMatch & " Order by ComputerID "
        listTable = dbUtil.List(strSQL, objCnn)
        ' The rows come from ComputerName, but the table is stored under the name
        ' PayTypeInComputer, so consumers must look it up by that name.
        listTable.TableName = "PayTypeInComputer"
        dsPayType.Tables.Add(listTable)

        strSQL = "Select * From PaymentAmountButton "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "PaymentAmountButton"
        dsPayType.Tables.Add(listTable)

        If IsTableExist(dtAllTable, "PayType_QRPaymentConfig") Then
            strSQL = "Select * From PayType_QRPaymentConfig "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "PayType_QRPaymentConfig"
            dsPayType.Tables.Add(listTable)
        End If

        If IsTableExist(dtAllTable, "PayType_PayTypeInRedeemPayment") Then
            strSQL = "Select * From PayType_PayTypeInRedeemPayment "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "PayType_PayTypeInRedeemPayment"
            dsPayType.Tables.Add(listTable)
        End If

        If IsTableExist(dtAllTable, "PayType_PTTWalletPaymentConfig") Then
            strSQL = "Select * From PayType_PTTWalletPaymentConfig "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "PayType_PTTWalletPaymentConfig"
            dsPayType.Tables.Add(listTable)
        End If

        ' This group of five tables is exported only when its config table exists. The shop and
        ' computer settings in it are filtered to toShopID, while the config, API type and
        ' check-code tables are exported whole.
        If IsTableExist(dtAllTable, "BuzzeBee_ConfigSetting") Then
            strSQL = "Select * From BuzzeBee_ConfigSetting "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "BuzzeBee_ConfigSetting"
            dsPayType.Tables.Add(listTable)

            strSQL = "Select * From BuzzeBee_ShopSetting Where ProductLevelID = " & toShopID
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "BuzzeBee_ShopSetting"
            dsPayType.Tables.Add(listTable)

            ' The join keeps only computer settings whose ComputerID is mapped to the target shop
            ' in ComputerAccess, so computers of other shops are left out.
            strSQL = "Select bc.* From BuzzeBee_ComputerSetting bc, ComputerAccess ca Where bc.ComputerID = ca.ComputerID AND ca.ProductLevelID = " & toShopID
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "BuzzeBee_ComputerSetting"
            dsPayType.Tables.Add(listTable)

            strSQL = "Select * From BuzzBee_APIType "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "BuzzBee_APIType"
            dsPayType.Tables.Add(listTable)

            strSQL = "Select * From BuzzeBee_PayTypeCheckCodeCondition "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "BuzzeBee_PayTypeCheckCodeCondition"
            dsPayType.Tables.Add(listTable)
        End If

        If IsTableExist(dtAllTable, "ValueDesign_ConfigSetting") Then
            strSQL = "Select * From ValueDesign_ConfigSetting "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "ValueDesign_ConfigSetting"
            dsPayType.Tables.Add(listTable)

            ' Same shop filter as the computer settings above: rows are kept only for computers
            ' that ComputerAccess maps to toShopID.
            strSQL = "Select vc.* From ValueDesign_ComputerSetting vc, ComputerAccess ca Where vc.ComputerID = ca.ComputerID AND ca.ProductLevelID = " & toShopID
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "ValueDesign_ComputerSetting"
            dsPayType.Tables.Add(listTable)

            strSQL = "Select * From ValueDesign_FunctionType "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "ValueDesign_FunctionType"
            dsPayType.Tables.Add(listTable)
        End If

        If IsTableExist(dtAllTable, "ValueDesign_APIResultCodeDescription") Then
            strSQL = "Select * From ValueDesign_APIResultCodeDescription "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "ValueDesign_APIResultCodeDescription"
            dsPayType.Tables.Add(listTable)
        End If

        Return dsPayType
    End Function


    ''' <summary>
    ''' Exports the coupon setting table in full into the given DataSet and returns that same
    ''' DataSet. No shop or date filter is applied.
    ''' </summary>
    Public Shared Function ExportTSCPayTypeData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dsPayType As DataSet, ByVal toShopID As Integer) As DataSet
        Dim listTable As New DataTable
        Dim strSQL As String

        strSQL = "Select * From TSC_CouponSetting "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "TSC_CouponSetting"
        dsPayType.Tables.Add(listTable)


        Return dsPayType

    End Function
#End Region

#Region "Data Export Table Room"
    ''' <summary>
    ''' Exports a shop's table layout as a chain of lookups. Zones come from the shop ID, tables
    ''' from those zones, and sub-rooms and barcode mappings from those tables. Each step reads IDs
    ''' from the rows of the step before, so the queries must run in this order.
    ''' </summary>
    Public Shared Function ExportTableRoomData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dtAllTable As DataTable, ByVal dsTable As DataSet, ByVal toShopID As Integer) As DataSet
        Dim listTable As New DataTable
        Dim strSQL, strZoneIDMatch, strTableIDMatch As String
        Dim i As Integer

        strSQL = "Select * From TableZone Where ShopID = " & toShopID

        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "TableZone"
        dsTable.Tables.Add(listTable)

        strZoneIDMatch = ""
        ' listTable still holds the TableZone rows here. It is read for zone IDs before it is
        ' replaced by the TableNo query.
        For i = 0 To listTable.Rows.Count - 1
            strZoneIDMatch = strZoneIDMatch & listTable.Rows(i)("ZoneID") & ", "
        Next

        ' An empty list, or one that is only ", ", falls back to ZoneID = -1, which yields a
        ' TableNo table with its columns and, unless a zone -1 exists, no rows.
        If strZoneIDMatch = "" Or strZoneIDMatch = ", " Then
            strSQL = "Select * From TableNo Where ZoneID = -1 "
        Else
            ' The trailing ", " is removed and the list is wrapped in parentheses, for example "4,
            ' 9, " becomes "(4, 9)".
            strZoneIDMatch = "(" & Mid(strZoneIDMatch, 1, Len(strZoneIDMatch) - 2) & ")"
            strSQL = "Select * From TableNo Where ZoneID IN " & strZoneIDMatch & " Order by TableID "
        End If

        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "TableNo"
        dsTable.Tables.Add(listTable)

        strTableIDMatch = ""
        For i = 0 To listTable.Rows.Count - 1
            strTableIDMatch = strTableIDMatch & listTable.Rows(i)("TableID") & ", "
        Next

        ' Unlike the zone list, this one is kept without parentheses so the same text can go into
        ' two IN clauses below. An empty result becomes "-1".
        If strTableIDMatch <> "" Then
            strTableIDMatch = Mid(strTableIDMatch, 1, Len(strTableIDMatch) - 2)
        Else
            strTableIDMatch = "-1"
        End If
        ' SubRoom rows are matched by their RoomID against the TableID values of the exported
        ' tables.
        strSQL = "Select * From SubRoom Where RoomID IN (" & strTableIDMatch & ") "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "SubRoom"
        dsTable.Tables.Add(listTable)


        If IsTableExist(dtAllTable, "TableBarCodeForOrderMapping") Then
            ' Reuses the TableID list from the TableNo step, so only barcode mappings of this
            ' shop's tables are exported. The property table is instead filtered directly by
            ' toShopID.
            strSQL = "Select * From TableBarCodeForOrderMapping Where TableID IN (" & strTableIDMatch & ") Order By TableBarCodeID "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "TableBarCodeForOrderMapping"
            dsTable.Tables.Add(listTable)

            strSQL = "Select * From TableBarCodeForOrderProperty Where ProductLevelID = " & toShopID
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "TableBarCodeForOrderProperty"
            dsTable.Tables.Add(listTable)
        End If

        ' The seat and order-group mapping tables are exported whole when present, with no shop
        ' filter.
        If IsTableExist(dtAllTable, "SeatNoMapping") Then
            strSQL = "Select * From SeatNoMapping "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "SeatNoMapping"
            dsTable.Tables.Add(listTable)
        End If

        If IsTableExist(dtAllTable, "OrderGroupNoMapping") Then
            strSQL = "Select * From OrderGroupNoMapping "
            listTable = dbUtil.List(strSQL, objCnn)
            listTable.TableName = "OrderGroupNoMapping"
            dsTable.Tables.Add(listTable)
        End If

        Return dsTable

    End Function
#End Region


#Region "Data Export Spa Staff Room Settings"
    ''' <summary>
    ''' Exports the spa staff, staff-number and room links for the products under the shop's product
    ''' groups. It first joins Products, ProductDept and ProductGroup to collect product IDs, then
    ''' filters three tables by that list. Deleted flags are not checked here, unlike the commission
    ''' export.
    ''' </summary>
    Public Shared Function ExportSpaStaffRoomSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dsStaffRoom As DataSet, ByVal shopID As Integer) As DataSet
        Dim listTable As New DataTable
        Dim i As Integer
        Dim strProductID, strSQL As String

        strSQL = "Select ProductID From Products p, ProductDept pd, ProductGroup pg Where p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND  pg.ProductLevelID = " & shopID

        listTable = dbUtil.List(strSQL, objCnn)

        strProductID = ""
        For i = 0 To listTable.Rows.Count - 1
            strProductID = strProductID & listTable.Rows(i)("ProductID") & ", "
        Next

        ' With IDs, for example "12, 15, " becomes "(12, 15)". With none the string stays empty,
        ' and the checks below switch each query to ProductID = -1 so the tables are still added,
        ' normally empty.
        If strProductID <> "" Then
            strProductID = "(" & Mid(strProductID, 1, Len(strProductID) - 2) & ")"
        End If

        If strProductID <> "" Then
            strSQL = "Select * From SpaProductStaff Where ProductID IN " & strProductID
        Else
            strSQL = "Select * From SpaProductStaff Where ProductID = -1 "
        End If

        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "SpaProductStaff"
        dsStaffRoom.Tables.Add(listTable)

        If strProductID <> "" Then
            strSQL = "Select * From SpaProductStaffNumber Where ProductID IN " & strProductID
        Else
            strSQL = "Select * From SpaProductStaffNumber Where ProductID = -1 "
        End If

        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "SpaProductStaffNumber"
        dsStaffRoom.Tables.Add(listTable)

        If strProductID <> "" Then
            strSQL = "Select * From SpaProductRoom Where ProductID IN " & strProductID
        Else
            strSQL = "Select * From SpaProductRoom Where ProductID = -1 "
        End If

        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "SpaProductRoom"
        dsStaffRoom.Tables.Add(listTable)

        Return dsStaffRoom

    End Function

#End Region

#Region "Data Export Vendor"

    ''' <summary>
    ''' Exports vendor groups in full and vendors filtered by UpdateDate. With both date strings
    ''' empty, the filter starts at the last transfer date that GetLastestTransferDataDate finds for
    ''' this shop pair, transfer type and manage mode. Otherwise the given bounds are used.
    ''' </summary>
    Public Shared Function ExportVendorSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dsVendor As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim listTable As New DataTable
        Dim tmpDate As DateTime
        Dim strSQL, strCondition As String

        ' fromShopID, toShopID and manageDataType only take part in finding the last transfer
        ' date. They do not filter the vendor rows themselves.
        If exportFromDate = "" And exportToDate = "" Then
            tmpDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, TransferTypeMode.TransferData_Vendor, manageDataType)
            strCondition = " (UpdateDate >= " & FormatDateTimeForMySQL(tmpDate) & ") "
        Else
            strCondition = ""
            ' The date strings are spliced into the SQL exactly as given, with no quoting added.
            ' Callers must pass text MySQL can compare with UpdateDate, such as a quoted date
            ' literal.
            If exportFromDate <> "" Then
                strCondition = " (UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                ' Either bound may be given alone. With both, the conditions are joined by AND,
                ' for example " (UpdateDate >= a)  AND (UpdateDate <= b) ".
                If strCondition <> "" Then
                    strCondition = strCondition & " AND (UpdateDate <= " & exportToDate & ") "
                Else
                    strCondition = " (UpdateDate <= " & exportToDate & ") "
                End If
            End If
            If strCondition = "" Then
                strCondition = " (UpdateDate Is NOT NULL)) "
            End If
        End If

        ' Vendor groups are not date-filtered and are always exported in full, ordered by shop and
        ' group.
        strSQL = "Select * From VendorGroup Order by ShopID, VendorGroupID "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "VendorGroup"
        dsVendor.Tables.Add(listTable)

        strSQL = "Select * From Vendors Where " & strCondition & " Order by VendorID "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "Vendors"
        dsVendor.Tables.Add(listTable)


        Return dsVendor
    End Function

#End Region

#Region "Data Export Commission"
    ''' <summary>
    ''' Exports the commission tables. Only CommissionProducts is narrowed, to products of the shop
    ''' that are not deleted and whose department and group are not deleted either. The commission,
    ''' level and staff tables are exported whole.
    ''' </summary>
    Public Shared Function ExportCommissionSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dsCom As DataSet, ByVal shopID As Integer) As DataSet
        Dim listTable As New DataTable
        Dim i As Integer
        Dim strProductID, strSQL As String

        ' All three Deleted = 0 checks must hold, so a live product under a deleted department or
        ' group is left out of the list.
        strSQL = "Select ProductID From Products p, ProductDept pd, ProductGroup pg Where p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND  pg.ProductLevelID = " & shopID & " AND pd.Deleted = 0 AND pg.Deleted = 0 AND p.Deleted = 0 "

        listTable = dbUtil.List(strSQL, objCnn)

        strProductID = ""
        For i = 0 To listTable.Rows.Count - 1
            strProductID = strProductID & listTable.Rows(i)("ProductID") & ", "
        Next

        ' "21, 22, " becomes "(21, 22) ". An empty list becomes " (-1) ", so the IN clause below
        ' stays valid and matches no real product.
        If strProductID <> "" Then
            strProductID = "(" & Mid(strProductID, 1, Len(strProductID) - 2) & ") "
        Else
            strProductID = " (-1) "
        End If


        strSQL = "Select * From Commission "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "Commission"
        dsCom.Tables.Add(listTable)

        strSQL = "Select * From CommissionLevels "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "CommissionLevels"
        dsCom.Tables.Add(listTable)

        strSQL = "Select * From CommissionProducts Where ProductID IN " & strProductID
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "CommissionProducts"
        dsCom.Tables.Add(listTable)

        strSQL = "Select * From CommissionStaff "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "CommissionStaff"
        dsCom.Tables.Add(listTable)

        Return dsCom
    End Function
#End Region

#Region "Data Export Transfer Data Setting"
    ''' <summary>
    ''' Copies the five transfer-data configuration tables in full, with no filter, into the given
    ''' DataSet and returns it. Each is named after its source table, so a DataSet that already
    ''' holds any of these names will make Tables.Add throw.
    ''' </summary>
    Public Shared Function ExportTransferDataTypeSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dsDataType As DataSet) As DataSet
        Dim listTable As New DataTable
        Dim strSQL As String

        strSQL = "Select * From TransferDataType "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "TransferDataType"
        dsDataType.Tables.Add(listTable)

        strSQL = "Select * From TransferDataTypeFor "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "TransferDataTypeFor"
        dsDataType.Tables.Add(listTable)

        strSQL = "Select * From TransferDataTypeGroupSetting "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "TransferDataTypeGroupSetting"
        dsDataType.Tables.Add(listTable)

        strSQL = "Select * From TransferDataTypeSetting "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "TransferDataTypeSetting"
        dsDataType.Tables.Add(listTable)

        strSQL = "Select * From TransferDataExceptTable "
        listTable = dbUtil.List(strSQL, objCnn)
        listTable.TableName = "TransferDataExceptTable"
        dsDataType.Tables.Add(listTable)

        Return dsDataType
    End Function
#End Region

End Class
