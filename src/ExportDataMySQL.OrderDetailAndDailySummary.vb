' Gathers sale data into a DataSet for export, adding one DataTable per source table and naming it
' after that table. ExportOrderDetailSet and ExportSummarySaleByDateAndPayment both read the
' per-computer work table ExportSaleTransaction plus LoginComputerID, so that table must already
' hold the transactions, or the shop and sale-date pairs, being exported before either is called.
' The summary function builds, sums and then drops its own per-computer work table, and can flag
' the source orders as exported. The other two functions select by shop ID instead of the work
' table. Every function adds to the DataSet it is given and returns that same instance, so a table
' name already in it makes Tables.Add throw.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty

Partial Public Class ExportDataMySQL

    ''' <summary>
    ''' Collects the child rows of every order listed in the work table, one DataTable per child
    ''' table. Some queries join straight to the work table on ComputerID and TransactionID. Others
    ''' go through OrderDetail on ComputerID, TransactionID and OrderDetailID, so a child row whose
    ''' OrderDetail row is gone is not exported.
    ''' </summary>
    Public Shared Function ExportOrderDetailSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dtAllTable As DataTable, ByVal dsSale As DataSet) As DataSet
        Dim dtSale As New DataTable
        Dim sql As String = ""

        ' Every query here adds the same LoginComputerID suffix to the work table's name, so each
        ' login computer reads its own copy; it must match the table the caller filled.
        sql = "Select od.* From OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by od.ComputerID "
        ' dtSale is reassigned for each query; the earlier DataTable stays in dsSale, so reusing
        ' the variable loses nothing. The New DataTable from the declaration is discarded here.
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderDetail"
        dsSale.Tables.Add(dtSale)

        ' OrderDiscountDetail has no direct join to the work table; it reaches it through
        ' OrderDetail. The same three-key pattern repeats for the next several child tables.
        sql = "Select odd.* From OrderDiscountDetail odd, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where odd.ComputerID = od.ComputerID AND odd.TransactionID = od.TransactionID AND odd.OrderDetailID = od.OrderDetailID AND " & _
              " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by odd.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderDiscountDetail"
        dsSale.Tables.Add(dtSale)

        sql = "Select ouc.* From OrderUnSelectComponent ouc, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where ouc.ComputerID = od.ComputerID AND ouc.TransactionID = od.TransactionID AND ouc.OrderDetailID = od.OrderDetailID AND  " & _
              " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by ouc.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderUnSelectComponent"
        dsSale.Tables.Add(dtSale)

        sql = "Select obr.* From OrderBookRecord obr, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where obr.ComputerID = od.ComputerID AND obr.TransactionID = od.TransactionID AND obr.OrderDetailID = od.OrderDetailID AND  " & _
              " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by obr.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderBookRecord"
        dsSale.Tables.Add(dtSale)

        sql = "Select ocd.* From OrderCommissionDetail ocd, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where ocd.ComputerID = od.ComputerID AND ocd.TransactionID = od.TransactionID AND ocd.OrderDetailID = od.OrderDetailID AND  " & _
              " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by ocd.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderCommissionDetail"
        dsSale.Tables.Add(dtSale)

        sql = "Select osl.* From OrderSpaProductSetLinkDetail osl, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where osl.ComputerID = od.ComputerID AND osl.TransactionID = od.TransactionID AND osl.OrderDetailID = od.OrderDetailID AND  " & _
              " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by osl.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderSpaProductSetLinkDetail"
        dsSale.Tables.Add(dtSale)

        sql = "Select osl.* From OrderProductLinkDetail osl, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where osl.ComputerID = od.ComputerID AND osl.TransactionID = od.TransactionID AND osl.OrderDetailID = od.OrderDetailID AND  " & _
              " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by osl.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderProductLinkDetail"
        dsSale.Tables.Add(dtSale)

        sql = "Select os.* From OrderStaffDetail os, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where os.ComputerID = od.ComputerID AND os.TransactionID = od.TransactionID AND os.OrderDetailID = od.OrderDetailID AND " & _
              " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by os.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderStaffDetail"
        dsSale.Tables.Add(dtSale)

        sql = "Select op.* From OrderProcessDetail op, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where op.ComputerID = od.ComputerID AND op.TransactionID = od.TransactionID AND op.OrderDetailID = od.OrderDetailID AND " & _
              " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by op.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderProcessDetail"
        dsSale.Tables.Add(dtSale)

        ' Optional tables are checked in dtAllTable first. When the table is absent, its query is
        ' skipped and the DataSet has no table by that name, so readers of the DataSet must allow
        ' for it.
        If IsTableExist(dtAllTable, "OrderPrintNoRecord") Then '2011-02-24
            sql = "Select os.* From OrderPrintNoRecord os, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where os.ComputerID = od.ComputerID AND os.TransactionID = od.TransactionID AND os.OrderDetailID = od.OrderDetailID AND " & _
                  " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by os.ComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "OrderPrintNoRecord"
            dsSale.Tables.Add(dtSale)
        End If

        If IsTableExist(dtAllTable, "OrderCommentDetail") Then '2010-04-27
            sql = "Select oc.* From OrderCommentDetail oc, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where oc.ComputerID = od.ComputerID AND oc.TransactionID = od.TransactionID AND oc.OrderDetailID = od.OrderDetailID AND " & _
                  " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by oc.ComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "OrderCommentDetail"
            dsSale.Tables.Add(dtSale)
        End If

        If IsTableExist(dtAllTable, "OrderCommentWithPriceDetail") Then '2012-03-12
            sql = "Select oc.* From OrderCommentWithPriceDetail oc, OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where oc.ComputerID = od.ComputerID AND oc.TransactionID = od.TransactionID AND oc.OrderDetailID = od.OrderDetailID AND " & _
                  " od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by oc.ComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "OrderCommentWithPriceDetail"
            dsSale.Tables.Add(dtSale)
        End If

        ' Promotion discounts and created coupons join the work table directly, so their rows are
        ' exported even when no OrderDetail row matches.
        sql = "Select oc.* From OrderPromotionDiscountDetail oc, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where oc.ComputerID = est.ComputerID AND oc.TransactionID = est.TransactionID Order by oc.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderPromotionDiscountDetail"
        dsSale.Tables.Add(dtSale)

        sql = "Select os.* From OrderCreateCouponVoucher os, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where os.ComputerID = est.ComputerID AND os.TransactionID = est.TransactionID Order by os.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderCreateCouponVoucher"
        dsSale.Tables.Add(dtSale)

        ' The test is negated: DepositOrderCommentDetailLink is read only when DepositOrderDetail
        ' is missing from dtAllTable. That is the same condition that sets isNotFoundDepositTable
        ' in the summary function.
        If Not IsTableExist(dtAllTable, "DepositOrderDetail") Then
            sql = "Select od.* From DepositOrderCommentDetailLink od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by od.ComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "DepositOrderCommentDetailLink"
            dsSale.Tables.Add(dtSale)
        End If

        sql = "Select od.* From CommissionSaleStaff od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by od.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "CommissionSaleStaff"
        dsSale.Tables.Add(dtSale)

        sql = "Select od.* From KDSTransactionDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by od.ComputerID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "KDSTransactionDetail"
        dsSale.Tables.Add(dtSale)

        ' Both change/return link tables match the work table on ChangeComputerID and
        ' ChangeTransactionID, not ComputerID and TransactionID. Only ChangeReturnTransactionLink
        ' is checked, so ChangeReturnOrderDetailLink is assumed to exist whenever it does.
        If IsTableExist(dtAllTable, "ChangeReturnTransactionLink") Then '2011-03-13  Update Table used in POSFront
            '------------ Export Back Update Table for ChangeReturnTransactionLink ChangeComputer ID -------------------
            sql = "Select od.* From ChangeReturnTransactionLink od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ChangeComputerID = est.ComputerID AND od.ChangeTransactionID = est.TransactionID Order by od.ChangeComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "ChangeReturnTransactionLink"
            dsSale.Tables.Add(dtSale)

            sql = "Select od.* From ChangeReturnOrderDetailLink od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ChangeComputerID = est.ComputerID AND od.ChangeTransactionID = est.TransactionID Order by od.ChangeComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "ChangeReturnOrderDetailLink"
            dsSale.Tables.Add(dtSale)
            '------------ Export back Update Table for ChangeReturnTransactionLink ChangeComputer ID -------------------
        End If

        ' Only the header table's existence is checked, and it gates the read of both KDS process
        ' tables.
        If IsTableExist(dtAllTable, "KDS_OrderProcessHeader") Then '2013-06-20
            sql = "Select od.* From KDS_OrderProcessHeader od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by od.ComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "KDS_OrderProcessHeader"
            dsSale.Tables.Add(dtSale)

            sql = "Select od.* From KDS_OrderProcessDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by od.ComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "KDS_OrderProcessDetail"
            dsSale.Tables.Add(dtSale)
        End If

        ' As with the KDS pair, one existence check on SCDDiscount_Detail gates reading both
        ' SCDDiscount tables.
        If IsTableExist(dtAllTable, "SCDDiscount_Detail") Then '2014-03-13
            sql = "Select od.* From SCDDiscount_Detail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by od.ComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "SCDDiscount_Detail"
            dsSale.Tables.Add(dtSale)

            sql = "Select od.* From SCDDiscount_OrderDetail od, ExportSaleTransaction" + CStr(LoginComputerID) + " est Where od.ComputerID = est.ComputerID AND od.TransactionID = est.TransactionID Order by od.ComputerID "
            dtSale = dbUtil.List(sql, objCnn)
            dtSale.TableName = "SCDDiscount_OrderDetail"
            dsSale.Tables.Add(dtSale)
        End If

        Return dsSale
    End Function

    ''' <summary>
    ''' Sums completed sales, and deposits when the deposit branch applies, by shop and date and by
    ''' payment type. exportDateTime is concatenated into the SELECT list as the UpdateDate value,
    ''' so it must already be a valid SQL expression or quoted literal. The order of steps matters:
    ''' column probes, drop, create, index, fill, aggregate, flag, drop.
    ''' </summary>
    Public Shared Function ExportSummarySaleByDateAndPayment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsSale As DataSet, ByVal manageDataType As ManageDataTypeMode, ByVal exportDateTime As String, ByVal dtAllTable As DataTable) As DataSet
        Dim isNotFoundDepositTable As Boolean = False

        ' isNotFoundDepositTable is True when DepositOrderDetail is absent; only then are
        ' DepositTransaction rows added to the summary.
        If IsTableExist(dtAllTable, "DepositOrderDetail") Then
            isNotFoundDepositTable = False
        Else
            isNotFoundDepositTable = True
        End If

        Dim dtSale As DataTable
        Dim sql As String = ""
        Dim sqlDeposit As String = ""
        Dim sqlOtherIncome As String = ""
        Dim sqlOtherIncomeColumn As String = ""
        ' Show Full Fields with this Where clause returns one row when OrderTransaction has an
        ' OtherIncome column and none when it does not, which lets one query text work on both
        ' schemas.
        sql = "Show Full Fields From OrderTransaction Where Field = 'OtherIncome' "
        dtSale = dbUtil.List(sql, objCnn)

        ' With the column present, OtherIncome and OtherIncomeVAT are taken out of both price
        ' totals and copied as values. Without it, nothing is subtracted and zeros fill those two
        ' insert columns, so the column count of the INSERT stays the same.
        If dtSale.Rows.Count <> 0 Then
            sqlOtherIncome = " - OtherIncome - OtherIncomeVAT "
            sqlOtherIncomeColumn = " ot.OtherIncome, ot.OtherIncomeVAT, "
        Else
            sqlOtherIncome = " "
            sqlOtherIncomeColumn = " 0, 0, "
        End If

        If isNotFoundDepositTable = True Then
            ' The DepositTransaction column probe runs only when the deposit UNION will be
            ' appended. Otherwise sqlDeposit is blank and never used.
            sql = "Show Full Fields From DepositTransaction Where Field = 'OtherIncome' "
            dtSale = dbUtil.List(sql, objCnn)

            If dtSale.Rows.Count <> 0 Then
                sqlDeposit = " ot.OtherIncome, ot.OtherIncomeVAT, "
            Else
                sqlDeposit = " 0, 0, "
            End If
        Else
            sqlDeposit = " "
        End If

        'Find Sale Transaction Date for group by
        sql = "Drop Table If Exists ExportSummarySaleTransactionByDate" + CStr(LoginComputerID) + ";"
        ' Dropping first means leftover rows from an earlier run are never summed, and the later
        ' ADD Index statements work on a fresh table instead of failing on index names that
        ' already exist.
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists ExportSummarySaleTransactionByDate" + CStr(LoginComputerID) + " (" & _
              "SaleDate datetime NULL, " & _
              "ShopID int NOT NULL, " & _
              "TransactionID int NOT NULL, " & _
              "ComputerID int NOT NULL, " & _
              " TotalPrice decimal(18,4) NOT NULL, " & _
              "SalePrice decimal(18,4) NOT NULL, " & _
              "ExcludeVAT decimal(18,4) NOT NULL, " & _
              " ServiceCharge decimal(18,4) NOT NULL, " & _
              "ServiceChargeVAT decimal(18,4), " & _
              "OtherIncome decimal(18,4), " & _
              "OtherIncomeVAT decimal(18,4), " & _
              " TransactionVAT decimal(18,4) NOT NULL, " & _
              "TransactionVATAble decimal(18,4) NOT NULL, " & _
              "UpdateDate datetime NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' The two indexes match the later access paths: grouping by ShopID and SaleDate, and
        ' joining PayDetail on TransactionID and ComputerID.
        sql = "ALTER TABLE ExportSummarySaleTransactionByDate" + CStr(LoginComputerID) + " ADD Index SaleDateIndex(SaleDate, ShopID);"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "ALTER TABLE ExportSummarySaleTransactionByDate" + CStr(LoginComputerID) + " ADD Index TransactionIndex(TransactionID, ComputerID);"
        dbUtil.sqlExecute(sql, objCnn)

        ' Only rows whose status ID is in this comma-separated list are summed; the list filters
        ' both the order and the deposit parts. In the insert, for example, ReceiptSalePrice 110,
        ' ReceiptDiscount 10, ServiceCharge 5, OtherIncome 3 and other deductions 0 give
        ' TotalPrice 110+10-5-3 = 112 and SalePrice 110-5-3 = 102. Without the OtherIncome column
        ' the results are 115 and 105.
        Dim completedStatusIDList As String = "2"

        'Fill Data In Temp Table 
        sql = "Insert INTO ExportSummarySaleTransactionByDate" + CStr(LoginComputerID) + "(SaleDate, ShopID, TransactionID, ComputerID, TotalPrice, SalePrice, " & _
              " ExcludeVAT, ServiceCharge, ServiceChargeVAT, OtherIncome, OtherIncomeVAT, TransactionVAT, TransactionVATAble, UpdateDate) " & _
              " Select Distinct ot.SaleDate, ot.ShopID, ot.TransactionID, ot.ComputerID, (ot.ReceiptSalePrice + ot.ReceiptDiscount - ot.TransactionExcludeVAT - ot.ServiceCharge - ot.ServiceChargeVAT " + sqlOtherIncome + ") as TotalPrice, (ot.ReceiptSalePrice - ot.TransactionExcludeVAT - ot.ServiceCharge - ot.ServiceChargeVAT " + sqlOtherIncome + ") as SalePrice, " & _
              " ot.TransactionExcludeVAT, ot.ServiceCharge, ot.ServiceChargeVAT, " + sqlOtherIncomeColumn + " ot.TransactionVAT, " & _
              " ot.TransactionVATAble, " + exportDateTime + " From ExportSaleTransaction" + CStr(LoginComputerID) + " es, OrderTransaction ot Where ot.ShopID = es.ShopID AND ot.SaleDate = es.SaleDate AND ot.TransactionStatusID IN (" & completedStatusIDList & ") "

        ' Deposits are stored with DepositDate as SaleDate, and their TotalPrice fills both
        ' TotalPrice and SalePrice. UNION, not UNION ALL, removes rows that are identical in every
        ' column across the two parts.
        If isNotFoundDepositTable = True Then
            sql = sql + " UNION " & _
                  " Select Distinct ot.DepositDate as SaleDate, ot.ShopID, ot.TransactionID, ot.ComputerID, ot.TotalPrice, ot.TotalPrice, ot.TransactionExcludeVAT," & _
                  " ot.ServiceCharge, ot.ServiceChargeVAT, " + sqlDeposit + " ot.TransactionVAT," & _
                  " ot.TransactionVATAble, " + exportDateTime + " From ExportSaleTransaction" + CStr(LoginComputerID) + " es, DepositTransaction ot Where ot.ShopID = es.ShopID AND ot.DepositDate = es.SaleDate AND ot.DepositStatusID IN (" & completedStatusIDList & ") "
        End If

        dbUtil.sqlExecute(sql, objCnn)

        'Sum Sale Transaction By Date
        sql = "Select ShopID as ProductLevelID, SaleDate, Sum(TotalPrice) as TotalPrice, Sum(SalePrice) as SalePrice, " & _
              " Sum(ExcludeVAT) as ExcludeVAT, Sum(ServiceCharge) as ServiceCharge, Sum(ServiceChargeVAT) as ServiceChargeVAT, " & _
              " Sum(OtherIncome) as OtherIncome, Sum(OtherIncomeVAT) as OtherIncomeVAT, Sum(TransactionVAT) as TransactionVAT, " & _
              " Sum(TransactionVATable) as TransactionVATAble, Max(UpdateDate) as UpdateDate From ExportSummarySaleTransactionByDate" + CStr(LoginComputerID) & _
              " Group By ShopID, SaleDate Order by ProductLevelID, SaleDate "
        ' Groups the work table by ShopID and SaleDate and returns ShopID as ProductLevelID. SUM
        ' skips NULL OtherIncome values, and Max(UpdateDate) yields the single exportDateTime
        ' value every row received.
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "SummarySaleByDate"
        dsSale.Tables.Add(dtSale)

        ' Payments are summed per shop, date and PayTypeID by joining PayDetail on TransactionID
        ' and ComputerID. Transactions without PayDetail rows add nothing to this table.
        sql = "Select ot.ShopID as ProductLevelID, ot.SaleDate, pd.PayTypeID, Sum(pd.Amount) as Amount From ExportSummarySaleTransactionByDate" + CStr(LoginComputerID) + " ot, PayDetail pd Where ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID Group by ShopID, SaleDate, pd.PayTypeID Order by ShopID, SaleDate, pd.PayTypeID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "SummaryPaymentByDate"
        dsSale.Tables.Add(dtSale)

        ' Except in AutoExportToHQ mode, every OrderTransaction on an exported shop and date is
        ' flagged AlreadyExportToHQ, whatever its status, not only the completed ones summed
        ' above.
        If manageDataType <> ManageDataTypeMode.AutoExportToHQ Then
            sql = "Update OrderTransaction ot, ExportSaleTransaction" + CStr(LoginComputerID) + " es Set ot.AlreadyExportToHQ = 1 Where ot.ShopID = es.ShopID AND ot.SaleDate = es.SaleDate "
            dbUtil.sqlExecute(sql, objCnn)
        End If

        sql = "Drop Table If Exists ExportSummarySaleTransactionByDate" + CStr(LoginComputerID) + ";"
        dbUtil.sqlExecute(sql, objCnn)

        ' Drop If Exists raises no error when ExportSaleTransactionByDateShop is absent, so this
        ' cleanup is harmless either way.
        sql = "Drop Table If Exists ExportSaleTransactionByDateShop" + CStr(LoginComputerID) + ";"
        dbUtil.sqlExecute(sql, objCnn)

        Return dsSale
    End Function

    ''' <summary>
    ''' Reads what the database already holds for toShopID since the last automatic transfer:
    ''' session-end days and transaction keys with their status. fromShopID is used only in looking
    ''' up the last transfer date.
    ''' </summary>
    Public Shared Function ExportTransactionAlreadyInHQDBForAutoExportDataIncludeSale(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsSale As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportDateTime As String, ByVal dtAllTable As DataTable) As DataSet
        Dim dtSale As DataTable
        Dim lastTransferDate As Date

        ' The last transfer date comes from GetLastestTransferDataDate for the AutoExportToHQ
        ' mode, with toShopID passed before fromShopID; both queries below use this date as their
        ' lower bound.
        lastTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, toShopID, fromShopID, ManageDataMode.ManageDataType.AutoExportToHQ, ManageDataTypeMode.AutoExportToHQ)

        'Find Last Session Day
        Dim sql As String = "Select ProductLevelID, SessionDate as SaleDate From SessionEndDayDetail " & _
                            "Where ProductLevelID = " & toShopID & " AND SessionDate >= " & FormatDateForMySQL(lastTransferDate.Date)

        ' The session query cuts at the start of that day, because it uses lastTransferDate.Date. The
        ' transaction query below uses the full time, so it returns transactions only from that
        ' moment on.
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "TransactionAlreadyAtHQ_SaleDate"
        dsSale.Tables.Add(dtSale)
        ' The full SQL text is written to the log along with the connection's ServerThread, so the
        ' date cut-off actually used can be checked afterwards.
        Call WriteDataToLogFile("Get Last Session Data For AlreadyExportInHQDB : " & sql, "", objCnn.ServerThread, 0)

        'Get Order Transaction Data for Has Already in HQDB 
        sql = "Select ot.TransactionID, ot.ComputerID, ot.SaleDate, ot.UpdateDate, ot.TransactionStatusID From OrderTransaction ot " & _
              "Where ot.SaleDate >= " & FormatDateForMySQL(lastTransferDate) & _
              " AND ot.ShopID = " & toShopID & _
              " Order By ot.ComputerID, ot.TransactionID "
        ' All statuses are included, not just completed ones, and rows are sorted by ComputerID
        ' and then TransactionID.
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "TransactionAlreadyAtHQ_Transaction"
        dsSale.Tables.Add(dtSale)
        Call WriteDataToLogFile("Get OrderTransaction Data For AlreadyExportInHQDB : " & sql, "", objCnn.ServerThread, 0)

        Return dsSale
    End Function

    ''' <summary>
    ''' Copies the front transaction tables for fromShopID, selecting every row for that shop with
    ''' no date or export filter. toShopID, dtAllTable and manageDataType do not affect the queries.
    ''' </summary>
    Public Shared Function ExportTransactionFrontDataSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsSale As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal dtAllTable As DataTable, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dtSale As New DataTable
        Dim sql As String = ""

        sql = "Select * From OrderTransactionFront Where ShopID = " & CStr(fromShopID) & " Order By ComputerID, TransactionID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderTransactionFront"
        dsSale.Tables.Add(dtSale)

        ' Detail rows have no ShopID filter of their own, so they are selected through their
        ' header in OrderTransactionFront on TransactionID and ComputerID.
        sql = "Select od.* From OrderTransactionFront ot, OrderDetailFront od Where ot.ShopID = " & CStr(fromShopID) & _
              " AND ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID Order By od.ComputerID, od.TransactionID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderDetailFront"
        dsSale.Tables.Add(dtSale)

        ' Price-calculation rows are picked the same way, through the header's shop.
        sql = "Select odd.* From OrderTransactionFront ot, OrderDetailPriceCalculateTemp odd Where ot.ShopID = " & CStr(fromShopID) & _
              " AND ot.TransactionID = odd.TransactionID AND ot.ComputerID = odd.ComputerID Order By odd.ComputerID, odd.TransactionID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderDetailPriceCalculateTemp"
        dsSale.Tables.Add(dtSale)

        ' OrderProcessDetailFront is filtered directly, with fromShopID compared against its
        ' ProductLevelID column.
        sql = "Select op.* From OrderProcessDetailFront op Where op.ProductLevelID = " & CStr(fromShopID) & " Order By op.ProductLevelID, op.ProcessID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "OrderProcessDetailFront"
        dsSale.Tables.Add(dtSale)

        ' Queue rows are filtered on ShopID and sorted by QueueID within the shop.
        sql = "Select * From QueueCustomerFront Where ShopID = " & CStr(fromShopID) & " Order By ShopID, QueueID "
        dtSale = dbUtil.List(sql, objCnn)
        dtSale.TableName = "QueueCustomerFront"
        dsSale.Tables.Add(dtSale)

        Return dsSale
    End Function

End Class
