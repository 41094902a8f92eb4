' Builds export DataSets from a MySQL database. The export covers card (TSC) sale records, reward
' and redeem point settings, loyalty and EDC terminal settings, and sale and void documents. Each
' function appends named DataTables loaded through dbUtil.List to the DataSet it is given, then
' returns that same DataSet. Date bounds come either from the exportFromDate/exportToDate strings,
' which are spliced into SQL as they stand and so must already be valid MySQL literals, or, when
' both are empty, from GetLastestTransferDataDate. The sale functions read the per-login work
' table ExportSaleTransaction suffixed with LoginComputerID, so that table must be filled before
' they run. Because DataSet table names must be unique, each function can be called only once per
' DataSet.
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl
Imports System.Windows.Forms
Imports POSDBSQLFront.POSDBFront
Imports pRoMiSeProgramProperty.pRoMiSeProgramPropertyManagement
Imports AMS.Profile
Imports ZipForge
Imports pRoMiSeMySQLBackupAndRestore

Partial Public Class ExportDataMySQL

    ''' <summary>
    ''' Detail tables keyed by transaction are limited to transactions already staged in
    ''' ExportSaleTransaction for this login. Settlement, activation, purse reload and e-coupon
    ''' tables are limited by date only, with no shop filter; fromShopID and toShopID only choose
    ''' the last transfer date.
    ''' </summary>
    Public Shared Function ExportTSCSaleDatalSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsSale As DataSet, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dtc As New DataTable
        Dim lastestTransferDate As Date
        Dim dbSQL As String
        Dim strFilterSettlement As String = ""
        Dim strFilterActivate As String = ""
        Dim strFilterBuyECoupon As String = ""

        ' With no explicit range the export is incremental from the last transfer date, compared
        ' at date precision through FormatDateForMySQL.
        If exportFromDate = "" And exportToDate = "" Then
            lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.OrderTransaction, manageDataType)
            strFilterSettlement = " SettlementDateTime >= " & FormatDateForMySQL(lastestTransferDate)
            strFilterActivate = " TransactionDate >= " & FormatDateForMySQL(lastestTransferDate)
            strFilterBuyECoupon = " POS_SessionDate >= " & FormatDateForMySQL(lastestTransferDate)
        Else
            strFilterSettlement = ""
            ' With exportFromDate = A and exportToDate = B, the settlement filter becomes "(
            ' (SettlementDateTime >= A)  AND (SettlementDateTime <= B)) ", and the other two
            ' filters follow the same pattern.
            If exportFromDate <> "" Then
                strFilterSettlement = " (SettlementDateTime >= " & exportFromDate & ") "
                strFilterActivate = " (TransactionDate >= " & exportFromDate & ") "
                strFilterBuyECoupon = " (POS_SessionDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If strFilterSettlement <> "" Then
                    strFilterSettlement = "(" & strFilterSettlement & " AND (SettlementDateTime <= " & exportToDate & ")) "
                    strFilterActivate = "(" & strFilterActivate & " AND (TransactionDate <= " & exportToDate & ")) "
                    strFilterBuyECoupon = "(" & strFilterBuyECoupon & " AND (POS_SessionDate <= " & exportToDate & ")) "
                Else
                    strFilterSettlement = " SettlementDateTime <= " & exportToDate & " "
                    strFilterActivate = " TransactionDate <= " & exportToDate & " "
                    strFilterBuyECoupon = " POS_SessionDate <= " & exportToDate & " "
                End If
            End If

        End If

        If strFilterSettlement = "" Then
            strFilterSettlement = " NOT (SettlementDateTime IS NULL) "
            strFilterActivate = " NOT (TransactionDate IS NULL) "
            strFilterBuyECoupon = " NOT (POS_SessionDate IS NULL) "
        End If

        'TSC_IssueCouponDetail
        dbSQL = "Select ts.* From TSC_IssueCouponDetail ts, ExportSaleTransaction" & CStr(LoginComputerID) & " est Where ts.ComputerID = est.ComputerID AND ts.TransactionID = est.TransactionID Order by ts.ComputerID "
        ' The comma join acts as an inner join on ComputerID and TransactionID, so detail rows
        ' whose transaction is not in the staging table are not exported.
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_IssueCouponDetail"
        dsSale.Tables.Add(dtc)
        'TSC_IssuePointDetail
        dbSQL = "Select ts.* From TSC_IssuePointDetail ts, ExportSaleTransaction" & CStr(LoginComputerID) & " est Where ts.ComputerID = est.ComputerID AND ts.TransactionID = est.TransactionID Order by ts.ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_IssuePointDetail"
        dsSale.Tables.Add(dtc)
        'TSC_PaymentTransaction
        dbSQL = "Select ts.* From TSC_PaymentTransaction ts, ExportSaleTransaction" & CStr(LoginComputerID) & " est Where ts.ComputerID = est.ComputerID AND ts.TransactionID = est.TransactionID Order by ts.ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_PaymentTransaction"
        dsSale.Tables.Add(dtc)

        'TSC_PayPurseDetail
        dbSQL = "Select ts.* From TSC_PayPurseDetail ts, ExportSaleTransaction" & CStr(LoginComputerID) & " est Where ts.ComputerID = est.ComputerID AND ts.TransactionID = est.TransactionID Order by ts.ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_PayPurseDetail"
        dsSale.Tables.Add(dtc)

        'TSC_RedeemCouponDetail
        dbSQL = "Select ts.* From TSC_RedeemCouponDetail ts, ExportSaleTransaction" & CStr(LoginComputerID) & " est Where ts.ComputerID = est.ComputerID AND ts.TransactionID = est.TransactionID Order by ts.ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_RedeemCouponDetail"
        dsSale.Tables.Add(dtc)
        'TSC_RedeemPointDetail
        dbSQL = "Select ts.* From TSC_RedeemPointDetail ts, ExportSaleTransaction" & CStr(LoginComputerID) & " est Where ts.ComputerID = est.ComputerID AND ts.TransactionID = est.TransactionID Order by ts.ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_RedeemPointDetail"
        dsSale.Tables.Add(dtc)
        'TSC_VoidTransaction
        dbSQL = "Select ts.* From TSC_VoidTransaction ts, ExportSaleTransaction" & CStr(LoginComputerID) & " est Where ts.ComputerID = est.ComputerID AND ts.TransactionID = est.TransactionID Order by ts.ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_VoidTransaction"
        dsSale.Tables.Add(dtc)
        'TSC_TransactionFooter
        dbSQL = "Select ts.* From TSC_TransactionFooter ts, ExportSaleTransaction" & CStr(LoginComputerID) & " est Where ts.ComputerID = est.ComputerID AND ts.TransactionID = est.TransactionID Order by ts.ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_TransactionFooter"
        dsSale.Tables.Add(dtc)
        'TSC_SettlementHistory
        dbSQL = "Select * From TSC_SettlementHistory Where " & strFilterSettlement & "Order by ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_SettlementHistory"
        dsSale.Tables.Add(dtc)
        'TSC_ActivateCardInfo
        dbSQL = "Select * From TSC_ActivateCardInfo Where " & strFilterActivate & "Order by ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_ActivateCardInfo"
        dsSale.Tables.Add(dtc)

        'TSC_PurseReloadFill
        Dim hasPurseReloadData As Boolean = False
        dbSQL = "Select * From TSC_PurseReloadFill Where " & strFilterActivate & "Order by ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_PurseReloadFill"
        dsSale.Tables.Add(dtc)
        ' The flag is set when either the reload fill or the reload cancel query returns rows. The
        ' four *Reload tables are added only in that case, so a receiver must allow for them to be
        ' absent.
        If dtc.Rows.Count > 0 Then
            hasPurseReloadData = True
        End If
        'TSC_PurseReloadCancel
        dbSQL = "Select * From TSC_PurseReloadCancel Where " & strFilterActivate & "Order by ComputerID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_PurseReloadCancel"
        dsSale.Tables.Add(dtc)
        If dtc.Rows.Count > 0 Then
            hasPurseReloadData = True
        End If
        'TSC_PurseReloadTransection
        If hasPurseReloadData Then
            'Create Table ReloadTemp
            dbSQL = "Drop Table If Exists TSC_ReloadTemp" & CStr(LoginComputerID) & ";"
            ' The table is dropped before it is created, so rows left by an earlier run that
            ' stopped part way cannot leak into this export. The LoginComputerID suffix keeps
            ' different computers from sharing one work table.
            dbUtil.sqlExecute(dbSQL, objCnn)
            dbSQL = "Create Table If Not Exists TSC_ReloadTemp" & CStr(LoginComputerID) & " (ComputerID int Not Null, TSC_TransactionNo varchar(10)); "
            dbUtil.sqlExecute(dbSQL, objCnn)

            'Insert to Table ReloadTemp
            dbSQL = "Insert INTO TSC_ReloadTemp" & CStr(LoginComputerID) & "(ComputerID, TSC_TransactionNo) Select ComputerID, TSC_TransactionNo From TSC_PurseReloadFill Where " & strFilterActivate & " UNION Select ComputerID, TSC_TransactionNo From TSC_PurseReloadCancel Where " & strFilterActivate
            ' UNION removes duplicate (ComputerID, TSC_TransactionNo) pairs, for example a number
            ' present in both fill and cancel. That way each detail row below is returned once per
            ' pair.
            dbUtil.sqlExecute(dbSQL, objCnn)
            'TSC_IssueCouponDetail

            dbSQL = "Select ts.* From TSC_IssueCouponDetail ts, TSC_ReloadTemp" & CStr(LoginComputerID) & " tr Where ts.ComputerID = tr.ComputerID AND ts.TSC_TransactionNo = tr.TSC_TransactionNo Order by ts.ComputerID "
            ' These rows match on TSC_TransactionNo rather than TransactionID. The "Reload" suffix
            ' on the table name is needed because a DataSet table called TSC_IssueCouponDetail was
            ' already added above, and a second Add with that name would throw.
            dtc = dbUtil.List(dbSQL, objCnn)
            dtc.TableName = "TSC_IssueCouponDetailReload"
            dsSale.Tables.Add(dtc)
            'TSC_IssuePointDetail
            dbSQL = "Select ts.* From TSC_IssuePointDetail ts, TSC_ReloadTemp" & CStr(LoginComputerID) & " tr Where ts.ComputerID = tr.ComputerID AND ts.TSC_TransactionNo = tr.TSC_TransactionNo Order by ts.ComputerID "
            dtc = dbUtil.List(dbSQL, objCnn)
            dtc.TableName = "TSC_IssuePointDetailReload"
            dsSale.Tables.Add(dtc)
            'TSC_RedeemCouponDetail 
            dbSQL = "Select ts.* From TSC_RedeemCouponDetail ts, TSC_ReloadTemp" & CStr(LoginComputerID) & " tr Where ts.ComputerID = tr.ComputerID AND ts.TSC_TransactionNo = tr.TSC_TransactionNo Order by ts.ComputerID "
            dtc = dbUtil.List(dbSQL, objCnn)
            dtc.TableName = "TSC_RedeemCouponDetailReload"
            dsSale.Tables.Add(dtc)
            'TSC_RedeemPointDetail 
            dbSQL = "Select ts.* From TSC_RedeemPointDetail ts, TSC_ReloadTemp" & CStr(LoginComputerID) & " tr Where ts.ComputerID = tr.ComputerID AND ts.TSC_TransactionNo = tr.TSC_TransactionNo Order by ts.ComputerID "
            dtc = dbUtil.List(dbSQL, objCnn)
            dtc.TableName = "TSC_RedeemPointDetailReload"
            dsSale.Tables.Add(dtc)

            'Drop Table ReloadTemp
            dbSQL = "Drop Table If Exists TSC_ReloadTemp" & CStr(LoginComputerID) & ";"
            ' If any query above throws, this drop is skipped, and the work table stays until the
            ' next call drops it.
            dbUtil.sqlExecute(dbSQL, objCnn)
        End If

        'TSC_BuyECoupon
        dbSQL = "Select * From TSC_BuyECoupon Where " & strFilterBuyECoupon & "Order by POS_ComputerID, POS_TransactionID "
        ' E-coupon purchases are limited by POS_SessionDate and sorted by POS computer, then POS
        ' transaction.
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "TSC_BuyECoupon"
        dsSale.Tables.Add(dtc)

        ' Returns the same DataSet instance the caller passed in, with all tables added above.
        ExportTSCSaleDatalSet = dsSale
    End Function

    ''' <summary>
    ''' Exports the reward and redeem point settings linked to shopID, their child tables restricted
    ''' to the chosen setting IDs, lists of setting IDs that have no link to this shop, and the
    ''' product list.
    ''' </summary>
    Public Shared Function ExportRewardRedeemPointSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsPoint As DataSet, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal shopID As Integer, ByVal dtAllTable As DataTable, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dtc As New DataTable
        Dim c As Integer
        Dim strSettingIDList As String
        Dim dbSQL As String
        Dim strFilter As String = ""
        Dim lastestTransferDate As Date
        Dim masterShopID As Integer

        ' Incremental mode here compares UpdateDate at date-time precision through
        ' FormatDateTimeForMySQL.
        If exportFromDate = "" And exportToDate = "" Then
            lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, 1, shopID, 27, manageDataType)
            strFilter = " UpdateDate >= " & FormatDateTimeForMySQL(lastestTransferDate) & " "
        Else
            strFilter = ""
            If exportFromDate <> "" Then
                strFilter = " (UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If strFilter <> "" Then
                    strFilter = "(" & strFilter & " AND (UpdateDate <= " & exportToDate & ")) "
                Else
                    strFilter = " (UpdateDate <= " & exportToDate & ") "
                End If
            End If
            If strFilter <> "" Then
                ' An explicit range also takes rows whose UpdateDate is NULL. Incremental mode
                ' does not.
                strFilter = " (" & strFilter & " Or (UpdateDate Is NULL)) "
            Else
                strFilter = " (UpdateDate Is NULL)) "
            End If

        End If

        masterShopID = GetMasterShopID(dbUtil, objCnn, shopID)

        ' The product temp table is created here and dropped by
        ' DropTempTableForAllProductInMasterShop at the end. Every ProductInShop query in this
        ' function runs between those two calls.
        CreateTempTableForAllProductInMasterShop(dbUtil, objCnn, masterShopID)

        ' Only settings linked to this shop through RewardPointShopLink and passing the
        ' update-date filter are taken. Their IDs drive every reward child query below.
        dbSQL = "Select r.* From RewardPointShopLink rs, RewardPointSetting r Where rs.ShopID = " & shopID & " AND rs.RewardSettingID = r.RewardSettingID AND " & strFilter & " Order By r.RewardSettingID"
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "RewardPointSetting"
        dsPoint.Tables.Add(dtc)

        strSettingIDList = ""
        ' Builds a comma list of IDs. Rows 3 and 7 give "3, 7, ", and Mid then cuts the last two
        ' characters to leave "3, 7".
        For c = 0 To dtc.Rows.Count - 1
            strSettingIDList &= dtc.Rows(c)("RewardSettingID") & ", "
        Next
        If strSettingIDList <> "" Then
            strSettingIDList = Mid(strSettingIDList, 1, Len(strSettingIDList) - 2)
        Else
            ' With no settings the list becomes "-1". This keeps each IN (...) clause valid SQL
            ' while narrowing it to that one value.
            strSettingIDList = "-1"
        End If
        dbSQL = "Select * From RewardPointShopLink Where RewardSettingID IN (" & strSettingIDList & ") AND ShopID = " & shopID & " Order By ShopID, RewardSettingID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "RewardPointShopLink"
        dsPoint.Tables.Add(dtc)

        dbSQL = "Select * From RewardPointSettingPriceLevel Where RewardSettingID IN (" & strSettingIDList & ")  Order By RewardSettingID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "RewardPointSettingPriceLevel"
        dsPoint.Tables.Add(dtc)

        ' The inner join with ProductInShop drops product settings whose product is not in
        ' ProductInShop.
        dbSQL = "Select rp.* From RewardPointProductSetting rp, ProductInShop p Where rp.ProductID = p.ProductID AND rp.RewardSettingID IN (" & strSettingIDList & ") Order By rp.RewardSettingID, rp.ProductID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "RewardPointProductSetting"
        dsPoint.Tables.Add(dtc)

        ' Optional tables are queried only when dtAllTable lists them, so a database without these
        ' tables can still export.
        If IsTableExist(dtAllTable, "RewardPointMemberGroupSetting") Then
            dbSQL = "Select * From RewardPointMemberGroupSetting Where RewardSettingID IN (" & strSettingIDList & ")  Order By RewardSettingID, MemberGroupID "
            dtc = dbUtil.List(dbSQL, objCnn)
            dtc.TableName = "RewardPointMemberGroupSetting"
            dsPoint.Tables.Add(dtc)
        End If

        If IsTableExist(dtAllTable, "RewardPointSpecialDaySetting") Then
            dbSQL = "Select * From RewardPointSpecialDaySetting Where RewardSettingID IN (" & strSettingIDList & ")  Order By RewardSettingID "
            dtc = dbUtil.List(dbSQL, objCnn)
            dtc.TableName = "RewardPointSpecialDaySetting"
            dsPoint.Tables.Add(dtc)
        End If

        If IsTableExist(dtAllTable, "RewardPointPaymentSetting") Then
            dbSQL = "Select * From RewardPointPaymentSetting Where RewardSettingID IN (" & strSettingIDList & ")  Order By RewardSettingID "
            dtc = dbUtil.List(dbSQL, objCnn)
            dtc.TableName = "RewardPointPaymentSetting"
            dsPoint.Tables.Add(dtc)
        End If

        'For delete
        dbSQL = "Select Distinct r.RewardSettingID From RewardPointSetting r LEFT OUTER JOIN RewardPointShopLink rs  ON rs.ShopID = " & shopID & " AND rs.RewardSettingID = r.RewardSettingID Where rs.RewardSettingID IS NULL "
        ' Lists every reward setting with no link row for this shop, whatever its update date.
        ' Because shopID sits in the ON clause, settings linked only to other shops are still
        ' listed.
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "DeleteRewardPointSetting"
        dsPoint.Tables.Add(dtc)

        ' Redeem settings use the same shop link and update-date filter as the reward settings,
        ' but this query has no ORDER BY.
        dbSQL = "Select r.* From RedeemPointShopLink rs, RedeemPointSetting r Where rs.ShopID = " & shopID & " AND rs.RedeemID = r.RedeemID AND " & strFilter
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "RedeemPointSetting"
        dsPoint.Tables.Add(dtc)

        ' strSettingIDList is rebuilt from RedeemID values, so every query after this point
        ' filters by redeem IDs, not reward IDs.
        strSettingIDList = ""
        For c = 0 To dtc.Rows.Count - 1
            strSettingIDList &= dtc.Rows(c)("RedeemID") & ", "
        Next
        If strSettingIDList <> "" Then
            strSettingIDList = Mid(strSettingIDList, 1, Len(strSettingIDList) - 2)
        Else
            strSettingIDList = "-1"
        End If
        dbSQL = "Select * From RedeemPointShopLink Where RedeemID IN (" & strSettingIDList & ") AND ShopID = " & shopID & " Order By ShopID, RedeemID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "RedeemPointShopLink"
        dsPoint.Tables.Add(dtc)

        dbSQL = "Select rp.* From RedeemPointProduct rp, ProductInShop p Where rp.ProductID = p.ProductID AND rp.RedeemID IN (" & strSettingIDList & ") Order By rp.RedeemID, rp.ProductID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "RedeemPointProduct"
        dsPoint.Tables.Add(dtc)

        If IsTableExist(dtAllTable, "RedeemPointPaymentAmountButton") Then
            ' Button rows are sorted by RedeemAmountID first, then RedeemID.
            dbSQL = "Select * From RedeemPointPaymentAmountButton Where RedeemID IN (" & strSettingIDList & ")  Order By RedeemAmountID, RedeemID "
            dtc = dbUtil.List(dbSQL, objCnn)
            dtc.TableName = "RedeemPointPaymentAmountButton"
            dsPoint.Tables.Add(dtc)
        End If

        'For delete
        dbSQL = "Select Distinct r.RedeemID From RedeemPointSetting r LEFT OUTER JOIN RedeemPointShopLink rs  ON rs.ShopID = " & shopID & " AND rs.RedeemID = r.RedeemID Where rs.RedeemID IS NULL "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "DeleteRedeemPointSetting"
        dsPoint.Tables.Add(dtc)

        ' All of ProductInShop is exported, with no setting filter, under the name
        ' AllProductForRedeemReward.
        dbSQL = "Select * From ProductInShop Order By ProductID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "AllProductForRedeemReward"
        dsPoint.Tables.Add(dtc)

        ' This drop runs only if every query above succeeds; an exception leaves the temp table in
        ' place.
        DropTempTableForAllProductInMasterShop(dbUtil, objCnn)

        ExportRewardRedeemPointSetting = dsPoint
    End Function

    ''' <summary>
    ''' Exports settings only when HasAdditionalFeature reports feature 119 for toShopID; otherwise
    ''' the DataSet is returned without changes.
    ''' </summary>
    Public Shared Function ExportTELROMEXLoyaltyAndEDCSettingDataSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsSetting As DataSet, ByVal toShopID As Integer, ByVal dtAllTable As DataTable) As DataSet
        If Not HasAdditionalFeature(dbUtil, objCnn, toShopID, 119) Then
            Return dsSetting
        End If


        Dim dtc As DataTable
        Dim strSQL As String

        If IsTableExist(dtAllTable, "TELROMEXFeatureConfigSetting") Then
            ' ProductLevelID is compared with toShopID, so here that column holds the shop's level
            ' ID.
            strSQL = "Select * From TELROMEXFeatureConfigSetting Where ProductLevelID = " & toShopID
            dtc = dbUtil.List(strSQL, objCnn)
            dtc.TableName = "TELROMEXFeatureConfigSetting"
            dsSetting.Tables.Add(dtc)
        End If

        If IsTableExist(dtAllTable, "VSmart_MerchantTerminalSetting") Then


            ' Merchant terminal rows are limited to computers that ComputerAccess lists for the
            ' same ProductLevelID and ComputerID, under this shop.
            strSQL = "Select m.* From VSmart_MerchantTerminalSetting m, ComputerAccess ca Where m.ProductLevelID = ca.ProductLevelID AND m.ComputerID = ca.ComputerID AND ca.ProductLevelID = " & toShopID & " Order by m.ProductLevelID, m.ComputerID "
            dtc = dbUtil.List(strSQL, objCnn)
            dtc.TableName = "VSmart_MerchantTerminalSetting"
            dsSetting.Tables.Add(dtc)

            ' This table and the next three are exported in full, with no shop filter. They depend
            ' only on VSmart_MerchantTerminalSetting existing, not on each table existing itself.
            strSQL = "Select * From VSmart_Footer "
            dtc = dbUtil.List(strSQL, objCnn)
            dtc.TableName = "VSmart_Footer"
            dsSetting.Tables.Add(dtc)

            strSQL = "Select * From VSmart_MappingPayment "
            dtc = dbUtil.List(strSQL, objCnn)
            dtc.TableName = "VSmart_MappingPayment"
            dsSetting.Tables.Add(dtc)

            strSQL = "Select * From VSmart_RedeemPointPaymentSetting "
            dtc = dbUtil.List(strSQL, objCnn)
            dtc.TableName = "VSmart_RedeemPointPaymentSetting"
            dsSetting.Tables.Add(dtc)

            strSQL = "Select * From VSmart_PayTypeNotCalculateLoyaltyPoint "
            dtc = dbUtil.List(strSQL, objCnn)
            dtc.TableName = "VSmart_PayTypeNotCalculateLoyaltyPoint"
            dsSetting.Tables.Add(dtc)
        End If

        ' VSmart_EarnPointByType is also read only when VSmart_TenderTypeDiscountTypeMapping
        ' exists.
        If IsTableExist(dtAllTable, "VSmart_TenderTypeDiscountTypeMapping") Then
            strSQL = "Select * From VSmart_TenderTypeDiscountTypeMapping "
            dtc = dbUtil.List(strSQL, objCnn)
            dtc.TableName = "VSmart_TenderTypeDiscountTypeMapping"
            dsSetting.Tables.Add(dtc)

            strSQL = "Select * From VSmart_EarnPointByType "
            dtc = dbUtil.List(strSQL, objCnn)
            dtc.TableName = "VSmart_EarnPointByType"
            dsSetting.Tables.Add(dtc)
        End If
        'Adding for Export PayType TELROMEXWalletConfig
        If IsTableExist(dtAllTable, "PayType_TELROMEXWalletConfig") Then
            strSQL = "Select * From PayType_TELROMEXWalletConfig "
            dtc = dbUtil.List(strSQL, objCnn)
            dtc.TableName = "PayType_TELROMEXWalletConfig"
            dsSetting.Tables.Add(dtc)
        End If

        Return dsSetting
    End Function

    ''' <summary>
    ''' Exports Document headers with DocumentStatus 2 for fromShopID, together with their DocDetail
    ''' lines, for the sale and void document types. In AutoExportToHQ mode the range and the
    ''' FromInvID filter come from the staging table.
    ''' </summary>
    Public Shared Function ExportSaleAndVoidDocumentSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsSale As DataSet, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal manageDataType As ManageDataTypeMode) As DataSet

        Dim dtc As New DataTable
        Dim c As Integer
        Dim lastestTransferDate As Date
        Dim dbSQL As String
        Dim strFilter As String
        Dim closeComputerIDList As String = ""
        Dim strDocumentTypeID As String
        Dim maxDocDate, minDocDate As DateTime

        ' In AutoExportToHQ mode the caller's dates are replaced by the SaleDate span of the
        ' staged transactions. Date.MinValue marks a NULL aggregate, and an empty table gives one.
        If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
            dbSQL = "Select Min(SaleDate) as MinDocDate, Max(SaleDate) as MaxDocDate From ExportSaleTransaction" & LoginComputerID
            dtc = dbUtil.List(dbSQL, objCnn)

            If dtc.Rows.Count <> 0 Then
                If Not IsDBNull(dtc.Rows(0).Item("MinDocDate")) Then
                    minDocDate = CDate(dtc.Rows(0).Item("MinDocDate"))
                Else
                    minDocDate = Date.MinValue
                End If

                If Not IsDBNull(dtc.Rows(0).Item("MaxDocDate")) Then
                    maxDocDate = CDate(dtc.Rows(0).Item("MaxDocDate"))
                Else
                    maxDocDate = Date.MinValue
                End If

                ' Both bounds must be known to be used. If staged SaleDate runs from A to B, the
                ' range becomes FormatDateForMySQL(A) to FormatDateForMySQL(B); otherwise the
                ' caller's dates stay.
                If Not (minDocDate = Date.MinValue Or maxDocDate = Date.MinValue) Then
                    exportFromDate = FormatDateForMySQL(minDocDate)
                    exportToDate = FormatDateForMySQL(maxDocDate)
                End If
            End If

            ' The distinct CloseComputerID values of the staged sales become a comma list, with
            ' the trailing ", " removed, that is later matched against Document.FromInvID.
            dbSQL = "Select Distinct CloseComputerID From ExportSaleTransaction" & LoginComputerID

            dtc = dbUtil.List(dbSQL, objCnn)
            For c = 0 To dtc.Rows.Count - 1
                closeComputerIDList &= dtc.Rows(c)("CloseComputerID") & ", "
            Next
            If closeComputerIDList <> "" Then
                closeComputerIDList = Mid(closeComputerIDList, 1, Len(closeComputerIDList) - 2)
            End If
        End If

        ' Incremental auto export takes documents updated since the last transfer. Other modes
        ' also take documents whose DocumentDate equals that transfer date, even if they were not
        ' updated since.
        If exportFromDate = "" And exportToDate = "" Then
            If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
                lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.AutoExportToHQ, manageDataType)
                strFilter = " AND (UpdateDate >= " & FormatDateTimeForMySQL(lastestTransferDate) & ") "
            Else
                lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.OrderTransaction, manageDataType)
                strFilter = " AND (UpdateDate >= " & FormatDateTimeForMySQL(lastestTransferDate) & " OR " & " DocumentDate = " & FormatDateForMySQL(lastestTransferDate) & ") "
            End If
        Else
            strFilter = ""
            Dim strDocumentDateFilterDocHead As String = ""
            ' With bounds A and B, the final filter is " AND ( (UpdateDate >= A)  AND  (UpdateDate
            ' <= B)  OR  (DocumentDate >= A)  AND  (DocumentDate <= B) ) ". Since AND binds before
            ' OR, a document passes if either its update date or its document date is in range.
            If exportFromDate <> "" Then
                strDocumentDateFilterDocHead = " (DocumentDate >= " & exportFromDate & ") "
                strFilter = " (UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If strFilter <> "" Then
                    strDocumentDateFilterDocHead += " AND "
                    strFilter &= " AND "
                End If
                strDocumentDateFilterDocHead += " (DocumentDate <= " & exportToDate & ") "
                strFilter &= " (UpdateDate <= " & exportToDate & ") "
            End If

            If strFilter = "" Then
                strDocumentDateFilterDocHead = " (DocumentDate Is NOT NULL) "
                strFilter = " (UpdateDate Is NOT NULL)) "
            End If

            strFilter = " AND (" & strFilter & " OR " & strDocumentDateFilterDocHead & ") "
        End If

        ' The FromInvID limit applies only when AutoExportToHQ found staged CloseComputerIDs.
        If closeComputerIDList <> "" Then
            strFilter &= " AND FromInvID IN (" & closeComputerIDList & ") "
        End If
        strDocumentTypeID = ""
        dbSQL = "Select SaleDocumentTypeID, VoidDocumentTypeID From PaymentTypeMaterialDocument "
        dtc = dbUtil.List(dbSQL, objCnn)
        ' Each PaymentTypeMaterialDocument row adds its sale and void type IDs. The trailing ", "
        ' is followed by the fixed IDs 20, 21, 60, 62, so the list stays valid even when the table
        ' is empty.
        For c = 0 To dtc.Rows.Count - 1
            strDocumentTypeID &= dtc.Rows(c)("SaleDocumentTypeID") & ", " & dtc.Rows(c)("VoidDocumentTypeID") & ", "
        Next
        strDocumentTypeID = "(" & strDocumentTypeID & " 20, 21, 60, 62 ) "

        'getting data more than just documentDate between begin and end
        dbSQL = "Select * From Document Where DocumentTypeID IN " & strDocumentTypeID & strFilter & " AND  DocumentStatus = 2 AND ProductLevelID = " & CStr(fromShopID) & " Order by ShopID, DocumentID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "SaleDocument"
        dsSale.Tables.Add(dtc)

        ' Detail lines repeat the header conditions and join on both DocumentID and ShopID. This
        ' matches the exported headers exactly, as long as both queries see the same data.
        dbSQL = "Select dd.* From Document d, DocDetail dd Where d.DocumentTypeID IN " & strDocumentTypeID & strFilter & " AND  d.DocumentStatus = 2 AND d.ProductLevelID = " & CStr(fromShopID) & " AND  d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID Order by dd.ShopID, dd.DocumentID, dd.DocDetailID "
        dtc = dbUtil.List(dbSQL, objCnn)
        dtc.TableName = "SaleDocDetail"
        dsSale.Tables.Add(dtc)

        ' Returns the caller's DataSet with SaleDocument and SaleDocDetail added.
        ExportSaleAndVoidDocumentSet = dsSale
    End Function

End Class
