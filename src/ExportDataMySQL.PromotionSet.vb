Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl.CDBUtil
Imports pRoMiSeUtil.pRoMiSeUtil

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Math
Imports System.Console
Imports System.Convert


Partial Public Class ExportDataMySQL

    Public Shared Function ExportPromotionSet(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                               ByVal objCnn As MySqlConnection, _
                                               ByVal dsPromo As DataSet, _
                                               ByVal exportFromDate As String, _
                                               ByVal exportToDate As String, _
                                               ByVal fromShopID As Integer, _
                                               ByVal toShopID As Integer, _
                                               ByVal dtAllTable As DataTable, _
                                               ByVal manageDataType As ManageDataTypeMode) As DataSet

        '---------------------------------------------------------
        '---------------------------------------------------------
        'Modified on: 09 Dec 2009
        'Export Promotion Set
        '
        '   dbUtil: CDBUtil class object
        '   objCnn: MySqlConnection object
        '   dsPromo: DataSet object that contain all promotion data  
        '   exportFromDate : Date Time to export table data from date
        '   exportToDate : Date Time to export table data to date
        '   fromShopID : ID of current shop
        '   toShopID : ID of the shop that data will be transfer to
        '   dtAllTable : All data table object
        '   To Return:dsPromo as DataSet object
        '-------------------------------------------------------
        '****Modified on 10 Mar 2009

        Dim dtTemp As New DataTable
        Dim sSQL, sIDList, sMemberGroupIDList, sStaffRoleIDList As String
        Dim iStart As Integer
        Dim dr As DataRow
        Dim dtPriceGroup As New DataTable
        Dim sPromoWherePriceGroupID As String


        '****Modified on 09 Apr 2010
        'Modified to export data after specified date 
        '----------------------------------------------------
        Dim lastTransferDate As Date
        Dim sDateWhere As String
        If (exportFromDate = "") And (exportToDate = "") Then
            lastTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, 3, manageDataType)
            sDateWhere = " UpdateDate >= " & FormatDateTimeForMySQL(lastTransferDate) & " "
        Else
            sDateWhere = ""
            If exportFromDate <> "" Then
                sDateWhere = " (UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If sDateWhere <> "" Then
                    sDateWhere = "(" & sDateWhere & " AND (UpdateDate <= " & exportToDate & ")) "
                Else
                    sDateWhere = " (UpdateDate <= " & exportToDate & ") "
                End If
            End If
            If sDateWhere <> "" Then
                sDateWhere = " (" & sDateWhere & " Or (UpdateDate Is NULL)) "
            Else
                sDateWhere = " (UpdateDate Is NULL)) "
            End If
        End If
        '----------------------------------------------------

        '****Modified on 01 Sep 2010
        'Modified to change the way to get promotion products for promotion by the current master shop ID of the shop that will be transfered to 
        '-------------------------
        Dim iMasterShopID As Integer
        iMasterShopID = GetMasterShopID(dbUtil, objCnn, toShopID)
        CreateTempTableForAllProductInMasterShop(dbUtil, objCnn, iMasterShopID)
        '---------------------------------------------------

        '****Modified on 04 Sep 2010
        'Modified to not transfer promotion deleting data if the shop that will be transfered to is belong to another company
        Dim sNotInPriceGroupID As String = ""
        sSQL = "Select pg.PriceGroupID From PromotionPriceGroup pg LEFT OUTER JOIN PromotionShopLink ps ON  pg.PriceGroupID = ps.PriceGroupID AND ps.ShopID = " & toShopID & " Where ps.PriceGroupID IS NULL "
        dtPriceGroup = dbUtil.List(sSQL, objCnn)
        sNotInPriceGroupID = ""
        For iStart = 0 To dtPriceGroup.Rows.Count - 1
            sNotInPriceGroupID &= dtPriceGroup.Rows(iStart)("PriceGroupID") & ", "
        Next
        If sNotInPriceGroupID = "" Then sNotInPriceGroupID = "(-1)" Else sNotInPriceGroupID = "(" & Mid(sNotInPriceGroupID, 1, Len(sNotInPriceGroupID) - 2) & ")"
        '----------------------------------------------

        '****Modified on 09 Apr 2010
        'Modified to export data after specified date

        '****Modified 19 Sep 2011
        'Do not export sync promotions for now. These promotions will be updated from HQ
        'So the LAN shop just managing the local promotions, and will update to HQ
        sSQL = "Select pg.PriceGroupID From PromotionPriceGroup pg, PromotionShopLink ps" _
             & " Where pg.PriceGroupID = ps.PriceGroupID AND ps.ShopID = " & toShopID _
             & " AND  (((pg.PriceToDate IS NULL) OR (pg.PriceToDate >= " & FormatDateForMySQL(Now) & ")) OR (" & sDateWhere & "))" _
             & " AND pg.TypeID <> 7  "

        '-------------------------------------------------------

        '****Modified 30 Nov 2012
        'Only export promotions that is able to be edit from local (a very small number)        
        If manageDataType = ManageDataTypeMode.FromWebService Then
            sSQL = sSQL & " AND pg.TypeID IN (4,5) AND pg.AmountType IN (0,100) "
        End If
        '----------------------------------------------


        dtPriceGroup = dbUtil.List(sSQL, objCnn)
        sPromoWherePriceGroupID = ""
        For iStart = 0 To dtPriceGroup.Rows.Count - 1
            sPromoWherePriceGroupID &= dtPriceGroup.Rows(iStart)("PriceGroupID") & ", "
        Next
        If sPromoWherePriceGroupID = "" Then sPromoWherePriceGroupID = "(-1)" Else sPromoWherePriceGroupID = "(" & Mid(sPromoWherePriceGroupID, 1, Len(sPromoWherePriceGroupID) - 2) & ")"


        '****Modified 30 Nov 2012
        'If export from webservice, then do not need the promotions product.
        If manageDataType <> ManageDataTypeMode.FromWebService Then

            'Get the promotion products that are assigned for current shop
            ''****Modified on 24 Jul 2009
            'Modified to speed up promotion products table
            ''******************************************
            sSQL = "Drop Table If Exists PromotionProductInShop; "
            dbUtil.sqlExecute(sSQL, objCnn)
            sSQL = "Create Table If Not Exists PromotionProductInShop (PriceGroupID int NOT NULL); "
            dbUtil.sqlExecute(sSQL, objCnn)
            sSQL = "Insert INTO PromotionProductInShop " _
             & "Select Distinct pd.PriceGroupID From PromotionDiscount pd, ProductInShop pis " _
             & "Where pd.ProductID = pis.ProductID AND pd.PriceGroupID IN " & sPromoWherePriceGroupID _
             & " AND pis.Deleted = 0 "
            dbUtil.sqlExecute(sSQL, objCnn)
            sSQL = "Insert INTO PromotionProductInShop " _
             & "Select Distinct pp.PriceGroupID From PromotionProducts pp, ProductInShop pis " _
             & "Where pp.ProductID = pis.ProductID AND pp.PriceGroupID IN " & sPromoWherePriceGroupID _
             & " AND pis.Deleted = 0 "
            dbUtil.sqlExecute(sSQL, objCnn)
            'END modification on 24 Jul 2009
            ''****END of Modification on 24 Jul 2009 ********************************

            sSQL = "Select Distinct PriceGroupID From PromotionProductInShop "
            dtTemp = dbUtil.List(sSQL, objCnn)
            sPromoWherePriceGroupID = ""
            For iStart = 0 To dtTemp.Rows.Count - 1
                sPromoWherePriceGroupID &= dtTemp.Rows(iStart)("PriceGroupID") & ", "
            Next
            If sPromoWherePriceGroupID <> "" Then
                'get all needed group promo
                sSQL = "Select SubPriceGroupID From PromotionLevels Where PriceGroupID IN (" & Mid(sPromoWherePriceGroupID, 1, Len(sPromoWherePriceGroupID) - 2) & ") "
                dtPriceGroup = dbUtil.List(sSQL, objCnn)
                For iStart = 0 To dtPriceGroup.Rows.Count - 1
                    sPromoWherePriceGroupID &= dtPriceGroup.Rows(iStart)("SubPriceGroupID") & ", "
                Next
            End If
            If sPromoWherePriceGroupID = "" Then sPromoWherePriceGroupID = "(-1)" Else sPromoWherePriceGroupID = "(" & Mid(sPromoWherePriceGroupID, 1, Len(sPromoWherePriceGroupID) - 2) & ")"
            '-----------------------------------------------

            '****Modified on 19 Dec 2010
            dtTemp = New DataTable
            dtTemp.Columns.Add("PromotionPriceGroupData", System.Type.GetType("System.String"))
            dtTemp.Columns.Add("ProductData", System.Type.GetType("System.String"))
            dtTemp.Columns.Add("PromotionPriceNotInShop", System.Type.GetType("System.String"))
            dtTemp.TableName = "ExportPromotionDeleteData"
            sSQL = "Select * From ProductInShop "
            dtPriceGroup = dbUtil.List(sSQL, objCnn)
            sIDList = ""
            For iStart = 0 To dtPriceGroup.Rows.Count - 1
                sIDList = sIDList & dtPriceGroup.Rows(iStart)("ProductID") & ", "
            Next
            If sIDList = "" Then sIDList = "(-1)" Else sIDList = "(" & Mid(sIDList, 1, Len(sIDList) - 2) & ")"
            dr = dtTemp.NewRow
            dr.Item("PromotionPriceGroupData") = sPromoWherePriceGroupID
            dr.Item("ProductData") = sIDList
            dr.Item("PromotionPriceNotInShop") = sNotInPriceGroupID
            dtTemp.Rows.Add(dr)
            dtTemp.TableName = "ExportPromotionDeleteData"
            dsPromo.Tables.Add(dtTemp)
            '------------------------------------------------------


            '****Modified on 19 Nov 2009.
            'Remove all promotion products that not assigned for the current shop. 
            'Modify this part of code to check if those promotion products is Deleted=0
            sSQL = "Select pd.* From PromotionDiscount pd, ProductInShop ps Where pd.PriceGroupID IN " _
               & sPromoWherePriceGroupID & " AND pd.ProductID = ps.ProductID AND  ps.Deleted = 0 "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionDiscount"
            dsPromo.Tables.Add(dtTemp)

            sSQL = "Select * From PromotionPriceGroup Where PriceGroupID IN " & sPromoWherePriceGroupID
            dtPriceGroup = dbUtil.List(sSQL, objCnn)
            dtPriceGroup.TableName = "PromotionPriceGroup"
            dsPromo.Tables.Add(dtPriceGroup)

            sSQL = "Select * From PromotionLevels Where PriceGroupID IN " & sPromoWherePriceGroupID
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionLevels"
            dsPromo.Tables.Add(dtTemp)

            sSQL = "Select pbp.* From PromotionBonusProduct pbp, ProductInShop ps Where pbp.PriceGroupID IN " _
             & sPromoWherePriceGroupID & " AND ps.ProductID = pbp.ProductID AND  ps.Deleted = 0 "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionBonusProduct"
            dsPromo.Tables.Add(dtTemp)

            sSQL = "Select pp.* From PromotionProducts pp, ProductInShop ps Where pp.PriceGroupID IN " _
             & sPromoWherePriceGroupID & " AND ps.ProductID = pp.ProductID AND  ps.Deleted = 0 "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionProducts"
            dsPromo.Tables.Add(dtTemp)

            sSQL = "Select * From PromotionShopLink Where PriceGroupID IN " & sPromoWherePriceGroupID & " AND ShopID = " & toShopID
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionShopLink"
            dsPromo.Tables.Add(dtTemp)

            sSQL = "Select * From PromotionLink Where PriceGroupID IN " & sPromoWherePriceGroupID
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionLink"
            dsPromo.Tables.Add(dtTemp)

            '****Modified on 22 May 2008
            'Add code to transfer ReceiptPromotionHeaderFooter table data
            '------------------------------------------------
            If IsTableExist(dtAllTable, "ReceiptPromotionHeaderFooter") Then
                sSQL = "Select * From ReceiptPromotionHeaderFooter Where PriceGroupID IN " & sPromoWherePriceGroupID
                dtTemp = dbUtil.List(sSQL, objCnn)
                dtTemp.TableName = "ReceiptPromotionHeaderFooter"
                dsPromo.Tables.Add(dtTemp)
            End If
            '------------------------------------------------

            '****Modified on 09 Jan 2009
            'Get the data of Promotion Payment lock
            '---------------------------------------------------------
            If IsTableExist(dtAllTable, "PromotionLockPayType") Then
                sSQL = "Select * From PromotionLockPayType Where PriceGroupID IN " & sPromoWherePriceGroupID
                dtTemp = dbUtil.List(sSQL, objCnn)
                dtTemp.TableName = "PromotionLockPayType"
                dsPromo.Tables.Add(dtTemp)
            End If


            '****Modified on 05 Feb 2010
            'Add code to transfer 'Package Promotion' Setting table data
            '------------------------------------------------
            Dim PromotionPackageIDList As String = ""
            If IsTableExist(dtAllTable, "MemberPromotionPackageSetting") Then
                sSQL = "Select * From MemberPromotionPackageSetting Where " & sDateWhere & " Order BY PromotionPackageID "
                dtTemp = dbUtil.List(sSQL, objCnn)
                dtTemp.TableName = "MemberPromotionPackageSetting"
                dsPromo.Tables.Add(dtTemp)

                PromotionPackageIDList = ""
                For iStart = 0 To dtTemp.Rows.Count - 1
                    PromotionPackageIDList &= dtTemp.Rows(iStart)("PromotionPackageID") & ", "
                Next
                If PromotionPackageIDList <> "" Then
                    PromotionPackageIDList = Mid(PromotionPackageIDList, 1, Len(PromotionPackageIDList) - 2)
                    sSQL = "Select * From MemberPromotionPackageMemberGroupSetting Where PromotionPackageID IN (" & PromotionPackageIDList & ") Order By PromotionPackageID, MemberGroupID "
                    dtTemp = dbUtil.List(sSQL, objCnn)
                    dtTemp.TableName = "MemberPromotionPackageMemberGroupSetting"
                    dsPromo.Tables.Add(dtTemp)

                    sSQL = "Select * From MemberPromotionPackageComponentSetting Where PromotionPackageID IN (" & PromotionPackageIDList & ") Order By PromotionPackageID, VoucherTypeID "
                    dtTemp = dbUtil.List(sSQL, objCnn)
                    dtTemp.TableName = "MemberPromotionPackageComponentSetting"
                    dsPromo.Tables.Add(dtTemp)
                End If
            End If


            '****Modified on 19 Jul 2008
            'Add code to transfer VoucherDetail and VoucherRange table data
            '******
            'Merchandise coupon is updated on shop only.
            '------------------------------------------------
            sIDList = ""
            sMemberGroupIDList = ""
            sStaffRoleIDList = ""
            Dim sCouponVoucherTypeID As String = ""
            For iStart = 0 To dtPriceGroup.Rows.Count - 1
                'Modified on 13 Apr 2012
                '----------------------
                Select Case dtPriceGroup.Rows(iStart)("TypeID")
                    Case 1
                        'Select promo that alow member to buy a coupon
                        sMemberGroupIDList &= dtPriceGroup.Rows(iStart)("PriceGroupID") & ", "
                    Case 3
                        'Select promo that bonus a coupon
                        sStaffRoleIDList &= dtPriceGroup.Rows(iStart)("PriceGroupID") & ", "
                    Case 4, 5
                        'Select promo that is Package Promotion or Discount Receipt Promotion and bonu a coupon
                        sIDList &= dtPriceGroup.Rows(iStart)("PriceGroupID") & ", "
                End Select
                '----------------------
                If dtPriceGroup.Rows(iStart)("NextReceiptCouponVoucherTypeID") <> 0 Then
                    sCouponVoucherTypeID &= dtPriceGroup.Rows(iStart)("NextReceiptCouponVoucherTypeID") & ", "
                End If
            Next

            If sIDList <> "" Then
                sIDList = "(" & Mid(sIDList, 1, Len(sIDList) - 2) & ")"
            Else
                sIDList = "(-1)"
            End If
            'Create a temp table to store the VoucherTypeID
            sSQL = "Drop Table If Exists ExportVoucherDetail;"
            dbUtil.sqlExecute(sSQL, objCnn)
            sSQL = "Create Table If Not Exists ExportVoucherDetail (VoucherTypeID int Not Null); "
            dbUtil.sqlExecute(sSQL, objCnn)
            sSQL = "Insert INTO ExportVoucherDetail Select Distinct VoucherTypeID From VoucherDetail vd, RedeemPointSetting r, RedeemPointShopLink rs Where " _
             & "((vd.ExpireDate >= " & FormatDateForMySQL(Now) & ") OR (vd.ExpireDate IS NULL)) AND " _
             & " vd.Deleted = 0 AND vd.Activated = 1 AND r.RedeemID = rs.RedeemID AND rs.ShopID = " & toShopID & " AND " _
             & " vd.VoucherTypeID = r.CouponVoucherTypeID AND r.Deleted = 0 AND r.Activated = 1 "

            sSQL &= " UNION  Select Distinct VoucherTypeID From VoucherDetail vd, PromotionLink pl Where " _
             & "((vd.ExpireDate >= " & FormatDateForMySQL(Now) & ") OR (vd.ExpireDate IS NULL)) AND " _
             & " vd.Deleted = 0 AND  vd.Activated = 1 AND vd.VoucherTypeID = pl.LinkID AND pl.PriceGroupID IN " & sIDList

            'The next-receipt coupons are voucher types themselves
            sSQL &= " UNION  Select Distinct VoucherTypeID From VoucherDetail vd Where " _
             & "((vd.ExpireDate >= " & FormatDateForMySQL(Now) & ") OR (vd.ExpireDate IS NULL)) AND " _
             & " vd.Deleted = 0 AND  vd.Activated = 1 AND vd.VoucherTypeID IN (" & sCouponVoucherTypeID & "-1)"

            dbUtil.sqlExecute(sSQL, objCnn)
            sSQL = "Select vd.* From VoucherDetail vd, ExportVoucherDetail exd Where vd.VoucherTypeID = exd.VoucherTypeID "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionVoucherDetail"
            dsPromo.Tables.Add(dtTemp)

            sSQL = "Select vr.* From VoucherRange vr, ExportVoucherDetail exd Where vr.VoucherTypeID = exd.VoucherTypeID "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionVoucherRange"
            dsPromo.Tables.Add(dtTemp)

            sSQL = "Select v.* From Vouchers v, ExportVoucherDetail exd Where v.VoucherTypeID = exd.VoucherTypeID Order by VoucherTypeID, VoucherID, ComputerID "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionVouchers"
            dsPromo.Tables.Add(dtTemp)

            sSQL = "Drop Table If Exists ExportVoucherDetail;"
            dbUtil.sqlExecute(sSQL, objCnn)
            '------------------------------------------------

            '****Modified on 29 Jul 2008
            'Add code to transfer member group data of the current master shop ID
            '********************************************
            If sMemberGroupIDList <> "" Then
                'MemberGroupID list for Member Groups of master shop ID of shops that need to get Promotions data
                sMemberGroupIDList = "(" & Mid(sMemberGroupIDList, 1, Len(sMemberGroupIDList) - 2) & ")"
            Else
                sMemberGroupIDList = "(-1)"
            End If

            '20131011
            'PackagePromotion kiem tra the thanh vien thuoc nhom nao moi bonus qua ve sau 'PricegroupPromotion'
            'Create code to transfer membergroup/ staffroleID 1 to 1 to branchs
            Dim syncGroup As String
            Try
                sSQL = "Select SynchronizeMemberGroup From ProductLevel Where ProductLevelID = " & toShopID
                dtTemp = dbUtil.List(sSQL, objCnn)
                If Not IsDBNull(dtTemp.Rows(0)("SynchronizeMemberGroup")) Then
                    syncGroup = dtTemp.Rows(0)("SynchronizeMemberGroup")
                Else
                    syncGroup = ""
                End If
            Catch ex As Exception
                syncGroup = ""
            End Try

            sSQL = "Select * From MemberGroup Where MemberGroupID IN " & sMemberGroupIDList & " AND Deleted = 0 "
            If syncGroup <> "" Then
                sSQL &= " AND MemberGroupID IN (" & syncGroup & ") "
            End If
            sSQL &= "Order by MemberGroupID "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionMemberGroup"
            dsPromo.Tables.Add(dtTemp)


            'Create code to transfer a new field for Members table that help synchronize members data
            '---------------------------------------------------------
            sSQL = "Select * From Members Where MemberGroupID IN " & sMemberGroupIDList & " AND Deleted = 0 "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionMembers"
            dsPromo.Tables.Add(dtTemp)
            '---------------------------------------------------------
            ' END of modification on 29 Jul 2008

            '****Create code to transfer StaffRole and Staffs data
            'Modified on 31 Jan 2012
            If sStaffRoleIDList <> "" Then
                'StaffRoleID list of shops that need to get Promotions data
                sStaffRoleIDList = "(" & Mid(sStaffRoleIDList, 1, Len(sStaffRoleIDList) - 2) & ")"
            Else
                sStaffRoleIDList = "(-1)"
            End If

            Dim syncRole As String
            Try
                sSQL = "Select SynchronizeStaffRole From ProductLevel Where ProductLevelID = " & toShopID
                dtTemp = dbUtil.List(sSQL, objCnn)
                If Not IsDBNull(dtTemp.Rows(0)("SynchronizeStaffRole")) Then
                    syncRole = dtTemp.Rows(0)("SynchronizeStaffRole")
                Else
                    syncRole = ""
                End If
            Catch ex As Exception
                syncRole = ""
            End Try

            sSQL = "Select * From StaffRole Where StaffRoleID IN " & sStaffRoleIDList & " AND Deleted = 0 "
            If syncRole <> "" Then
                sSQL &= " AND StaffRoleID IN (" & syncRole & ") "
            End If
            sSQL &= "Order by StaffRoleID "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionStaffRole"
            dsPromo.Tables.Add(dtTemp)

            sSQL = "Select *, " _
             & " CAST(Decode(StaffPasswordPocket, '" & GlobalVariable.strMySQLEncodePassword & "') AS char(100)) as DecodePasswordPocket" _
             & " From Staffs Where StaffRoleID IN " & sStaffRoleIDList & " AND Deleted = 0 "

            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionStaffs"
            dsPromo.Tables.Add(dtTemp)


            'END of modification part on 31 Jan 2012

            ''****Modified on 01 Sep 2010
            'Modified to change the way to get promotion products for promotion by the current master shop ID of the shop that will be transfered to 
            'Drop all temporary tables
            DropTempTableForAllProductInMasterShop(dbUtil, objCnn)
            'Remove all temporary table
            sSQL = "Drop Table If Exists PromotionProductInShop; "
            dbUtil.sqlExecute(sSQL, objCnn)
            '-------------------------------------------------------------
        Else
            DropTempTableForAllProductInMasterShop(dbUtil, objCnn)
            '****Modified on 30 Nov 2012           
            sSQL = "Select * From PromotionPriceGroup Where PriceGroupID IN " & sPromoWherePriceGroupID & " "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionPriceGroup"
            dsPromo.Tables.Add(dtTemp)
            '****Export the promotion product data to update from server to branch. All columns is needed to modify here.
            'and remove the columns is not assignable
            sSQL = "Select PriceGroupID, ProductID, SaleMode, 0.00 as DiscountAmount, 0.00 as DiscountPercent, 0 as AmountOrPercent " _
                 & "From PromotionDiscount Where PriceGroupID IN " & sPromoWherePriceGroupID _
                 & "  UNION Select PriceGroupID, ProductID, SaleMode, DiscountAmount, DiscountPercent, AmountOrPercent " _
                 & "From PromotionProducts Where PriceGroupID IN " & sPromoWherePriceGroupID _
                 & " Order By PriceGroupID "

            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "PromotionProductDiscount"
            dsPromo.Tables.Add(dtTemp)


            'Merchandise-Coupon info
            sSQL = "Select pl.PriceGroupID, vd.* From PromotionLink pl, VoucherDetail vd " _
                 & "Where pl.PriceGroupID IN " & sPromoWherePriceGroupID _
                 & " AND pl.LinkID = vd.VoucherTypeID Order By pl.PriceGroupID "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "VoucherDetail"
            dsPromo.Tables.Add(dtTemp)


            'Members info
            sSQL = "Select * From DiscountButton Where Type IN (5,6) "
            dtTemp = dbUtil.List(sSQL, objCnn)
            dtTemp.TableName = "DiscountButton"
            dsPromo.Tables.Add(dtTemp)

        End If
        '****End of Modification on 30 Nov 2012           


        Return dsPromo

    End Function

    Public Shared Function ExportMemberSaleHistorySet(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                               ByVal objCnn As MySqlConnection, _
                                               ByVal dsMember As DataSet, _
                                               ByVal fromShopID As Integer, _
                                               ByVal toShopID As Integer, _
                                               ByVal exportFromDate As String, _
                                               ByVal exportToDate As String, _
                                               ByVal exportToBranch As Boolean, _
                                               ByVal manageDataType As ManageDataTypeMode) As DataSet
        '---------------------------------------------------------
        '---------------------------------------------------------
        'Modified on: 14 Jan 2010
        'Export Member Sale History Set
        '
        '   dbUtil: CDBUtil class object
        '   objCnn: MySqlConnection object        
        '   dsMember: DataSet of member
        '-------------------------------------------------------
        Dim dtMember As New DataTable
        Dim sSQL As String
        Dim syncGroup As String

        If exportToBranch Then
            'Create code to transfer membergroup/ staffroleID 1 to 1 to branchs
            Try
                sSQL = "Select SynchronizeMemberGroup From ProductLevel Where ProductLevelID = " & toShopID
                dtMember = dbUtil.List(sSQL, objCnn)
                If Not IsDBNull(dtMember.Rows(0)("SynchronizeMemberGroup")) Then
                    syncGroup = dtMember.Rows(0)("SynchronizeMemberGroup")
                Else
                    syncGroup = ""
                End If
            Catch ex As Exception
                syncGroup = ""
            End Try
        Else
            syncGroup = ""
        End If

        'A6: Export MemberSaleHistory table data
        sSQL = "Select ms.* From MemberSaleHistory ms, Members m Where ms.MemberID = m.MemberID "
        If syncGroup <> "" Then
            sSQL &= " AND m.MemberGroupID IN (" & syncGroup & ") "
        End If
        dtMember = dbUtil.List(sSQL, objCnn)
        dtMember.TableName = "MemberSaleHistory"
        dsMember.Tables.Add(dtMember)

        'A7: Export Member's Top Sale Product Table
        sSQL = "Select mt.* From MemberTopSaleProduct mt, Members m Where mt.MemberID = m.MemberID "
        If syncGroup <> "" Then
            sSQL &= " AND m.MemberGroupID IN (" & syncGroup & ") "
        End If
        dtMember = dbUtil.List(sSQL, objCnn)
        dtMember.TableName = "MemberTopSaleProduct"
        dsMember.Tables.Add(dtMember)

        Return dsMember
    End Function

End Class
