Imports System.Data
Imports MySql.Data.MySqlClient

Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeUtil.ConvertCurrency
Imports POSMySQL.POSControl.CDBMySQLUtil
Imports POSMySQL.POSControl.CDBMySQLUtil.MySQLUtil
Imports POSMySQL.POSControl.CDBUtil
Imports pRoMiSeUtil.clsEncryption
Imports pRoMiSeUtil.clsCodeValue

Partial Public Class ExportDataMySQL
#Region "Common Function"
    ''' <summary>
    ''' Adds the deposit header table and six detail tables to dsSale and returns that same DataSet.
    ''' transactionWhereCondition is pasted verbatim after "AND" in every query, and in the first
    ''' query it is followed directly by "Order by", so it must be a complete condition ending in a
    ''' space. Because the detail queries join two tables, any column it names should be qualified
    ''' with ot or exist only in DepositTransaction.
    ''' </summary>
    Private Shared Function ExportDepositOrderTransactionAndDetailSet(ByVal dbUtil As CDBUtil, _
                                                    ByVal objCnn As MySqlConnection, _
                                                    ByVal dsSale As DataSet, _
                                                    ByVal transactionWhereCondition As String, _
                                                    ByVal fromShopID As Integer, _
                                                    ByVal toShopID As Integer, _
                                                    ByVal dtAllTable As DataTable, _
                                                    ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dtSale As New DataTable()
        Dim strSQL As String

        strSQL = "Select ot.* From DepositTransaction ot Where ShopID = " & fromShopID & " AND " & transactionWhereCondition & _
                "Order by ot.ComputerID, ot.TransactionID "
        dtSale = dbUtil.List(strSQL, objCnn)
        ' The header rows are stored as DepositTransaction_New, not under the source table's name,
        ' so whatever reads the DataSet must look them up by that name. Tables.Add rejects a
        ' second table with the same name, so dsSale must not already hold any of the names added
        ' in this method.
        dtSale.TableName = "DepositTransaction_New"
        dsSale.Tables.Add(dtSale)

        ' Each detail query repeats the header filter and joins on ComputerID and TransactionID,
        ' so detail rows belong exactly to the headers exported above. The remaining detail tables
        ' follow the same pattern.
        strSQL = "Select od.* From DepositTransaction ot, DepositOrderDetail od " & _
                "Where ot.ShopID = " & fromShopID & " AND " & transactionWhereCondition & _
                " AND  ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                "Order by od.ComputerID, od.TransactionID "
        dtSale = dbUtil.List(strSQL, objCnn)
        dtSale.TableName = "DepositOrderDetail"
        dsSale.Tables.Add(dtSale)

        strSQL = "Select od.* From DepositTransaction ot, DepositOrderPromotionDiscountDetail od " & _
                "Where ot.ShopID = " & fromShopID & " AND " & transactionWhereCondition & _
                " AND  ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                "Order by od.ComputerID, od.TransactionID "
        dtSale = dbUtil.List(strSQL, objCnn)
        dtSale.TableName = "DepositOrderPromotionDiscountDetail"
        dsSale.Tables.Add(dtSale)

        strSQL = "Select od.* From DepositTransaction ot, DepositOrderProductLinkDetail od " & _
                "Where ot.ShopID = " & fromShopID & " AND " & transactionWhereCondition & _
                " AND  ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                "Order by od.ComputerID, od.TransactionID "
        dtSale = dbUtil.List(strSQL, objCnn)
        dtSale.TableName = "DepositOrderProductLinkDetail"
        dsSale.Tables.Add(dtSale)

        strSQL = "Select od.* From DepositTransaction ot, DepositOtherIncomeDetail od " & _
                "Where ot.ShopID = " & fromShopID & " AND " & transactionWhereCondition & _
                " AND  ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                "Order by od.ComputerID, od.TransactionID "
        dtSale = dbUtil.List(strSQL, objCnn)
        dtSale.TableName = "DepositOtherIncomeDetail"
        dsSale.Tables.Add(dtSale)

        strSQL = "Select od.* From DepositTransaction ot, DepositPayByVoucher od " & _
                "Where ot.ShopID = " & fromShopID & " AND " & transactionWhereCondition & _
                " AND  ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                "Order by od.ComputerID, od.TransactionID "
        dtSale = dbUtil.List(strSQL, objCnn)
        dtSale.TableName = "DepositPayByVoucher"
        dsSale.Tables.Add(dtSale)


        strSQL = "Select od.* From DepositTransaction ot, DepositOrderCommentDetailLink od " & _
                "Where ot.ShopID = " & fromShopID & " AND " & transactionWhereCondition & _
                " AND  ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                "Order by od.ComputerID, od.TransactionID "
        dtSale = dbUtil.List(strSQL, objCnn)
        dtSale.TableName = "DepositOrderCommentDetailLink"
        dsSale.Tables.Add(dtSale)

        ' The DataSet passed in is returned with seven more tables. Each table is added even when
        ' its query returned no rows.
        Return dsSale
    End Function

    ''' <summary>
    ''' Adds the Counter Service invoice, reward-generation and member-privilege tables for
    ''' fromShopID to dsSale and returns it. One UpdateDate filter is built first and shared by
    ''' every query. Each table group is read only when dtAllTable lists its table, so databases
    ''' without them still export.
    ''' </summary>
    Public Shared Function ExportCAC_TransactionAndCounterSeviceDetail(ByVal dbUtil As CDBUtil, _
                                            ByVal objCnn As MySqlConnection, _
                                            ByVal dsSale As DataSet, _
                                            ByVal exportFromDate As String, _
                                            ByVal exportToDate As String, _
                                            ByVal fromShopID As Integer, _
                                            ByVal toShopID As Integer, _
                                            ByVal dtAllTable As DataTable, _
                                            ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dtSale As New DataTable()
        Dim strSQL As String
        Dim updateDateFrom As String
        Dim lastTransferDataDate As Date

        ' With no dates, the filter starts at the last transfer's date and time. Rows whose
        ' UpdateDate is null are always included, so such a row is sent on every export of this
        ' kind.
        If (exportFromDate = "") And (exportToDate = "") Then
            lastTransferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.OrderTransaction, manageDataType)
            updateDateFrom = "((UpdateDate Is NULL) OR (UpdateDate >= " & FormatDateTimeForMySQL(lastTransferDataDate) & ")) "
        Else
            updateDateFrom = ""
            ' Caller dates go into the SQL as given, so they must already be MySQL date literals.
            ' With from F and to T, the code builds the range (UpdateDate >= F) AND (UpdateDate <=
            ' T), ORs it with UpdateDate Is NULL, and wraps the whole in parentheses so it stays
            ' one term after the preceding AND.
            If (exportFromDate <> "") Then
                updateDateFrom = " (UpdateDate >= " & exportFromDate & ") "
            End If
            If (exportToDate <> "") Then
                If (updateDateFrom <> "") Then
                    updateDateFrom = "(" & updateDateFrom & " AND (UpdateDate <= " & exportToDate & ")) "
                Else
                    updateDateFrom = " (UpdateDate <= " & exportToDate & ") "
                End If
            End If

            If (updateDateFrom <> "") Then
                updateDateFrom = " (" & updateDateFrom & " Or (UpdateDate Is NULL)) "
            Else
                updateDateFrom = " (UpdateDate Is NULL)) "
            End If
        End If

        If IsTableExist(dtAllTable, "CAC_CounterService_InvoiceDetail") Then
            strSQL = "Select c.* From CAC_CounterService_InvoiceDetail c " & _
                    "Where c.ProductLevelID = " & fromShopID & " AND " & updateDateFrom & _
                    "Order by c.ProductLevelID, c.InvoiceID "
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "CAC_CounterService_InvoiceDetail"
            dsSale.Tables.Add(dtSale)

            ' The order-detail query reuses the invoice filter and joins on InvoiceID and
            ' ProductLevelID, so its rows belong to the invoices exported just above.
            strSQL = "Select co.* From CAC_CounterService_InvoiceDetail c, CAC_CounterService_InvoiceOrderDetail co " & _
                    "Where c.ProductLevelID = " & fromShopID & " AND " & updateDateFrom & _
                    " AND c.InvoiceID = co.InvoiceID AND c.ProductLevelID = co.ProductLevelID " & _
                    "Order by co.ProductLevelID, co.InvoiceID "
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "CAC_CounterService_InvoiceOrderDetail"
            dsSale.Tables.Add(dtSale)
        End If

        If IsTableExist(dtAllTable, "CAC_GenerateRewardDataInfo") Then
            strSQL = "Select c.* From CAC_GenerateRewardDataInfo c " & _
                    "Where c.ProductLevelID = " & fromShopID & " AND " & updateDateFrom & _
                    "Order by c.ProductLevelID, c.GenerateID "
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "CAC_GenerateRewardDataInfo"
            dsSale.Tables.Add(dtSale)
        End If

        ' Unlike the other CAC tables, member privileges are filtered by ShopID rather than
        ' ProductLevelID and are sorted by the POS computer and transaction keys.
        If IsTableExist(dtAllTable, "CAC_MemberUsePrivilege") Then
            strSQL = "Select c.* From CAC_MemberUsePrivilege c " & _
                    "Where c.ShopID = " & fromShopID & " AND " & updateDateFrom & _
                    "Order by c.POS_ComputerID, c.POS_TransactionID "
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "CAC_MemberUsePrivilege"
            dsSale.Tables.Add(dtSale)
        End If

        ' dsSale comes back with no added tables when none of the three CAC tables is listed in
        ' dtAllTable, although the last transfer date may still have been read.
        Return dsSale
    End Function

    ''' <summary>
    ''' Adds the e-print receipt tables and the PTT full-tax invoice tables for fromShopID to dsSale
    ''' and returns it. Each of the two groups is read only when its marker table is listed in
    ''' dtAllTable, and each builds its own filter fragments. Every fragment starts with " AND " so
    ''' it can be appended directly after the shop condition. The no-date path compares against the
    ''' last transfer date using date-only formatting, unlike the CAC export, which uses date and
    ''' time.
    ''' </summary>
    Public Shared Function ExportEPrintReceiptSet(ByVal dbUtil As CDBUtil, _
                                               ByVal objCnn As MySqlConnection, _
                                               ByVal dsSale As DataSet, _
                                               ByVal exportFromDate As String, _
                                               ByVal exportToDate As String, _
                                               ByVal fromShopID As Integer, _
                                               ByVal toShopID As Integer, _
                                               ByVal dtAllTable As DataTable, _
                                               ByVal manageDataType As ManageDataTypeMode) As DataSet

        Dim dtSale As New DataTable
        Dim strSQL As String
        Dim printDateFrom, updateDateFrom As String
        Dim lastTransferDataDate As Date

        If (IsTableExist(dtAllTable, "EPrintReceiptDetailPrintTime")) Then
            If (exportFromDate = "") And (exportToDate = "") Then
                lastTransferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.OrderTransaction, manageDataType)
                ' Receipt-transaction and full-tax rows are filtered by UpdateDate. Print-time
                ' rows and their details are filtered by PrintDateTime. Both start from the same
                ' last-transfer date.
                updateDateFrom = " AND ot.UpdateDate >= " & FormatDateForMySQL(lastTransferDataDate) & " "
                printDateFrom = " AND ot.PrintDateTime >= " & FormatDateForMySQL(lastTransferDataDate) & " "
            Else
                ' The blank start value is not "", so when an end date is given, the test below
                ' always takes its first branch. With only an end date, the fragment becomes the
                ' blank plus the upper bound, which is the same SQL the other branch would build.
                updateDateFrom = " "
                printDateFrom = " "
                If (exportFromDate <> "") Then
                    updateDateFrom = " AND ot.UpdateDate >= " & exportFromDate & " "
                    printDateFrom = " AND ot.PrintDateTime >= " & exportFromDate & " "
                End If
                If (exportToDate <> "") Then
                    If (updateDateFrom <> "") Then
                        updateDateFrom = updateDateFrom & " AND ot.UpdateDate <= " & exportToDate & " "
                        printDateFrom = printDateFrom & " AND ot.PrintDateTime <= " & exportToDate & " "
                    Else
                        updateDateFrom = " AND ot.UpdateDate <= " & exportToDate & " "
                        printDateFrom = " AND ot.PrintDateTime <= " & exportToDate & " "
                    End If

                End If
            End If

            '-- Export EPrintReceiptTransactionDetail
            strSQL = "Select ot.* From EPrintReceiptTransactionDetail ot Where ot.ShopID = " & fromShopID & updateDateFrom & _
                                                    "Order by ot.ComputerID, ot.TransactionID "
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "EPrintReceiptTransactionDetail"
            dsSale.Tables.Add(dtSale)

            '-- Export EPrintFullTaxInvoiceDetail
            strSQL = "Select ot.* From EPrintFullTaxInvoiceDetail ot Where ot.ShopID = " & fromShopID & updateDateFrom & _
                                                    "Order by ot.FullTaxInvoiceComputerID, ot.FullTaxInvoiceID "
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "EPrintFullTaxInvoiceDetail"
            dsSale.Tables.Add(dtSale)

            '-- Export EPrintReceiptDetailPrintTime 
            strSQL = "Select ot.* From EPrintReceiptDetailPrintTime ot " & _
                    "Where ((ot.ShopID = " & fromShopID & ") OR (ot.ShopID = 0)) " & printDateFrom & _
                    "Order by ot.PrintReceiptType, ot.PrintNo, ot.ComputerID, ot.TransactionID "
            ' Print-time rows with ShopID 0 are exported along with the shop's own rows. The OR is
            ' parenthesized so the appended PrintDateTime bounds apply to both shop values.
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "EPrintReceiptDetailPrintTime"
            dsSale.Tables.Add(dtSale)

            '-- Export EPrintReceiptDetail
            strSQL = "Select pd.* From EPrintReceiptDetail pd, EPrintReceiptDetailPrintTime ot " & _
                    "Where pd.ComputerID = ot.ComputerID AND pd.TransactionID = ot.TransactionID AND " & _
                    " pd.PrintReceiptType = ot.PrintReceiptType AND pd.PrintNo = ot.PrintNo AND " & _
                    " ((ot.ShopID = " & fromShopID & ") OR (ot.ShopID = 0 ))" & printDateFrom & _
                    "Order by pd.PrintReceiptType, pd.PrintNo, pd.ComputerID, pd.TransactionID "
            ' Detail rows are joined to print-time rows on ComputerID, TransactionID,
            ' PrintReceiptType and PrintNo, and they reuse the same shop and PrintDateTime filter,
            ' so they match the print-time rows exported just above. The font-type query below
            ' uses the same join.
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "EPrintReceiptDetail"
            dsSale.Tables.Add(dtSale)

            strSQL = "Select pd.* From EPrintReceiptDetailFontType pd, EPrintReceiptDetailPrintTime ot " & _
                    "Where pd.ComputerID = ot.ComputerID AND pd.TransactionID = ot.TransactionID AND " & _
                    " pd.PrintReceiptType = ot.PrintReceiptType AND pd.PrintNo = ot.PrintNo AND " & _
                    " ((ot.ShopID = " & fromShopID & ") OR (ot.ShopID = 0))" & printDateFrom & _
                    "Order by pd.PrintReceiptType, pd.PrintNo, pd.ComputerID, pd.TransactionID "
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "EPrintReceiptDetailFontType"
            dsSale.Tables.Add(dtSale)
        End If

        If (IsTableExist(dtAllTable, "EPrintPTTFullTaxInvoiceDetail")) Then
            If (exportFromDate = "") And (exportToDate = "") Then
                ' The last transfer date is fetched again for this group with the same arguments
                ' as in the receipt group. The fragment is qualified with ft to match this group's
                ' alias.
                lastTransferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.OrderTransaction, manageDataType)
                updateDateFrom = " AND ft.UpdateDate >= " & FormatDateForMySQL(lastTransferDataDate) & " "
            Else
                ' As in the receipt group, the blank start value makes the first branch below the
                ' one taken whenever an end date is given.
                updateDateFrom = " "
                If (exportFromDate <> "") Then
                    updateDateFrom = " AND ft.UpdateDate >= " & exportFromDate & " "
                End If
                If (exportToDate <> "") Then
                    If (updateDateFrom <> "") Then
                        updateDateFrom = updateDateFrom & " AND ft.UpdateDate <= " & exportToDate & " "
                    Else
                        updateDateFrom = " AND ft.UpdateDate <= " & exportToDate & " "
                    End If

                End If
            End If

            strSQL = "Select ft.* From EPrintPTTFullTaxInvoiceDetail ft " & _
                    "Where ft.ShopID = " & fromShopID & updateDateFrom & _
                    " Order by ft.FullTaxInvoiceComputerID, ft.FullTaxInvoiceID "
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "EPrintPTTFullTaxInvoiceDetail"
            dsSale.Tables.Add(dtSale)

            ' Order-detail rows are joined to their invoice on FullTaxInvoiceID and
            ' FullTaxInvoiceComputerID and reuse the invoice filter, so only lines of exported
            ' invoices are sent.
            strSQL = "Select fo.* From EPrintPTTFullTaxInvoiceOrderDetail fo, EPrintPTTFullTaxInvoiceDetail ft " & _
                    "Where ft.FullTaxInvoiceID = fo.FullTaxInvoiceID AND ft.FullTaxInvoiceComputerID = fo.FullTaxInvoiceComputerID AND " & _
                    " ft.ShopID = " & fromShopID & updateDateFrom & _
                    "Order by fo.FullTaxInvoiceComputerID, fo.FullTaxInvoiceID "
            dtSale = dbUtil.List(strSQL, objCnn)
            dtSale.TableName = "EPrintPTTFullTaxInvoiceOrderDetail"
            dsSale.Tables.Add(dtSale)
        End If

        ' dsSale is returned without added tables when neither marker table is listed in
        ' dtAllTable.
        Return dsSale
    End Function

#End Region
End Class
