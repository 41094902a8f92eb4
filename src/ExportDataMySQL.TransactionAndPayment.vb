' Collects sale, payment, session and related rows from a MySQL POS database into a
' caller-supplied DataSet, one named DataTable per source table, ready for export.
' ExportTransactionAndPaymentSet first builds several WHERE fragments, either from the last
' transfer date or from an explicit from/to range, plus a list of the shop's computer IDs. Those
' fragments filter the session, report, cash-out, redeem-point and log queries. Most
' transaction-child tables are instead joined to the work tables ExportSaleTransaction and
' ExportCMTransaction suffixed with LoginComputerID, so those work tables must already hold the
' keys to export before this runs. Optional tables are read only when dtAllTable lists them, and
' some groups also depend on HasAdditionalFeature or on manageDataType.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeMySQLBackupAndRestore

Partial Public Class ExportDataMySQL

    ''' <summary>
    ''' Adds tables to dsSale and returns it. exportFromDate and exportToDate are pasted into the
    ''' SQL verbatim, so each must already be a value MySQL can compare against. fromShopID scopes
    ''' the shop-level queries and exportOnlyComID, when above zero, narrows several of them to one
    ''' computer. dtAllTable lists the tables that exist and is checked through IsTableExist.
    ''' toShopID is only passed on to helpers.
    ''' </summary>
    Public Shared Function ExportTransactionAndPaymentSet(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                   ByVal objCnn As MySqlConnection, _
                                                   ByVal dsSale As DataSet, _
                                                   ByVal exportFromDate As String, _
                                                   ByVal exportToDate As String, _
                                                   ByVal fromShopID As Integer, _
                                                   ByVal toShopID As Integer, _
                                                   ByVal exportOnlyComID As Integer, _
                                                   ByVal dtAllTable As DataTable, _
                                                   ByVal exportDataType As Integer, _
                                                   ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim strSQL As String
        Dim dtResult As New DataTable
        Dim row As Integer
        Dim stComputerList As String
        Dim dateLastestTransferData As Date
        Dim strExportTransactionWhereCondition As String
        Dim strExportDailyReportWhereCondition As String
        Dim strExportSummaryReportWhereCondition As String
        Dim strExportEditOpenAmountWhereCondition As String
        Dim strExportBuzzBeeInfoWhereCondition As String
        ' This is the only condition given a starting value, because only the incremental HQ
        ' branch below assigns it. Every other condition is set on both paths of the next If.
        Dim strExportDailyDetailWhereCondition As String = ""

        ' Both dates empty selects incremental mode, where every condition starts from the date
        ' returned by GetLastestTransferDataDate. Otherwise the explicit from/to range is used.
        If exportFromDate = "" And exportToDate = "" Then
            dateLastestTransferData = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, exportDataType, manageDataType)
            strExportDailyReportWhereCondition = " SessionUpdateDate >= " & FormatDateForMySQL(dateLastestTransferData)
            If manageDataType = ManageDataTypeMode.AutoExportToHQ And GlobalVariable.AutoExportDataToHQIncludeSaleData = True Then
                ' This day-level condition is needed only for the AutoExportToHQ path with sale
                ' data included. On that path it is the fallback filter for SessionEndDayDetail
                ' when the join to the sale work table returns no rows.
                strExportDailyDetailWhereCondition = " SessionDate >= " & FormatDateForMySQL(dateLastestTransferData) & " AND EndDayDateTime >= " & FormatDateTimeForMySQL(dateLastestTransferData)
            End If
            strExportSummaryReportWhereCondition = " SessionDate >= " & FormatDateForMySQL(dateLastestTransferData)
            strExportEditOpenAmountWhereCondition = " EditDateTime >= " & FormatDateTimeForMySQL(dateLastestTransferData)
            ' Rows whose UpdateDate is NULL are always exported, together with rows updated at or
            ' after the last transfer.
            strExportTransactionWhereCondition = "((UpdateDate Is NULL) OR (UpdateDate >= " & FormatDateTimeForMySQL(dateLastestTransferData) & ")) "
            strExportBuzzBeeInfoWhereCondition = " InsertDateTime >= " & FormatDateTimeForMySQL(dateLastestTransferData)
        Else
            ' The conditions are cleared first so that each date part below can test whether an
            ' earlier part was already added.
            strExportDailyReportWhereCondition = ""
            strExportSummaryReportWhereCondition = ""
            strExportEditOpenAmountWhereCondition = ""
            strExportTransactionWhereCondition = ""
            strExportBuzzBeeInfoWhereCondition = ""
            If exportFromDate <> "" Then
                ' All five conditions are set together, so a non-empty daily-report condition
                ' further down means a from-date was given.
                strExportDailyReportWhereCondition = " (SessionUpdateDate >= " & exportFromDate & ") "
                strExportSummaryReportWhereCondition = " (SessionDate >= " & exportFromDate & ") "
                strExportEditOpenAmountWhereCondition = " (EditDateTime >= " & exportFromDate & ") "
                strExportTransactionWhereCondition = " (UpdateDate >= " & exportFromDate & ") "
                strExportBuzzBeeInfoWhereCondition = " (InsertDateTime >= " & exportFromDate & ") "
            End If

            If exportToDate <> "" Then
                ' The daily-report condition stands in for all five conditions here. When a
                ' from-date exists, each condition becomes a closed range wrapped in parentheses
                ' so it can be safely combined later.
                If strExportDailyReportWhereCondition <> "" Then
                    ' With a from-date F and a to-date T, the transaction condition becomes "(
                    ' (UpdateDate >= F)  AND (UpdateDate <= T)) ".
                    strExportTransactionWhereCondition = "(" & strExportTransactionWhereCondition & " AND (UpdateDate <= " & exportToDate & ")) "
                    strExportDailyReportWhereCondition = "(" & strExportDailyReportWhereCondition & " AND (SessionUpdateDate <= " & exportToDate & ")) "
                    strExportEditOpenAmountWhereCondition = "(" & strExportEditOpenAmountWhereCondition & " AND (EditDateTime <= " & exportToDate & ")) "
                    strExportSummaryReportWhereCondition = "(" & strExportSummaryReportWhereCondition & " AND (SessionDate <= " & exportToDate & ")) "
                    strExportBuzzBeeInfoWhereCondition = "(" & strExportBuzzBeeInfoWhereCondition & " AND (InsertDateTime <= " & exportToDate & ")) "
                Else
                    ' Only a to-date was given, so each condition is an upper bound alone. The
                    ' transaction one is still widened with NULL rows below.
                    strExportTransactionWhereCondition = " (UpdateDate <= " & exportToDate & ") "
                    strExportDailyReportWhereCondition = " SessionUpdateDate <= " & exportToDate
                    strExportEditOpenAmountWhereCondition = " EditDateTime <= " & exportToDate
                    strExportSummaryReportWhereCondition = " SessionDate <= " & exportToDate
                    strExportBuzzBeeInfoWhereCondition = " (InsertDateTime <= " & exportToDate & ") "
                End If
            End If
            ' A NULL UpdateDate is ORed in to match incremental mode. Continuing the F/T example,
            ' the final text is effectively ((UpdateDate >= F AND UpdateDate <= T) Or UpdateDate
            ' Is NULL).
            If strExportDailyReportWhereCondition <> "" Then
                strExportTransactionWhereCondition = " (" & strExportTransactionWhereCondition & " Or (UpdateDate Is NULL)) "
            Else
                strExportTransactionWhereCondition = " (UpdateDate Is NULL)) "
            End If
        End If

        ' A single chosen computer gives a one-item list, for example 12 becomes "(12)". This list
        ' only filters the Session and SessionEditOpenAmount queries.
        If exportOnlyComID > 0 Then
            stComputerList = "(" & exportOnlyComID & ")"
        Else
            ' All computers registered to the source shop are collected as a comma list for an SQL
            ' IN clause.
            strSQL = "Select ComputerID From ComputerAccess Where ProductLevelID = " & fromShopID

            dtResult = dbUtil.List(strSQL, objCnn)
            ' If the shop has no computers, the list stays empty and the Session-style queries
            ' below then omit the ComputerID filter.
            stComputerList = ""
            For row = 0 To dtResult.Rows.Count - 1
                stComputerList = stComputerList & dtResult.Rows(row).Item("ComputerID") & ", "
            Next
            If stComputerList <> "" Then
                ' The trailing ", " is cut off. For IDs 3, 5 and 7 the loop builds "3, 5, 7, ",
                ' and this line turns it into "(3, 5, 7)".
                stComputerList = "(" & Mid(stComputerList, 1, Len(stComputerList) - 2) & ")"
            End If
        End If


        ' OrderTransaction is exported in every mode, including AutoExportToHQ without sale data.
        ' It takes exactly the transactions whose keys are in this computer's
        ' ExportSaleTransaction work table.
        strSQL = "Select ot.* From OrderTransaction ot, ExportSaleTransaction" & LoginComputerID & " est" & _
                    " Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID" & _
                    " Order by ot.ComputerID "

        dtResult = dbUtil.List(strSQL, objCnn)
        dtResult.TableName = "OrderTransaction"
        ' Tables.Add rejects a second table with the same name, so dsSale must not already contain
        ' any of the table names added here.
        dsSale.Tables.Add(dtResult)


        ''''''''''   OrderTransactionFullTaxInvoice
        If (manageDataType = ManageDataTypeMode.AutoExportToHQ) = False Or GlobalVariable.AutoExportDataToHQIncludeSaleData = True Then
            ' The whole block down to the matching End If runs unless the mode is AutoExportToHQ
            ' with AutoExportDataToHQIncludeSaleData off. Full tax invoices are filtered by
            ' UpdateDate rather than by the work table, and optionally by the invoice's own
            ' computer.
            strSQL = "Select * From OrderTransactionFullTaxInvoice Where " & strExportTransactionWhereCondition
            If exportOnlyComID > 0 Then
                strSQL = strSQL & " AND FullTaxInvoiceComputerID = " & exportOnlyComID & " "
            End If
            strSQL = strSQL & "Order by FullTaxInvoiceComputerID, FullTaxInvoiceID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "OrderTransactionFullTaxInvoice"
            dsSale.Tables.Add(dtResult)

            '''''''''    OrderFullTaxInvoiceLink
            strSQL = "Select * From OrderFullTaxInvoiceLink Where " & strExportTransactionWhereCondition
            If exportOnlyComID > 0 Then
                strSQL = strSQL & " AND FullTaxInvoiceComputerID = " & exportOnlyComID & " "
            End If
            strSQL = strSQL & "Order by FullTaxInvoiceComputerID, FullTaxInvoiceID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "OrderFullTaxInvoiceLink"
            dsSale.Tables.Add(dtResult)


            ' When DepositOrderDetail is absent, only DepositTransaction is exported, through the
            ' work-table join. Otherwise the helper exports the deposit tables.
            If IsTableExist(dtAllTable, "DepositOrderDetail") = False Then
                strSQL = "Select ot.* From DepositTransaction ot, ExportSaleTransaction" & LoginComputerID & " est" & _
                                " Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID" & _
                                " Order by ot.ComputerID "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "DepositTransaction"
                dsSale.Tables.Add(dtResult)
            Else
                ' dsSale is reassigned because the helper returns the DataSet it filled. It
                ' receives the transaction condition, not the work table.
                dsSale = ExportDepositOrderTransactionAndDetailSet(dbUtil, objCnn, dsSale, strExportTransactionWhereCondition, fromShopID, toShopID, dtAllTable, manageDataType)
            End If

            ' Address and delivery details are always exported inside this block. The optional
            ' child tables below are exported only when dtAllTable lists them.
            strSQL = "Select ot.* From OrderTransactionAddressDetail ot, ExportSaleTransaction" & LoginComputerID & " est" & _
                        " Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID" & _
                        " Order by ot.ComputerID "
            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "OrderTransactionAddressDetail"
            dsSale.Tables.Add(dtResult)

            strSQL = "Select ot.* From OrderTransactionDeliveryDetail ot, ExportSaleTransaction" & LoginComputerID & " est" & _
                        " Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID" & _
                        " Order by ot.ComputerID "
            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "OrderTransactionDeliveryDetail"
            dsSale.Tables.Add(dtResult)

            If IsTableExist(dtAllTable, "Delivery_DispatcherTaskLink") Then
                strSQL = "Select ot.* From Delivery_DispatcherTaskLink ot, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID" & _
                            " Order by ot.ComputerID "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "Delivery_DispatcherTaskLink"
                dsSale.Tables.Add(dtResult)
            End If

            If IsTableExist(dtAllTable, "OrderTransactionOtherIncomeDetail") Then
                strSQL = "Select ot.* From OrderTransactionOtherIncomeDetail ot, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID" & _
                            " Order by ot.ComputerID "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "OrderTransactionOtherIncomeDetail"
                dsSale.Tables.Add(dtResult)
            End If

            'OrderTransactionTimeDetail
            If IsTableExist(dtAllTable, "OrderTransactionTimeDetail") Then
                strSQL = "Select ot.* From OrderTransactionTimeDetail ot, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID" & _
                            " Order by ot.ComputerID "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "OrderTransactionTimeDetail"
                dsSale.Tables.Add(dtResult)
            End If

            ''''''''''''''                 PayByVoucher
            strSQL = "Select pv.* From PayByVoucher pv, ExportSaleTransaction" & LoginComputerID & " est" & _
                        " Where pv.ComputerID = est.ComputerID" & _
                        " AND pv.TransactionID = est.TransactionID" & _
                        " Order by pv.ComputerID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "PayByVoucher"
            dsSale.Tables.Add(dtResult)


            ''''''''''''''''''''       PayDetail
            strSQL = "Select pd.* From PayDetail pd, ExportSaleTransaction" & LoginComputerID & " est" & _
                        " Where pd.ComputerID = est.ComputerID" & _
                        " AND pd.TransactionID = est.TransactionID" & _
                        " Order by pd.ComputerID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "PayDetail"
            dsSale.Tables.Add(dtResult)

            ' Credit-money payments are keyed by a separate transaction pair, CMComputerID and
            ' CMTransactionID. They are matched against the ExportCMTransaction work table, not
            ' the sale one.
            strSQL = "Select pc.* From PayByCreditMoney pc, ExportCMTransaction" & LoginComputerID & " ect" & _
                        " Where pc.CMComputerID = ect.CMComputerID" & _
                        " AND pc.CMTransactionID = ect.CMTransactionID" & _
                        " Order by pc.CMComputerID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "PayByCreditMoney"
            dsSale.Tables.Add(dtResult)

            strSQL = "Select wot.* From WirelessOrderTransaction wot, ExportSaleTransaction" & LoginComputerID & " est" & _
                        " Where wot.ComputerID = est.ComputerID" & _
                        " AND wot.TransactionID = est.TransactionID" & _
                        " Order by wot.ComputerID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "WirelessOrderTransaction"
            dsSale.Tables.Add(dtResult)

            ' Split rows are matched through their Split-prefixed key columns to the work table's
            ' ComputerID and TransactionID.
            strSQL = "Select pv.* From SplitOrderTransaction pv, ExportSaleTransaction" & LoginComputerID & " est" & _
                        " Where pv.SplitComputerID = est.ComputerID" & _
                        " AND pv.SplitTransactionID = est.TransactionID" & _
                        " Order by pv.SplitComputerID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "SplitOrderTransaction"
            dsSale.Tables.Add(dtResult)


            ' Sessions are filtered by the daily-report condition, by the computer list, by both,
            ' or by neither, depending on which of the two is non-empty.
            strSQL = "Select * From Session "
            If strExportDailyReportWhereCondition <> "" Or stComputerList <> "" Then
                If strExportDailyReportWhereCondition <> "" And stComputerList = "" Then
                    strSQL = strSQL & " Where " & strExportDailyReportWhereCondition
                ElseIf strExportDailyReportWhereCondition = "" And stComputerList <> "" Then
                    strSQL = strSQL & " Where ComputerID IN " & stComputerList & ""
                ElseIf strExportDailyReportWhereCondition <> "" And stComputerList <> "" Then
                    strSQL = strSQL & " Where ComputerID IN " & stComputerList & " AND " & strExportDailyReportWhereCondition
                End If
            End If
            strSQL = strSQL & " Order by ComputerID, SessionID "
            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "Session"
            dsSale.Tables.Add(dtResult)


            ' Adjustments have no date of their own, so they are taken from sessions of the source
            ' shop that pass the daily-report condition, joined on SessionID and computer.
            strSQL = "Select sa.* From Session s, SessionAdjustAmountInAccount sa" & _
                        " Where s.ProductLevelID = " & fromShopID & _
                        " AND " & strExportDailyReportWhereCondition & _
                        "AND  sa.SessionID = s.SessionID" & _
                        " AND sa.SessionComputerID = s.ComputerID " & _
                        " Order by sa.SessionComputerID, sa.SessionID "


            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "SessionAdjustAmountInAccount"
            dsSale.Tables.Add(dtResult)

            ''' DailySalesSummaryReport
            If IsTableExist(dtAllTable, "SessionEndDayDetail") Then
                ' In HQ auto export with sale data, end-of-day rows are first taken for every shop
                ' and sale date that appears in the work table. Distinct removes repeats, since
                ' many transactions share one day.
                If manageDataType = ManageDataTypeMode.AutoExportToHQ And GlobalVariable.AutoExportDataToHQIncludeSaleData = True Then
                    strSQL = "Select Distinct s.* From SessionEndDayDetail s, ExportSaleTransaction" & LoginComputerID & " est" & _
                                                " Where s.ProductLevelID = est.ShopID" & _
                                                " AND s.SessionDate = est.SaleDate " & _
                                                " Order by ProductLevelID, SessionDate "
                    dtResult = dbUtil.List(strSQL, objCnn)
                    ' If no sale in the work table matches an end-of-day row, the shop's rows are
                    ' read by date instead. The day-detail condition from incremental mode is used
                    ' when it was built, and the summary-report condition otherwise.
                    If dtResult.Rows.Count = 0 Then
                        If strExportDailyDetailWhereCondition = "" Then
                            strExportDailyDetailWhereCondition = strExportSummaryReportWhereCondition
                        End If
                        strSQL = "Select * From SessionEndDayDetail Where ProductLevelID = " & fromShopID & " AND " & strExportDailyDetailWhereCondition & " Order by ProductLevelID, SessionDate "
                        dtResult = dbUtil.List(strSQL, objCnn)
                    End If
                    dtResult.TableName = "SessionEndDayDetail"
                ElseIf exportOnlyComID > 0 Then
                    ' For a single computer, each row also carries that computer's ID as
                    ' FromComputerID. The table is named SessionTerminalEndDayDetail instead, so
                    ' the receiving side sees a different table name.
                    strSQL = "Select sd.*, " & exportOnlyComID & " as FromComputerID From SessionEndDayDetail sd Where ProductLevelID = " & fromShopID & " AND " & strExportSummaryReportWhereCondition & " Order by ProductLevelID, SessionDate "
                    dtResult = dbUtil.List(strSQL, objCnn)
                    dtResult.TableName = "SessionTerminalEndDayDetail"
                Else
                    strSQL = "Select * From SessionEndDayDetail Where ProductLevelID = " & fromShopID & " AND " & strExportSummaryReportWhereCondition & " Order by ProductLevelID, SessionDate "
                    dtResult = dbUtil.List(strSQL, objCnn)
                    dtResult.TableName = "SessionEndDayDetail"
                End If
                ' Exactly one of the three end-of-day results reaches this Add, under the name
                ' chosen in its branch.
                dsSale.Tables.Add(dtResult)
            End If

            If IsTableExist(dtAllTable, "SessionBankAccountDetail") Then
                ' Bank account details of the source shop are filtered with the daily-report
                ' condition.
                strSQL = "Select * From SessionBankAccountDetail" & _
                            " Where AccountShopID = " & fromShopID & _
                            " AND " & strExportDailyReportWhereCondition & _
                            " Order by AccountShopID, AccountID "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "SessionBankAccountDetail"
                dsSale.Tables.Add(dtResult)

                ' The link rows are found through the same filtered detail rows. Distinct removes
                ' the duplicates that arise when several detail rows join to one link.
                strSQL = "Select Distinct sbl.* From SessionBankAccountDetail sd, SessionBankAccountLink sbl" & _
                            " Where sd.AccountShopID = " & fromShopID & _
                            " AND " & strExportDailyReportWhereCondition & _
                            " AND  sd.AccountID = sbl.AccountID" & _
                            " AND sd.AccountShopID = sbl.AccountShopID" & _
                            " Order by AccountShopID, AccountID "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "SessionBankAccountLink"
                dsSale.Tables.Add(dtResult)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


            If IsTableExist(dtAllTable, "SessionEditOpenAmount") Then
                strSQL = "Select * From SessionEditOpenAmount "
                ' The same four-way filter choice as for Session is used, with the edit-time
                ' condition in place of the daily-report one.
                If strExportEditOpenAmountWhereCondition <> "" Or stComputerList <> "" Then
                    If strExportEditOpenAmountWhereCondition <> "" And stComputerList = "" Then
                        strSQL = strSQL & " Where " & strExportEditOpenAmountWhereCondition
                    ElseIf strExportEditOpenAmountWhereCondition = "" And stComputerList <> "" Then
                        strSQL = strSQL & " Where ComputerID IN " & stComputerList & ""
                    ElseIf strExportEditOpenAmountWhereCondition <> "" And stComputerList <> "" Then
                        strSQL = strSQL & " Where ComputerID IN " & stComputerList & " AND " & strExportEditOpenAmountWhereCondition
                    End If
                End If
                strSQL = strSQL & " Order by ComputerID, SessionID, EditID "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "SessionEditOpenAmount"
                dsSale.Tables.Add(dtResult)
            End If

            'Export SessionMelvilorDailyDetail
            If IsTableExist(dtAllTable, "SessionMelvilorDailyDetail") Then
                ' This table is filtered by shop and session date through the summary-report
                ' condition, the same as SessionEndDayDetail.
                strSQL = "Select * From SessionMelvilorDailyDetail Where ProductLevelID = " & fromShopID & " AND " & strExportSummaryReportWhereCondition & " Order by ProductLevelID, SessionDate "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "SessionMelvilorDailyDetail"
                dsSale.Tables.Add(dtResult)
            End If

            ' The cash-out header and detail tables are read only when HasAdditionalFeature
            ' reports feature 23 for the source shop.
            If HasAdditionalFeature(dbUtil, objCnn, fromShopID, 23) Then
                strSQL = "Select ot.* From CashOutOrderTransaction ot Where ot.ShopID = " & fromShopID & _
                            " AND " & strExportTransactionWhereCondition
                If exportOnlyComID > 0 Then
                    strSQL = strSQL & " AND ot.ComputerID = " & exportOnlyComID & " "
                End If
                strSQL = strSQL & "Order by ot.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "CashOutOrderTransaction"
                dsSale.Tables.Add(dtResult)

                ' Details are reached through their headers, which use the same shop, transaction
                ' condition and computer filter. As a result, only details of exported headers are
                ' included.
                strSQL = "Select od.* From CashOutOrderTransaction ot, CashOutOrderDetail od" & _
                                " Where ot.ShopID = " & fromShopID & _
                                " AND " & strExportTransactionWhereCondition & _
                                " AND  ot.TransactionID = od.TransactionID" & _
                                " AND ot.ComputerID = od.ComputerID "
                If exportOnlyComID > 0 Then
                    strSQL = strSQL & " AND ot.ComputerID = " & exportOnlyComID & " "
                End If
                strSQL = strSQL & "Order by ot.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "CashOutOrderDetail"
                dsSale.Tables.Add(dtResult)
            End If

            ' Expense tables need both feature 118 and the ExpenseOrderTransaction table.
            ' ExpenseOrderDetail itself is not checked against dtAllTable.
            If HasAdditionalFeature(dbUtil, objCnn, fromShopID, 118) Then
                If IsTableExist(dtAllTable, "ExpenseOrderTransaction") Then
                    strSQL = "Select ot.* From ExpenseOrderTransaction ot Where ot.ShopID = " & fromShopID & _
                                " AND " & strExportTransactionWhereCondition
                    If exportOnlyComID > 0 Then
                        strSQL = strSQL & " AND ot.ComputerID = " & exportOnlyComID & " "
                    End If
                    strSQL = strSQL & "Order by ot.ComputerID "

                    dtResult = dbUtil.List(strSQL, objCnn)
                    dtResult.TableName = "ExpenseOrderTransaction"
                    dsSale.Tables.Add(dtResult)

                    ' As with cash-out, details are selected through the header join so they
                    ' follow the header filter.
                    strSQL = "Select od.* From ExpenseOrderTransaction ot, ExpenseOrderDetail od" & _
                                    " Where ot.ShopID = " & fromShopID & _
                                    " AND " & strExportTransactionWhereCondition & _
                                    " AND  ot.TransactionID = od.TransactionID" & _
                                    " AND ot.ComputerID = od.ComputerID "
                    If exportOnlyComID > 0 Then
                        strSQL = strSQL & " AND ot.ComputerID = " & exportOnlyComID & " "
                    End If
                    strSQL = strSQL & "Order by ot.ComputerID "

                    dtResult = dbUtil.List(strSQL, objCnn)
                    dtResult.TableName = "ExpenseOrderDetail"
                    dsSale.Tables.Add(dtResult)
                End If
            End If

            ''''''''   End Cash Out Sale

            If IsTableExist(dtAllTable, "EDC_PaymentInfo") Then
                ' The EDC, Cancan, RBSC and BuzzBee payment tables below are each optional and
                ' keyed by the same work-table join as PayDetail.
                strSQL = "Select pd.* From EDC_PaymentInfo pd, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where pd.ComputerID = est.ComputerID" & _
                            " AND pd.TransactionID = est.TransactionID" & _
                            " Order by pd.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "EDC_PaymentInfo"
                dsSale.Tables.Add(dtResult)
            End If

            If IsTableExist(dtAllTable, "EDC_VoidTransaction") Then
                strSQL = "Select pd.* From EDC_VoidTransaction pd, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where pd.ComputerID = est.ComputerID" & _
                            " AND pd.TransactionID = est.TransactionID" & _
                            " Order by pd.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "EDC_VoidTransaction"
                dsSale.Tables.Add(dtResult)
            End If

            'Cancan_PaymentInfo

            If IsTableExist(dtAllTable, "Cancan_PaymentInfo") Then
                strSQL = "Select pd.* From Cancan_PaymentInfo pd, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where pd.ComputerID = est.ComputerID" & _
                            " AND pd.TransactionID = est.TransactionID" & _
                            " Order by pd.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "Cancan_PaymentInfo"
                dsSale.Tables.Add(dtResult)
            End If

            If IsTableExist(dtAllTable, "RBSC_PaymentInfo") Then
                strSQL = "Select pd.* From RBSC_PaymentInfo pd, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where pd.ComputerID = est.ComputerID" & _
                            " AND pd.TransactionID = est.TransactionID" & _
                            " Order by pd.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "RBSC_PaymentInfo"
                dsSale.Tables.Add(dtResult)
            End If

            If IsTableExist(dtAllTable, "BuzzBee_ManualVoidPayDetail") Then
                strSQL = "Select pd.* From BuzzBee_ManualVoidPayDetail pd, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where pd.ComputerID = est.ComputerID" & _
                            " AND pd.TransactionID = est.TransactionID" & _
                            " Order by pd.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "BuzzBee_ManualVoidPayDetail"
                dsSale.Tables.Add(dtResult)
            End If


            'RecordOrderTransaction
            If IsTableExist(dtAllTable, "RecordOrderTransaction") Then
                ' The existence of RecordOrderTransaction alone gates all three record tables, so
                ' RecordOrderDetail and RecordPromotionDetail are assumed to exist alongside it.
                strSQL = "Select pd.* From RecordOrderTransaction pd, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where pd.ComputerID = est.ComputerID" & _
                            " AND pd.TransactionID = est.TransactionID" & _
                            " Order by pd.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "RecordOrderTransaction"
                dsSale.Tables.Add(dtResult)

                strSQL = "Select pd.* From RecordOrderDetail pd, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where pd.ComputerID = est.ComputerID" & _
                            " AND pd.TransactionID = est.TransactionID" & _
                            " Order by pd.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "RecordOrderDetail"
                dsSale.Tables.Add(dtResult)

                strSQL = "Select pd.* From RecordPromotionDetail pd, ExportSaleTransaction" & LoginComputerID & " est" & _
                            " Where pd.ComputerID = est.ComputerID" & _
                            " AND pd.TransactionID = est.TransactionID" & _
                            " Order by pd.ComputerID "

                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "RecordPromotionDetail"
                dsSale.Tables.Add(dtResult)
            End If

            ' Redeem-point transactions are not tied to the work table. They are chosen by shop,
            ' the UpdateDate-based transaction condition and the optional single computer.
            strSQL = "Select ot.* From RedeemPointOrderTransaction ot Where ot.ShopID = " & fromShopID & _
                        " AND " & strExportTransactionWhereCondition
            If exportOnlyComID > 0 Then
                strSQL = strSQL & " AND ot.ComputerID = " & exportOnlyComID & " "
            End If
            strSQL = strSQL & "Order by ot.ComputerID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "RedeemPointOrderTransaction"
            dsSale.Tables.Add(dtResult)

            ' Redeem-point details come through the header join, so they follow exactly the header
            ' filter above.
            strSQL = "Select od.* From RedeemPointOrderTransaction ot, RedeemPointOrderDetail od" & _
                            " Where ot.ShopID = " & fromShopID & _
                            " AND " & strExportTransactionWhereCondition & _
                            " AND  ot.TransactionID = od.TransactionID" & _
                            " AND ot.ComputerID = od.ComputerID "
            If exportOnlyComID > 0 Then
                strSQL = strSQL & " AND ot.ComputerID = " & exportOnlyComID & " "
            End If
            strSQL = strSQL & "Order by ot.ComputerID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "RedeemPointOrderDetail"
            dsSale.Tables.Add(dtResult)

            'BuzzBee_LogInfo
            If IsTableExist(dtAllTable, "BuzzBee_LogInfo") Then
                ' Log and settlement rows are filtered by their InsertDateTime condition rather
                ' than by UpdateDate. The settlement query below uses the same shop and date
                ' filter.
                strSQL = "Select * From BuzzBee_LogInfo" & _
                            " Where ShopID = " & fromShopID & _
                            " AND " & strExportBuzzBeeInfoWhereCondition & _
                            "Order by ShopID, LogID "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "BuzzBee_LogInfo"
                dsSale.Tables.Add(dtResult)

                'BuzzBee_SettlementInfo
                strSQL = "Select * From BuzzBee_SettlementInfo" & _
                            " Where ShopID = " & fromShopID & _
                            " AND " & strExportBuzzBeeInfoWhereCondition & _
                            "Order by ShopID, SettleID "
                dtResult = dbUtil.List(strSQL, objCnn)
                dtResult.TableName = "BuzzBee_SettlementInfo"
                dsSale.Tables.Add(dtResult)

            End If
        End If

        ' This check sits outside the sale-data block, so pick details are exported in
        ' SyncPickTransactionData mode whatever the HQ settings are. They are still limited to the
        ' work table's transactions.
        If manageDataType = ManageDataTypeMode.SyncPickTransactionData Then
            strSQL = "Select ot.* From PickTransactionDetail ot, ExportSaleTransaction" & LoginComputerID & " est" & _
                        " Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID" & _
                        " Order by ot.ComputerID "

            dtResult = dbUtil.List(strSQL, objCnn)
            dtResult.TableName = "PickTransactionDetail"
            dsSale.Tables.Add(dtResult)
        End If

        ' Returns the DataSet passed in, or the one returned by the deposit helper, with all
        ' tables added above.
        Return dsSale

    End Function


End Class
