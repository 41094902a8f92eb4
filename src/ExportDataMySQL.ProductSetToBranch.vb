Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class ExportDataMySQL
    ''' <summary>
    ''' Fills the caller's DataSet with one branch's product master data and the setup tables around
    ''' it, and returns that same DataSet. Each query result from dbUtil.List is added under a fixed
    ''' table name. The selection cascades: the master shop's product groups give a group ID list,
    ''' that list selects departments, the department IDs select products, and the product ID list
    ''' then selects overwrites, prices, components, menu items and per-product settings.
    ''' manageDataType switches between a branch export (account, inventory, package, barcode and
    ''' menu tables) and a web-service shape (joined placeholder columns, comment groups, sale
    ''' modes, mapping table). Optional tables are read only when IsTableExist finds them in
    ''' dtAllTable. dsProduct must not already hold any of these table names, because
    ''' DataSet.Tables.Add throws on a duplicate name.
    ''' </summary>
    Public Shared Function ExportProductSetToBranch(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsProduct As DataSet, ByVal shopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal strGroupOfSelectedProductID As String, ByVal dtAllTable As DataTable, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim i, j As Integer
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        Dim strSQL As String
        Dim strProductID, strProductGroupID, strProductDeptID, strWhereStatement As String
        Dim lastestTransferDataDate As Date
        Dim hasChecker As Boolean
        Dim shopID_Master As Integer
        Dim isManageDataByWebService As Boolean
        Dim isExportUsingProductPriceGroup As Boolean

        If manageDataType = ManageDataTypeMode.FromWebService Then
            isManageDataByWebService = True
        Else
            isManageDataByWebService = False
        End If
        ' The result picks one of the two price exports further down; both add their rows under
        ' the table name "ProductPrice".
        isExportUsingProductPriceGroup = IsExportProductPriceUsingProductPriceGroup(dbUtil, objCnn)
        ' With no dates given, the export is incremental and takes rows updated on or after the
        ' last recorded transfer date. Given date strings are pasted into the SQL unquoted, so the
        ' caller must pass them already formatted as MySQL date expressions. The filter names
        ' p.UpdateDate, so every query that appends it must alias its table as p.
        If exportFromDate = "" And exportToDate = "" Then
            lastestTransferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, 1, shopID, 1, manageDataType)
            strWhereStatement = " AND p.UpdateDate >= " & FormatDateTimeForMySQL(lastestTransferDataDate) & " "
        Else
            strWhereStatement = ""
            If exportFromDate <> "" Then
                strWhereStatement = " AND (p.UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                strWhereStatement = strWhereStatement & " AND (p.UpdateDate <= " & exportToDate & ") "
            End If
            If strWhereStatement = "" Then strWhereStatement = " AND (p.UpdateDate Is NOT NULL)) "
        End If

        ' AccountData is exported whole, and only for the branch export.
        If Not isManageDataByWebService Then
            'Export Data to Branch
            strSQL = "Select * From AccountData "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "AccountData"
            dsProduct.Tables.Add(dt)
        End If

        ' The company profile row is matched by using shopID as the CompanyID.
        strSQL = "Select * From CompanyProfile Where CompanyID = " & shopID
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "CompanyProfile"
        dsProduct.Tables.Add(dt)

        ' Reads both the branch's own level row and level 1. The loop sets hasChecker only from
        ' the branch's row, and only when HasCheckerSystem is 3. hasChecker later decides whether
        ' the KDS tables are exported.
        strSQL = "Select * From ProductLevel Where (ProductLevelID = " & shopID & " OR ProductLevelID = 1) Order by ProductLevelID "
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "ProductLevel"
        dsProduct.Tables.Add(dt)
        hasChecker = False
        For i = 0 To dt.Rows.Count - 1
            If shopID = dt.Rows(i)("ProductLevelID") Then
                If dt.Rows(i)("HasCheckerSystem") = 3 Then hasChecker = True
            End If
        Next i

        ' The master shop ID is worked out from the level rows just read. Groups, menus and
        ' comment groups are then read from the master's level, not from the branch's.
        shopID_Master = GetMasterShopID(dbUtil, objCnn, dt, shopID)

        If Not isManageDataByWebService Then
            ' ShopExtData takes both the branch's rows and shop 1's rows, ordered so shop 1 comes
            ' first.
            If IsTableExist(dtAllTable, "ShopExtData") Then
                strSQL = "Select * From ShopExtData Where (ShopID = " & shopID & " OR ShopID = 1) Order by ShopID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "ShopExtData"
                dsProduct.Tables.Add(dt)
            End If

            strSQL = "Select * From SaleModeProductLevelProperty Where ProductLevelID = " & shopID
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "SaleModeProductLevelProperty"
            dsProduct.Tables.Add(dt)

            strSQL = "Select * From InventoryView Where ViewFromProductLevelID = " & shopID
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "InventoryView"
            dsProduct.Tables.Add(dt)
        End If

        If IsTableExist(dtAllTable, "ProductLevelLinkProductGroup") Then
            strSQL = "Select * From ProductLevelLinkProductGroup Where ProductLevelID = " & shopID
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "ProductLevelLinkProductGroup"
            dsProduct.Tables.Add(dt)
        End If

        ' Groups flagged AddingFromBranch are excluded, so only master-defined groups go out.
        strSQL = "Select * From ProductGroup Where ProductLevelID = " & shopID_Master & " AND AddingFromBranch = 0 " & _
                 "Order by ProductGroupID "
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "ProductGroup"
        dsProduct.Tables.Add(dt)

        ' Each exported group row is relabelled with the branch's shopID, in the returned table
        ' only. The IDs are joined into an IN list. For example, IDs 3 and 7 build "3, 7, ", and
        ' Mid drops the trailing two characters to give "(3, 7) ".
        strProductGroupID = ""
        For i = 0 To dt.Rows.Count - 1
            dt.Rows(i)("ProductLevelID") = shopID
            strProductGroupID = strProductGroupID & dt.Rows(i)("ProductGroupID") & ", "
        Next
        If strProductGroupID <> "" Then strProductGroupID = "(" & Mid(strProductGroupID, 1, Len(strProductGroupID) - 2) & ") "
        ' An empty IN list would be invalid SQL, so a -1 filter is used instead and the table is
        ' still added with its columns.
        If strProductGroupID = "" Then
            strSQL = "Select * From ProductGroupOverWrite Where ProductGroupID = -1 "
        Else
            strSQL = "Select * From ProductGroupOverWrite Where ProductGroupID IN " & strProductGroupID & _
                     " AND ProductLevelID = " & shopID & " Order by ProductGroupID "
        End If
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "ProductGroupOverWrite"
        dsProduct.Tables.Add(dt)

        ' Stock-to-inventory settings are matched through the group code. When no groups were
        ' found, this table is not added at all.
        If IsTableExist(dtAllTable, "ProductStockToInvSetting") Then
            If strProductGroupID <> "" Then
                strSQL = "Select Distinct ps.* From ProductStockToInvSetting ps, ProductGroup pg Where pg.ProductGroupID IN " & _
                         strProductGroupID & " AND ps.ForGroupCode = pg.ProductGroupCode  Order By ps.SettingID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "ProductStockToInvSetting"
                dsProduct.Tables.Add(dt)
            End If
        End If

        If strProductGroupID = "" Then
            strSQL = "Select * From ProductDept Where ProductDeptID = -1 "
        Else
            ' Departments come only from the exported groups, again excluding rows added at
            ' branches.
            strSQL = "Select * From ProductDept Where ProductGroupID IN " & strProductGroupID & " AND AddingFromBranch = 0 Order by ProductDeptID "
        End If
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "ProductDept"
        dsProduct.Tables.Add(dt)

        ' The department ID list is built the same way as the group list and drives the product
        ' query.
        strProductDeptID = ""
        For i = 0 To dt.Rows.Count - 1
            strProductDeptID = strProductDeptID & dt.Rows(i)("ProductDeptID") & ", "
        Next
        ' Trims the trailing separator and wraps the list in parentheses, as for the group list.
        If strProductDeptID <> "" Then strProductDeptID = "(" & Mid(strProductDeptID, 1, Len(strProductDeptID) - 2) & ") "
        If strProductDeptID = "" Then
            strSQL = "Select * From ProductDeptOverWrite Where ProductDeptID = -1 "
        Else
            strSQL = "Select * From ProductDeptOverWrite Where ProductDeptID IN " & strProductDeptID & _
                     " AND ProductLevelID = " & shopID & " AND AddingFromBranch = 0 Order by ProductLevelID, ProductDeptID "
        End If
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "ProductDeptOverWrite"
        dsProduct.Tables.Add(dt)

        ' With no explicit product selection, products come from the exported departments and are
        ' limited by the date window. The web-service query also joins the department's
        ' ProductGroupID and the menu image link, and returns VAT and price columns fixed at 0.00.
        If strGroupOfSelectedProductID = "" Then
            If strProductDeptID = "" Then
                strSQL = "Select * From Products Where ProductID = -1 "
            Else
                If Not isManageDataByWebService Then
                    strSQL = "Select p.* From Products p " & _
                                "Where ProductDeptID IN " & strProductDeptID & strWhereStatement & _
                                " AND AddingFromBranch = 0 Order by ProductID "
                Else
                    strSQL = "Select p.*, pd.ProductGroupID, 0.00 as VATRate, 0.00 as ProductPricePerUnit, 0.00 as ProductPricePerUnit1, 0.00 as ProductPricePerUnit2, " & _
                             " 0.00 as ProductPricePerUnit3, 0.00 as ProductPricePerUnit4, 0.00 as ProductPricePerUnit5, m.MenuImageLink " & _
                             "From Products p INNER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " & _
                                " LEFT OUTER JOIN MenuItem m ON m.ProductID = p.ProductID " & _
                            "Where p.ProductDeptID IN " & strProductDeptID & strWhereStatement & _
                            " AND p.AddingFromBranch = 0 AND p.ProductDeptID = pd.ProductDeptID " & _
                            "Order by p.ProductID "
                End If
            End If
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "Products"
            dsProduct.Tables.Add(dt)

            ' The product ID list falls back to "(-1)" when no product was found, so every later
            ' IN clause stays valid.
            strProductID = ""
            For i = 0 To dt.Rows.Count - 1
                strProductID = strProductID & dt.Rows(i)("ProductID") & ", "
            Next
            If strProductID = "" Or strProductID = ", " Then
                strProductID = "(-1)"
            Else
                strProductID = "(" & Mid(strProductID, 1, Len(strProductID) - 2) & ")"
            End If
        Else
            ' An explicit selection is used verbatim as a comma-separated ID list and ignores the
            ' date window. This path writes to the database: it stamps the current time on those
            ' products and on the branch's shop overwrites before reading them back, so the
            ' exported rows carry the new UpdateDate.
            strProductID = "(" & strGroupOfSelectedProductID & ") "
            'Update Product Update Date
            strSQL = " Update Products Set UpdateDate = " & FormatDateTimeForMySQL(Now) & " Where ProductID IN " & strProductID & " "
            dbUtil.sqlExecute(strSQL, objCnn)
            strSQL = " Update ProductShopOverWrite Set UpdateDate = " & FormatDateTimeForMySQL(Now) & " Where ProductID IN " & strProductID & _
                     " AND ProductLevelID = " & shopID
            dbUtil.sqlExecute(strSQL, objCnn)

            strSQL = "Select * From Products Where ProductID IN " & strProductID & "Order by ProductID "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "Products"
            dsProduct.Tables.Add(dt)
        End If

        ' Shop-level product overwrites are read for this branch only, excluding rows added at
        ' branches.
        If strProductID = "" Then
            strSQL = "Select * From ProductShopOverWrite Where ProductID = -1 "
        Else
            strSQL = "Select * From ProductShopOverWrite Where ProductID IN " & strProductID & _
                     " AND ProductLevelID = " & shopID & " AND AddingFromBranch = 0 Order by ProductLevelID, ProductID "
        End If
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "ProductShopOverWrite"
        dsProduct.Tables.Add(dt)

        ' Sale-mode rows are exported for every sale mode of the listed products.
        strSQL = "Select * From SaleModeProduct Where ProductID IN " & strProductID
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "SaleModeProduct"
        dsProduct.Tables.Add(dt)

        ' Without price groups, the base prices and this branch's price overwrites are exported.
        ' Otherwise, price-group data is read from every undeleted group and date assigned to this
        ' shop, with FromDate and ToDate appended. A product in several groups or date ranges
        ' therefore yields several rows.
        If Not isExportUsingProductPriceGroup Then
            strSQL = "Select * From ProductPrice Where ProductID IN " & strProductID
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "ProductPrice"
            dsProduct.Tables.Add(dt)

            strSQL = "Select * From ProductPriceOverWrite Where ProductID IN " & strProductID & _
                     " AND ProductLevelID = " & shopID & " Order By ProductLevelID, ProductPriceID "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "ProductPriceOverWrite"
            dsProduct.Tables.Add(dt)
        Else
            strSQL = "Select p.*, pd.FromDate, pd.ToDate From ProductPriceGroup ppg, ProductPriceGroupShop pg, ProductPriceGroupDate pd, ProductPriceGroupData p Where ppg.Deleted = 0 AND " & _
                     "ppg.PriceGroupID = pg.PriceGroupID AND  pg.ShopID = " & shopID & _
                     " AND pg.PriceGroupID = pd.PriceGroupID AND pd.Deleted = 0 AND  p.ProductID IN " & strProductID & _
                     " AND p.PriceGroupID = pd.PriceGroupID AND p.PriceGroupDateID = pd.PriceGroupDateID  Order By p.ProductID "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "ProductPrice"
            dsProduct.Tables.Add(dt)
        End If

        ' Unlike most tables here, the two package tables are added only when they return rows, so
        ' the receiver must cope with them being absent. Package components are matched through
        ' the ProductCode of undeleted products.
        If Not isManageDataByWebService Then
            If strProductID <> "" Then
                strSQL = "Select Distinct ps.* From PackageSessionComponent ps, Products p Where p.ProductID IN " & strProductID & " AND ps.PackageProductCode = p.ProductCode AND " & _
                         " p.Deleted = 0 "
            Else
                strSQL = "Select * From PackageSessionComponent Where PackageProductCode = '' "
            End If
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "PackageSessionComponent"
            If dt.Rows.Count <> 0 Then
                dsProduct.Tables.Add(dt)
            End If

            If strProductID <> "" Then
                strSQL = "Select * From PackageSessionProductDetail Where PackageProductID IN " & strProductID
            Else
                strSQL = "Select * From PackageSessionProductDetail Where PackageProductID = -1 "
            End If
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "PackageSessionProductDetail"
            If dt.Rows.Count <> 0 Then
                dsProduct.Tables.Add(dt)
            End If
        End If

        ' In web-service mode, component groups are limited to products whose ProductSet type has
        ' ComponentLevel 2.
        If strProductID <> "" Then
            If Not isManageDataByWebService Then
                strSQL = "Select * From PComponentGroup Where ProductID IN " & strProductID & " Order By ProductID, PGroupID "
            Else
                strSQL = "Select pc.* From PComponentGroup pc, Products p, ProductType pt Where pc.ProductID IN " & _
                         strProductID & " AND pc.ProductID = p.ProductID AND p.ProductSet = pt.ProductTypeID AND " & _
                         " pt.ComponentLevel = 2 Order By pc.ProductID, pc.PGroupID "
            End If
        Else
            strSQL = "Select * From PComponentGroup Where ProductID = -1 "
        End If
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "PComponentGroup"
        dsProduct.Tables.Add(dt)


        If strProductID <> "" Then
            ' Component group overwrites are read for this branch, ordered by level, sale mode,
            ' product and group.
            strSQL = "Select * From PComponentGroupOverWrite Where ProductID IN " & strProductID & " AND ProductLevelID = " & _
                     shopID & " Order By ProductLevelID, SaleMode, ProductID, PGroupID "
        Else
            strSQL = "Select * From PComponentGroupOverWrite Where ProductID = -1 "
        End If
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "PComponentGroupOverWrite"
        dsProduct.Tables.Add(dt)

        If strProductID = "" Then
            strSQL = "Select * From ProductComponent Where ProductID = -1 "
        Else
            If Not isManageDataByWebService Then
                strSQL = "Select * From ProductComponent Where ProductID IN " & strProductID & " Order By PGroupID, ProductID "
            Else
                ' Applies the same ComponentLevel 2 filter, and joins each component to its group
                ' on PGroupID, ProductID and SaleMode.
                strSQL = "Select pc.* From ProductComponent pc, PComponentGroup pcg, Products p, ProductType pt Where pcg.ProductID IN " & strProductID & _
                            " AND pcg.ProductID = p.ProductID AND p.ProductSet = pt.ProductTypeID AND " & _
                            " pt.ComponentLevel = 2 AND pcg.PGroupID = pc.PGroupID AND pcg.ProductID = pc.ProductID AND pcg.SaleMode = pc.SaleMode Order By pc.PGroupID, pc.ProductID "
            End If
        End If
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "ProductComponent"
        dsProduct.Tables.Add(dt)

        If strProductID = "" Then
            strSQL = "Select * From ProductComponentOverWrite Where ProductID = -1 "
        Else
            ' Component overwrites are read for this branch only, in the same order as the group
            ' overwrites.
            strSQL = "Select * From ProductComponentOverWrite Where ProductID IN " & strProductID & " AND ProductLevelID = " & _
                        shopID & " Order By ProductLevelID, SaleMode, ProductID, PGroupID "
        End If
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "ProductComponentOverWrite"
        dsProduct.Tables.Add(dt)

        ' BarCodeDetail rows are added under the name "BarCodeDetailFromProduct", not under their
        ' source table name, so the receiver must look for that name.
        If Not isManageDataByWebService Then
            If IsTableExist(dtAllTable, "BarCodeDetail") Then
                strSQL = "Select * From BarCodeDetail Where ProductID IN " & strProductID & " Order by ProductID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "BarCodeDetailFromProduct"
                dsProduct.Tables.Add(dt)
            End If

            ' The buffet, prepaid, e-voucher and not-order-together settings are keyed by the same
            ' product ID list. Each is exported only if its table exists in dtAllTable.
            If IsTableExist(dtAllTable, "ProductBuffetSetting") Then
                strSQL = "Select * From ProductBuffetSetting Where ProductBuffetID IN " & strProductID & " Order by ProductBuffetID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "ProductBuffetSetting"
                dsProduct.Tables.Add(dt)
            End If

            If IsTableExist(dtAllTable, "ProductPrepaidSetting") Then
                strSQL = "Select * From ProductPrepaidSetting Where ProductPrepaidID IN " & strProductID & " Order by ProductPrepaidID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "ProductPrepaidSetting"
                dsProduct.Tables.Add(dt)
            End If

            If IsTableExist(dtAllTable, "ProductEVoucherSetting") Then
                strSQL = "Select * From ProductEVoucherSetting Where ProductID IN " & strProductID & " Order by ProductID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "ProductEVoucherSetting"
                dsProduct.Tables.Add(dt)
            End If

            If IsTableExist(dtAllTable, "ProductNotOrderTogether") Then
                strSQL = "Select p.* From ProductNotOrderTogether p Where ProductID IN " & strProductID & " Order by ProductID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "ProductNotOrderTogether"
                dsProduct.Tables.Add(dt)
            End If

            ' Under additional feature 23, every cash-out department is exported. Their IDs select
            ' cash-out products, which the same date window limits through the p alias.
            If HasAdditionalFeature(dbUtil, objCnn, shopID, 23) Then
                strSQL = "Select * From CashOutProductDept Order by ProductDeptID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "CashOutProductDept"
                dsProduct.Tables.Add(dt)

                Dim strCOProductDeptID As String
                strCOProductDeptID = ""
                For i = 0 To dt.Rows.Count - 1
                    strCOProductDeptID = strCOProductDeptID & dt.Rows(i)("ProductDeptID") & ", "
                Next
                ' An empty list, or one left as a bare separator, becomes "(-1)" so the IN clause
                ' stays valid.
                If strCOProductDeptID = "" Or strCOProductDeptID = ", " Then
                    strCOProductDeptID = "(-1)"
                Else
                    strCOProductDeptID = "(" & Mid(strCOProductDeptID, 1, Len(strCOProductDeptID) - 2) & ")"
                End If
                strSQL = "Select p.* From CashOutProducts p Where ProductDeptID IN " & strCOProductDeptID & strWhereStatement & "Order by ProductID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "CashOutProducts"
                dsProduct.Tables.Add(dt)
            End If

            ' Expenses follow the cash-out pattern: all expense departments, then the expenses in
            ' them within the date window. This needs feature 118 and the ExpenseDept table.
            If HasAdditionalFeature(dbUtil, objCnn, shopID, 118) Then
                If IsTableExist(dtAllTable, "ExpenseDept") Then
                    strSQL = "Select * From ExpenseDept Order by ExpenseDeptID "
                    dt = dbUtil.List(strSQL, objCnn)
                    dt.TableName = "ExpenseDept"
                    dsProduct.Tables.Add(dt)

                    Dim strExpenseDeptID As String
                    strExpenseDeptID = ""
                    For i = 0 To dt.Rows.Count - 1
                        strExpenseDeptID = strExpenseDeptID & dt.Rows(i)("ExpenseDeptID") & ", "
                    Next
                    ' Same guard as the cash-out list: no departments gives "(-1)".
                    If strExpenseDeptID = "" Or strExpenseDeptID = ", " Then
                        strExpenseDeptID = "(-1)"
                    Else
                        strExpenseDeptID = "(" & Mid(strExpenseDeptID, 1, Len(strExpenseDeptID) - 2) & ")"
                    End If
                    strSQL = "Select p.* From Expenses p Where ExpenseDeptID IN " & strExpenseDeptID & strWhereStatement & "Order by ExpenseID "
                    dt = dbUtil.List(strSQL, objCnn)
                    dt.TableName = "Expenses"
                    dsProduct.Tables.Add(dt)
                End If
            End If

            ' Product groups by computer are limited to computers listed in ComputerAccess for
            ' this branch.
            If IsTableExist(dtAllTable, "ProductGroupByComputer") Then
                strSQL = "Select pg.* From ProductGroupByComputer pg, ComputerAccess ca Where pg.ComputerID = ca.ComputerID AND " & _
                         "ca.ProductLevelID = " & shopID & " Order by pg.ComputerID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "ProductGroupByComputer"
                dsProduct.Tables.Add(dt)
            End If
            ' End-bill product details are exported whole, with no shop or product filter.
            If IsTableExist(dtAllTable, "ProductEndBillDetail") Then
                strSQL = "Select * From ProductEndBillDetail  Order by EndBillProductID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "ProductEndBillDetail"
                dsProduct.Tables.Add(dt)
            End If
        End If

        ' Fixed comment data is exported whole in both modes.
        If IsTableExist(dtAllTable, "ProductFixCommentData") Then
            strSQL = "Select * From ProductFixCommentData "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "ProductFixCommentData"
            dsProduct.Tables.Add(dt)
        End If

        'Export menu to branch
        If Not isManageDataByWebService Then
            ' Menu groups come from the master level and are relabelled to the branch.
            ' strProductGroupID is reused here for menu group IDs, so the earlier product group
            ' list is no longer available after this point.
            If IsTableExist(dtAllTable, "MenuGroup") Then
                If Not isManageDataByWebService Then
                    strSQL = "Select * From MenuGroup Where ProductLevelID = " & shopID_Master & " " & _
                             "Order by MenuGroupID "
                Else
                    strSQL = "Select mg.*, pg.IsComment From MenuGroup mg, ProductGroup pg Where mg.ProductLevelID = " & shopID_Master & _
                             " AND mg.MenuGroupID = pg.ProductGroupID AND pg.Deleted = 0 " & _
                             "Order by mg.MenuGroupOrdering, mg.MenuGroupName_0 "
                End If

                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "MenuGroup"
                dsProduct.Tables.Add(dt)

                strProductGroupID = ""
                For i = 0 To dt.Rows.Count - 1
                    dt.Rows(i)("ProductLevelID") = shopID
                    strProductGroupID = strProductGroupID & dt.Rows(i)("MenuGroupID") & ", "
                Next
                If strProductGroupID <> "" Then strProductGroupID = "(" & Mid(strProductGroupID, 1, Len(strProductGroupID) - 2) & ") "
                If strProductGroupID = "" Then
                    strSQL = "Select * From MenuDept Where MenuGroupID = -1 "
                Else
                    strSQL = "Select * From MenuDept Where MenuGroupID IN " & strProductGroupID & " Order by MenuDeptID "
                End If
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "MenuDept"
                dsProduct.Tables.Add(dt)

                ' Menu departments are relabelled to the branch, like their groups.
                For i = 0 To dt.Rows.Count - 1
                    dt.Rows(i)("ProductLevelID") = shopID
                Next

                ' Menu items follow the exported product list, not the menu groups above, and are
                ' relabelled after reading.
                If strProductID = "" Then
                    strSQL = "Select * From MenuItem Where ProductID = -1 "
                Else
                    If Not isManageDataByWebService Then
                        strSQL = "Select * From MenuItem Where ProductID IN " & strProductID & " Order By MenuItemID "
                    Else
                        strSQL = "Select m.*, 0.00 as ProductPrice From MenuItem m " & _
                                 "Where ProductID IN " & strProductID & " " & _
                                 "Order By MenuItemOrdering, MenuName_0 "
                    End If
                End If
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "MenuItem"
                dsProduct.Tables.Add(dt)

                For i = 0 To dt.Rows.Count - 1
                    dt.Rows(i)("ProductLevelID") = shopID
                Next

                If strProductID = "" Then
                    strSQL = "Select * From MenuComment Where MenuCommentID = -1 "
                Else
                    ' Menu comments are chosen by matching MenuCommentID against the same product
                    ' ID list.
                    strSQL = "Select * From MenuComment Where MenuCommentID IN " & strProductID & " Order By MenuCommentID "
                End If
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "MenuComment"
                dsProduct.Tables.Add(dt)

                For i = 0 To dt.Rows.Count - 1
                    dt.Rows(i)("ProductLevelID") = shopID
                Next
            End If
        Else
            ' In web-service mode, the "MenuComment" table is built from products in master groups
            ' with IsComment = 1, relabelled to the branch. The departments of those groups become
            ' "MenuCommentGroup".
            strSQL = "Select p.*, pg.ProductLevelID From Products p, ProductDept pd, ProductGroup pg Where p.ProductDeptID = pd.ProductDeptID AND " & _
                     "pd.ProductGroupID = pg.ProductGroupID AND  pg.ProductLevelID = " & shopID_Master & _
                     " AND pg.IsComment = 1 Order By pg.ProductGroupOrdering, pd.ProductDeptOrdering, p.ProductOrdering "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "MenuComment"
            dsProduct.Tables.Add(dt)
            For i = 0 To dt.Rows.Count - 1
                dt.Rows(i)("ProductLevelID") = shopID
            Next

            ' Comment groups are ordered by department ordering so the receiver can list them in
            ' display order.
            strSQL = "Select pd.* From ProductGroup pg, ProductDept pd Where pg.ProductLevelID = " & shopID_Master & _
                     " AND pg.IsComment = 1 AND pg.ProductGroupID = pd.ProductGroupID Order By pd.ProductDeptOrdering "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "MenuCommentGroup"
            dsProduct.Tables.Add(dt)
        End If

        If Not isManageDataByWebService Then
            If IsTableExist(dtAllTable, "WelcomeImage") Then
                strSQL = "Select * From WelcomeImage  Order by WelcomeImageID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "WelcomeImage"
                dsProduct.Tables.Add(dt)
            End If

            ' KDS settings are exported only when the branch's level row marked a checker system.
            ' If the branch has no KDS product rows of its own, the master's rows are used and
            ' relabelled, so the branch receives them as its own.
            If IsTableExist(dtAllTable, "KDS_ProductSetting") And hasChecker Then
                strSQL = "Select * From KDS_ProductSetting Where ProductLevelID = " & shopID & " Order by ProductID, ProductLevelID "
                dt = dbUtil.List(strSQL, objCnn)
                If dt.Rows.Count = 0 Then
                    strSQL = "Select * From KDS_ProductSetting Where ProductLevelID = " & shopID_Master & " Order by ProductID, ProductLevelID "
                    dt = dbUtil.List(strSQL, objCnn)

                    For i = 0 To dt.Rows.Count - 1
                        dt.Rows(i)("ProductLevelID") = shopID
                    Next
                End If

                dt.TableName = "KDS_ProductSetting"
                dsProduct.Tables.Add(dt)

                ' Sale-mode KDS settings are read for the branch only, with no fallback to the
                ' master.
                strSQL = "Select * From KDS_SaleModePropertySetting Where ProductLevelID = " & shopID & " Order by SaleMode "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "KDS_SaleModePropertySetting"
                dsProduct.Tables.Add(dt)
            End If
        End If

        ' Other income types are exported whole in both modes.
        If IsTableExist(dtAllTable, "OtherIncomeType") Then
            strSQL = "Select * From OtherIncomeType  Order by IncomeTypeID "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "OtherIncomeType"
            dsProduct.Tables.Add(dt)
        End If
        ' The web-service shape also takes every sale mode. From master groups with IsComment = 2
        ' it takes the departments as "CommentTransDept" and their products as "CommentTransItem",
        ' both in display ordering.
        If isManageDataByWebService Then
            strSQL = "Select * From SaleMode "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "SaleMode"
            dsProduct.Tables.Add(dt)

            strSQL = "Select pd.* From ProductGroup pg, ProductDept pd Where pg.ProductLevelID = " & shopID_Master & _
                     " AND pg.ProductGroupID = pd.ProductGroupID AND pg.IsComment = 2 " & _
                     "Order by pg.ProductGroupOrdering, pd.ProductDeptOrdering "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "CommentTransDept"
            dsProduct.Tables.Add(dt)

            strSQL = "Select p.* From ProductGroup pg, ProductDept pd, Products p Where pg.ProductLevelID = " & shopID_Master & _
                     " AND pg.ProductGroupID = pd.ProductGroupID AND pg.IsComment = 2 AND " & _
                     " p.ProductDeptID = pd.ProductDeptID " & _
                     "Order by pg.ProductGroupOrdering, pd.ProductDeptOrdering, p.ProductOrdering "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "CommentTransItem"
            dsProduct.Tables.Add(dt)

            ' The field-mapping table is exported whole, only in web-service mode and only if it
            ' exists.
            If IsTableExist(dtAllTable, "MPOS_MappingFieldInDataTable") Then
                strSQL = "Select * From MPOS_MappingFieldInDataTable "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "MPOS_MappingFieldInDataTable"
                dsProduct.Tables.Add(dt)
            End If
        End If
        ' The front production settings and amount buttons are read for this branch in both modes.
        If IsTableExist(dtAllTable, "FrontProductionSetting") Then
            strSQL = "Select * From FrontProductionSetting Where ProductLevelID = " & shopID
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "FrontProductionSetting"
            dsProduct.Tables.Add(dt)
        End If
        If IsTableExist(dtAllTable, "FrontProductionProductAmountButton") Then
            strSQL = "Select * From FrontProductionProductAmountButton Where ProductLevelID = " & shopID
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "FrontProductionProductAmountButton"
            dsProduct.Tables.Add(dt)
        End If

        ' The buffet department link settings are exported whole, with no shop filter.
        If IsTableExist(dtAllTable, "BuffetProductDeptForLinkSetting") Then
            strSQL = "Select * From BuffetProductDeptForLinkSetting "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "BuffetProductDeptForLinkSetting"
            dsProduct.Tables.Add(dt)
        End If
        ' Returns the same DataSet instance that was passed in, now holding every table added
        ' above.
        Return dsProduct
    End Function
End Class
