Imports pRoMiSe_ManageData_Class
Imports System.Data.SqlClient
Imports System.Text
Imports POSMySQL
Imports POSMySQL.POS_Class
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Partial Public Class ImportDataMySQL

#Region "Import"

#Region "Table Generaly"
    ''' <summary>
    ''' Deletes the given sale transactions from the main transaction table and from each recognised
    ''' detail table in dsSaleData. TransactionIDs are batched per ComputerID, with at most 9000 IDs
    ''' in one IN list. When strProductLevelCodeAfterTableName is not empty, most deletes go to copy
    ''' tables named by appending it to the base name, and each copy table is checked and created
    ''' first. On failure, additionalError holds the running step and the exception is rethrown.
    ''' </summary>
    Public Shared Function DeleteSaleDataInAllTableAndCheckCopyTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtSaleData As DataTable, ByVal dsSaleData As DataSet, ByVal strProductLevelCodeAfterTableName As String, ByVal fromTableName As String, ByVal dtAllTable As DataTable, ByRef additionalError As String) As Integer

        Dim iRow As Integer
        Dim iTable As Integer

        Dim strSQL As String
        Dim currentStep As String = "Select"

        Dim dtCurrentTime As Date
        ' When dtSaleData is empty this stays 0, and the loop still makes one pass that deletes
        ' with the placeholder ID -1 and ComputerID 0.
        Dim intCurrentComputerID As Integer = 0

        Dim strTransactionIDList As New StringBuilder
        Dim strTransactionID As String
        Dim strFilter As String
        additionalError = ""
        Try

            If dtSaleData.Rows.Count <> 0 Then
                intCurrentComputerID = dtSaleData.Rows(0).Item("ComputerID")
            End If

            For iRow = 0 To dtSaleData.Rows.Count
                Dim boolDeleteData As Boolean

                ' And binds tighter than Or, so a flush happens at the end, at each nonzero
                ' multiple of 9000, or on a computer change. For example, 9500 rows from computer
                ' 1 and then 10 from computer 2 flush 9000 IDs at row 9000, 500 at row 9500 and
                ' the last 10 at row 9510.
                If iRow = dtSaleData.Rows.Count Or (iRow Mod 9000) = 0 And iRow <> 0 Then
                    boolDeleteData = True
                ElseIf intCurrentComputerID <> dtSaleData.Rows(iRow).Item("ComputerID") Then
                    boolDeleteData = True
                Else
                    boolDeleteData = False
                End If

                If boolDeleteData Then

                    'Check and Create Copy Table

                    strTransactionID = strTransactionIDList.ToString

                    If Trim(strTransactionID) <> "" Then
                        ' Len minus 2 removes the separator after the last ID, so "5, 7, " becomes
                        ' "5, 7".
                        strTransactionID = Mid(strTransactionID, 1, Len(strTransactionID) - 2)
                    Else
                        ' An empty IN () would not parse, so -1 fills the list. This batch is
                        ' empty only when dtSaleData has no rows, because every other flush
                        ' follows at least one Append.
                        strTransactionID = "-1"
                    End If

                    ' This one filter is reused for every table keyed by TransactionID and
                    ' ComputerID. Tables with other key columns build their own condition from
                    ' strTransactionID.
                    strFilter = " TransactionID IN (" & strTransactionID & ") AND ComputerID = " & intCurrentComputerID

                    ' With an empty suffix no copy table is created, and every delete targets the
                    ' base tables directly.
                    If strProductLevelCodeAfterTableName <> "" Then
                        currentStep = "Check And Create Copy Table " & fromTableName & strProductLevelCodeAfterTableName

                        'Check And Create Transaction Table Copy By Sale Table
                        CheckAndCreateCopyOfSaleTransactionTable(dbUtil, objCnn, objTrans, fromTableName, strProductLevelCodeAfterTableName, dtAllTable)
                    End If

                    currentStep = "Delete Sale Data From " & fromTableName
                    ' In copy mode this deletes from the copy of fromTableName, not from
                    ' fromTableName itself.
                    strSQL = "Delete From " & fromTableName & strProductLevelCodeAfterTableName & " Where " & strFilter
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                    If strProductLevelCodeAfterTableName <> "" Then
                        ' The import method below joins copy tables against
                        ' TransactionData_ForImport, so in copy mode it is cleared for the same
                        ' batch.
                        strSQL = "Delete From TransactionData_ForImport Where " & strFilter  'TransactionData Have 2 Table
                        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                    End If

                    For iTable = 0 To dsSaleData.Tables.Count - 1
                        'Check Unknow Table That No Delete
                        currentStep = "Delete Sale Data From " & dsSaleData.Tables(iTable).TableName
                        ' UCase makes the match independent of letter case. Any table not listed
                        ' falls to Case Else, and nothing is deleted from it.
                        Select Case UCase(dsSaleData.Tables(iTable).TableName)
                            Case "ORDERDETAIL",
                                 "ORDERDISCOUNTDETAIL",
                                 "ORDERCOMMISSIONDETAIL",
                                 "ORDERSPAPRODUCTSETLINKDETAIL",
                                 "ORDERPRODUCTLINKDETAIL",
                                 "ORDERBOOKRECORD",
                                 "ORDERPROCESSDETAIL",
                                 "ORDERSTAFFDETAIL",
                                 "PAYDETAIL",
                                 "ORDERUNSELECTCOMPONENT",
                                 "PAYBYVOUCHER", "WIRELESSORDERTRANSACTION", "DEPOSITORDERCOMMENTDETAILLINK", _
                                 "ORDERCREATECOUPONVOUCHER", _
                                 "ORDERTRANSACTIONADDRESSDETAIL", _
                                 "ORDERTRANSACTIONDELIVERYDETAIL", _
                                 "ORDERTRANSACTIONBILLDETAIL", _
                                 "ORDERPROMOTIONDISCOUNTDETAIL", _
                                 "ORDERTRANSACTIONOTHERINCOMEDETAIL", _
                                 "ORDERTRANSACTIONTIMEDETAIL", _
                                 "ORDERPRINTNORECORD", _
                                 "ORDERCOMMENTDETAIL", "ORDERCOMMENTWITHPRICEDETAIL"

                                'Check And Create
                                If strProductLevelCodeAfterTableName <> "" Then
                                    ' The copy table is checked and created just before the delete
                                    ' that targets it.
                                    currentStep = "Check And Create Copy Table " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName

                                    'Check And Create Order Table Copy By Sale Table
                                    CheckAndCreateCopyOfSaleTransactionTable(dbUtil, objCnn, objTrans, dsSaleData.Tables(iTable).TableName, strProductLevelCodeAfterTableName, dtAllTable)

                                End If
                                currentStep = "Delete Sale Data From " & dsSaleData.Tables(iTable).TableName

                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName & " Where " & strFilter
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                            ' These tables are always deleted by their base name, even in copy
                            ' mode. currentStep keeps the value set at the top of this loop.
                            Case "COMMISSIONSALESTAFF", "KDSTRANSACTIONDETAIL",
                                 "QUESTIONDEFINEDETAIL",
                                 "SCDDISCOUNT_DETAIL",
                                 "SCDDISCOUNT_ORDERDETAIL"

                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & " Where " & strFilter
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                            ' Like the case above, these TSC tables have no copy table here and
                            ' are deleted by base name.
                            Case "TSC_ISSUECOUPONDETAIL", "TSC_ISSUEPOINTDETAIL",
                                 "TSC_PAYMENTTRANSACTION", "TSC_PAYPURSEDETAIL",
                                 "TSC_REDEEMCOUPONDETAIL", "TSC_REDEEMPOINTDETAIL",
                                 "TSC_VOIDTRANSACTION", "TSC_TRANSACTIONFOOTER"

                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & " Where " & strFilter
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                            ' These record tables follow the copy-table pattern, like the order
                            ' detail tables.
                            Case "RECORDORDERTRANSACTION", "RECORDORDERDETAIL", "RECORDPROMOTIONDETAIL"
                                'Check And Create
                                If strProductLevelCodeAfterTableName <> "" Then
                                    currentStep = "Check And Create Copy Table " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName

                                    'Check and create Copy Of Void Table
                                    CheckAndCreateCopyOfSaleTransactionTable(dbUtil, objCnn, objTrans, dsSaleData.Tables(iTable).TableName, strProductLevelCodeAfterTableName, dtAllTable)

                                End If
                                currentStep = "Delete Sale Data From " & dsSaleData.Tables(iTable).TableName

                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName & " Where " & strFilter
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                            ' These EDC tables follow the same copy-table pattern.
                            Case "EDC_PAYMENTINFO", "EDC_VOIDTRANSACTION"

                                'Check And Create
                                If strProductLevelCodeAfterTableName <> "" Then
                                    currentStep = "Check And Create Copy Table " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName

                                    'Check and create Copy Of Void Table
                                    CheckAndCreateCopyOfSaleTransactionTable(dbUtil, objCnn, objTrans, dsSaleData.Tables(iTable).TableName, strProductLevelCodeAfterTableName, dtAllTable)

                                End If
                                currentStep = "Delete Sale Data From " & dsSaleData.Tables(iTable).TableName

                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName & " Where " & strFilter
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                            ' These payment tables also get a copy table in copy mode.
                            Case "CANCAN_PAYMENTINFO", "RBSC_PAYMENTINFO", "BUZZBEE_MANUALVOIDPAYDETAIL"

                                'Check And Create
                                If strProductLevelCodeAfterTableName <> "" Then
                                    currentStep = "Check And Create Copy Table " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName

                                    'Check and create Copy Of CanCan Payment Table
                                    CheckAndCreateCopyOfSaleTransactionTable(dbUtil, objCnn, objTrans, dsSaleData.Tables(iTable).TableName, strProductLevelCodeAfterTableName, dtAllTable)

                                End If
                                currentStep = "Delete Sale Data From " & dsSaleData.Tables(iTable).TableName

                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName & " Where " & strFilter
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                            ' These tables are deleted by base name only.
                            Case "ORDERLOYALTYCARD", "VSMART_REDEEMINFO"

                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & " Where " & strFilter
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                            Case "VSMART_ORDERMASTER", "VSMART_ORDERDETAIL", "VSMART_REDEEMMASTER", "VSMART_REDEEMDETAIL", "VSMART_ORDERDISCOUNTDATA", "VSMART_ORDERPAYMENTDATA", "VSMART_PROMOTIONDATA", "VSMART_SLIPADINFO", "VSMART_SLIPADINFODETAIL"

                                ' These tables key the sale by POS_TransactionID and
                                ' POS_ComputerID, so strFilter cannot be used. The same ID list,
                                ' or -1, is matched against those columns.
                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & " Where POS_TransactionID IN (" & strTransactionID & ") AND POS_ComputerID = " & intCurrentComputerID
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                            Case "SPLITORDERTRANSACTION"
                                ' The batch is matched against the split-side key columns
                                ' SplitTransactionID and SplitComputerID.
                                strSQL = "Delete From SplitOrderTransaction  Where SplitTransactionID IN (" & strTransactionID & ") AND SplitComputerID = " & intCurrentComputerID
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                            Case "CHANGERETURNTRANSACTIONLINK", "CHANGERETURNORDERDETAILLINK"
                                ' The batch is matched against ChangeTransactionID and
                                ' ChangeComputerID.
                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & " Where ChangeTransactionID IN (" & strTransactionID & ") AND ChangeComputerID = " & intCurrentComputerID
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                            ' These KDS and dispatcher tables get a copy table in copy mode as
                            ' well.
                            Case "KDS_ORDERPROCESSHEADER", "KDS_ORDERPROCESSDETAIL", "DELIVERY_DISPATCHERTASKLINK"
                                'Check And Create Order Table Copy By Sale Table
                                If strProductLevelCodeAfterTableName <> "" Then
                                    currentStep = "Check And Create Copy Table " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName

                                    'Check And Create Order Table Copy By Sale Table
                                    CheckAndCreateCopyOfSaleTransactionTable(dbUtil, objCnn, objTrans, dsSaleData.Tables(iTable).TableName, strProductLevelCodeAfterTableName, dtAllTable)

                                End If
                                currentStep = "Delete Sale Data From " & dsSaleData.Tables(iTable).TableName

                                strSQL = "Delete From " & dsSaleData.Tables(iTable).TableName & strProductLevelCodeAfterTableName & " Where " & strFilter
                                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                            Case Else
                                'Don't Delete
                        End Select

                    Next

                    ' The next batch starts empty. The current row is appended after this block,
                    ' so it opens the new batch.
                    strTransactionIDList = New StringBuilder

                    ' On the extra pass iRow equals Rows.Count, and there is no row left to
                    ' append.
                    If iRow = dtSaleData.Rows.Count Then
                        Exit For
                    End If


                    ' The ID changes only here, because the batch just deleted belongs to the old
                    ' computer and the row about to be appended belongs to the new one.
                    If intCurrentComputerID <> dtSaleData.Rows(iRow).Item("ComputerID") Then
                        intCurrentComputerID = dtSaleData.Rows(iRow).Item("ComputerID")
                    End If

                End If
                'Add TransactionID
                strTransactionIDList.Append(dtSaleData.Rows(iRow).Item("TransactionID") & ", ")

            Next
        Catch ex As Exception
            ' For example, "Delete Sale Data From PayDetail" tells the caller which table was in
            ' progress when the error happened.
            additionalError = currentStep
            Throw ex
        End Try

        If strProductLevelCodeAfterTableName <> "" Then
            ' This runs only in copy mode and only after every batch succeeded. It removes all
            ' rows of TableNameForManageData, and any error from it is ignored.
            strSQL = "Delete From TableNameForManageData"
            Try
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            Catch ex As Exception

            End Try
        End If
        ' additionalError is set only on the path that rethrows, so a normal return leaves it
        ' empty.
        additionalError = ""
    End Function

#End Region

#Region "Select"
    ''' <summary>
    ''' Copies rows from each copy table, named base name plus tableImportCopyName, into its base
    ''' table. Only transactions listed in TransactionData_ForImport with InsertDateTime at or
    ''' before copyToTime are copied. Tables are handled in the order of exportTableName. On
    ''' failure, additionalError names the copy table being read and the exception is rethrown.
    ''' </summary>
    Public Shared Function ImportCopyTransaction_ImportTransactionAndOrderFromCopyTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal copyToTime As String, ByVal exportTableName() As String, ByVal tableImportCopyName As String, ByRef additionalError As String) As Integer
        Dim dt As New DataTable
        Dim resultRecord As DataTable
        Dim iTable As Integer
        Dim strSQL As String

        Dim strColumnName As String
        Dim strColumnNameAppendAlias As String
        Dim tableSumInfo As New DataTable
        Dim tableTransactionInfo As New DataTable
        Dim currentStep As String = ""

        Try
            For iTable = 0 To exportTableName.Length - 1
                currentStep = "Import Data From " & exportTableName(iTable) & tableImportCopyName

                ' The column list comes from the copy table, so the base table must have every
                ' column the copy table has.
                tableTransactionInfo = GetTableInfo(dbUtil, objCnn, objTrans, exportTableName(iTable) & tableImportCopyName, New DataTable, False)
                strColumnName = GenerateAddColumnSQL(tableTransactionInfo)
                ' The ot. prefix is needed because both joined tables have TransactionID and
                ' ComputerID columns.
                strColumnNameAppendAlias = GenerateAddColumnSQL(tableTransactionInfo, "", "ot.")

                ' copyToTime is placed into the SQL as given, so it must already be a valid MySQL
                ' datetime expression. A (TransactionID, ComputerID) pair listed twice in
                ' TransactionData_ForImport would insert each matching copy row twice.
                strSQL = "Insert INTO " & exportTableName(iTable) & "(" & strColumnName & ") Select " & strColumnNameAppendAlias & " From " & exportTableName(iTable) & tableImportCopyName & " ot, TransactionData_ForImport est Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID AND est.InsertDateTime <= " & copyToTime & " Order by ot.ComputerID "
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)

            Next
        Catch ex As Exception
            additionalError = currentStep
            Throw ex
        End Try

        ' The loop has no other exit, so reaching this line means every table in exportTableName
        ' was copied.
        Return 0
    End Function

#End Region

#End Region

End Class
