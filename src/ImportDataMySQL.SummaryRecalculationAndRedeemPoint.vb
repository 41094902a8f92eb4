' Rebuilds derived data after an import, inside the caller's open MySQL transaction: daily sale
' summaries per shop, the AlreadyExportToHQ flags on OrderTransaction rows, and per-member reward
' point totals. Every statement runs through dbUtil on the same objCnn and objTrans, so the caller
' decides whether all of the work commits. Multi-row INSERT statements and IN lists are built by
' string concatenation in batches. Each batch loop runs one pass past the last row to flush the
' remainder, and Mid trims the trailing ", ". Scratch tables are TEMPORARY, so they stay private
' to the connection. The two CalculateCurrentTotalRedeemPoint overloads rebuild totals from
' history, whereas UpdateCurrentTotalRedeemPoint adds amounts onto the existing totals.
Imports pRoMiSe_AMS_Profile
Imports pRoMiSe_MySQL_BackupRestore_Class
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSe_Program_Property
Imports POSMySQL.POSControl
Imports COMMON_VB_CLASS
Imports pRoMiSe_ManageData_Class_Additional
Imports pRoMiSe_MessageBoxModule
Imports MySql.Data.MySqlClient
Imports System.Text
Imports POSMySQL.POSControl.Utility
Imports System.Math
Imports System.Globalization

Partial Public Class ImportDataMySQL

    ''' <summary>
    ''' Recalculates SummarySaleByDate for each (ProductLevelID, SaleDate) pair in the imported
    ''' SummarySaleByDate table. The pairs go into a temp table, the existing summary rows are
    ''' deleted one by one, and new rows are aggregated from OrderTransaction. Returns what
    ''' dbUtil.sqlExecute gives for the final drop statement, or "" when the dataset has no such
    ''' table.
    ''' </summary>
    Public Shared Function ReCalculateSummarySaleByDateAtImportSide(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                    ByVal objCnn As MySqlConnection, _
                                                                    ByVal objTrans As MySqlTransaction, _
                                                                    ByVal dsUpdateData As DataSet, _
                                                                    ByVal fromShopID As Integer, _
                                                                    ByVal isWriteSQLLog As Boolean, _
                                                                    ByVal xmlFileName As String) As String
        If dsUpdateData.Tables.Contains("SummarySaleByDate") = False Then
            Return ""
        End If

        Dim dtGroupOfSaleDateForRecalculate As DataTable
        Dim isExecCommand As Boolean
        Dim i, RowCount As Integer
        Dim saleDate As Date
        Dim groupOfSaleDate As StringBuilder
        Dim sqlCommand As String
        Dim saleDateForMySQL As String

        ' The suffix combines the source shop with the MySQL connection thread id, so imports on
        ' different connections get distinct table names. Example: shop 12 on thread 345 gives
        ' ReCalculateSummarySale12_345.
        Dim tempTableSuffix As String = fromShopID & "_" & objCnn.ServerThread
        ' Dropping first clears a table left by an earlier call on the same connection, since a
        ' temporary table lives until the connection closes.
        sqlCommand = "Drop Temporary Table If Exists ReCalculateSummarySale" & tempTableSuffix & ";"
        dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

        sqlCommand = "Create Temporary Table If NOT Exists ReCalculateSummarySale" & tempTableSuffix & "  (ProductLevelID int NOT NULL, " _
                        & "SaleDate date, UpdateDate datetime NULL) "
        dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

        groupOfSaleDate = New StringBuilder
        RowCount = 0
        If isWriteSQLLog = True Then
            ' The logged statement text here is the CREATE statement.
            WriteSQLStatementLogFile(xmlFileName, "ReCalculate SummarySaleByDate : Prepaid SaleDate.", sqlCommand)
        End If
        ' The loop runs one step past the last row (To Rows.Count) so that the final partial batch
        ' is flushed in that extra pass, which then exits before reading a row. With zero rows the
        ' i = 0 test wins, nothing is inserted and the loop ends.
        For i = 0 To dsUpdateData.Tables("SummarySaleByDate").Rows.Count
            If i = 0 Then
                isExecCommand = False
            ElseIf i = dsUpdateData.Tables("SummarySaleByDate").Rows.Count Then
                isExecCommand = True
            ElseIf RowCount = 800 Then
                isExecCommand = True
            Else
                isExecCommand = False
            End If

            If isExecCommand = True Then
                sqlCommand = groupOfSaleDate.ToString
                ' Mid drops the trailing ", " left by the last appended tuple.
                sqlCommand = "Insert INTO ReCalculateSummarySale" & tempTableSuffix & "(ProductLevelID, SaleDate, UpdateDate) VALUES" _
                            & Mid(sqlCommand, 1, Len(sqlCommand) - 2)
                dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

                groupOfSaleDate = New StringBuilder
                RowCount = 0
            End If

            If i = dsUpdateData.Tables("SummarySaleByDate").Rows.Count Then
                Exit For
            End If

            ' A null UpdateDate is written as the literal NULL, otherwise as a MySQL datetime
            ' literal, and the value is carried into the rebuilt summary row.
            If IsDBNull(dsUpdateData.Tables("SummarySaleByDate").Rows(i).Item("UpdateDate")) = False Then
                sqlCommand = FormatDateTimeForMySQL(CDate(dsUpdateData.Tables("SummarySaleByDate").Rows(i).Item("UpdateDate")))
            Else
                sqlCommand = "NULL"
            End If

            saleDate = CDate(dsUpdateData.Tables("SummarySaleByDate").Rows(i).Item("SaleDate"))
            saleDateForMySQL = FormatDateForMySQL(saleDate)
            groupOfSaleDate.Append("(" & CInt(dsUpdateData.Tables("SummarySaleByDate").Rows(i).Item("ProductLevelID")) & ", " _
                                     & saleDateForMySQL & "," & sqlCommand & "), ")
            RowCount = RowCount + 1

            ' Each old summary row is deleted as its pair is queued, but it is only rebuilt by the
            ' INSERT ... SELECT after the loop, so both steps must stay in the same transaction.
            sqlCommand = "Delete From SummarySaleByDate  Where ProductLevelID = " & CInt(dsUpdateData.Tables("SummarySaleByDate").Rows(i).Item("ProductlevelID")) _
                            & " AND SaleDate = " & saleDateForMySQL

            If isWriteSQLLog = True Then
                WriteSQLStatementLogFile(xmlFileName, "ReCalculate SummarySaleByDate : Delete Current SummarySaleByDate", sqlCommand)
            End If
            dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)
        Next

        If isWriteSQLLog = True Then
            WriteSQLStatementLogFile(xmlFileName, "ReCalculate SummarySaleByDate : Insert New SummarySaleByDate.", "")
        End If
        ' Only OrderTransaction rows with status 2 are summed, both here and in the logging query
        ' below.
        Dim transactionStatusIDList As String = "2"
        ' Joins the temp table with OrderTransaction on shop and sale date and writes one row per
        ' shop, date and UpdateDate. TotalPrice differs from SalePrice only by adding
        ' ReceiptDiscount back. Example: ReceiptSalePrice 100, ReceiptDiscount 10, ServiceCharge
        ' 5, ServiceChargeVAT 0.35 and the rest 0 give TotalPrice 104.65 and SalePrice 94.65. A
        ' pair with no status-2 transactions gets no new row, so its deleted summary stays absent.
        sqlCommand = "Insert INTO SummarySaleByDate(ProductLevelID, SaleDate, TotalPrice, SalePrice, ExcludeVAT, " _
                    & "ServiceCharge, ServiceChargeVAT, OtherIncome, OtherIncomeVAT, TransactionVAT, TransactionVATAble, UpdateDate) " _
                    & " Select Distinct ot.ShopID, ot.SaleDate, " _
                    & "Sum(ot.ReceiptSalePrice + ot.ReceiptDiscount - ot.TransactionExcludeVAT - ot.ServiceCharge - ot.ServiceChargeVAT - ot.OtherIncome - ot.OtherIncomeVAT) as TotalPrice, " _
                    & "Sum(ot.ReceiptSalePrice - ot.TransactionExcludeVAT - ot.ServiceCharge - ot.ServiceChargeVAT - ot.OtherIncome - ot.OtherIncomeVAT) as SalePrice, " _
                    & "Sum(ot.TransactionExcludeVAT) as ExcludeVAT, " _
                    & "Sum(ot.ServiceCharge) as ServiceCharge, " _
                    & "Sum(ot.ServiceChargeVAT) as ServiceChargeVAT, " _
                    & "Sum(ot.OtherIncome) as OtherIncome, " _
                    & "Sum(ot.OtherIncomeVAT) as OtherIncomeVAT, " _
                    & "Sum(ot.TransactionVAT) as TransactionVAT, " _
                    & "Sum(ot.TransactionVATAble) as TransactionVATAble, " _
                    & "es.UpdateDate " _
                    & "From ReCalculateSummarySale" & tempTableSuffix & " es, OrderTransaction ot Where " _
                    & "ot.ShopID = es.ProductLevelID AND ot.SaleDate = es.SaleDate " _
                    & "AND ot.TransactionStatusID IN (" & transactionStatusIDList & ") " _
                    & "Group By ot.ShopID, ot.SaleDate, es.UpdateDate "

        dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

        ' This repeats the insert's aggregation and adds Count(*), and it is used only to write
        ' one log line per rebuilt summary row.
        sqlCommand = " Select Distinct ot.ShopID, ot.SaleDate, " _
                     & "Sum(ot.ReceiptSalePrice + ot.ReceiptDiscount - ot.TransactionExcludeVAT - ot.ServiceCharge - ot.ServiceChargeVAT - ot.OtherIncome - ot.OtherIncomeVAT) as TotalPrice, " _
                     & "Sum(ot.ReceiptSalePrice - ot.TransactionExcludeVAT - ot.ServiceCharge - ot.ServiceChargeVAT - ot.OtherIncome - ot.OtherIncomeVAT) as SalePrice, " _
                     & "Sum(ot.TransactionExcludeVAT) as ExcludeVAT, " _
                     & "Sum(ot.ServiceCharge) as ServiceCharge, " _
                     & "Sum(ot.ServiceChargeVAT) as ServiceChargeVAT, " _
                     & "Sum(ot.OtherIncome) as OtherIncome, " _
                     & "Sum(ot.OtherIncomeVAT) as OtherIncomeVAT, " _
                     & "Sum(ot.TransactionVAT) as TransactionVAT, " _
                     & "Sum(ot.TransactionVATAble) as TransactionVATAble, " _
                     & "es.UpdateDate, " _
                     & "Count(*) as RowCount " _
                     & "From ReCalculateSummarySale" & tempTableSuffix & " es, OrderTransaction ot Where " _
                     & "ot.ShopID = es.ProductLevelID AND ot.SaleDate = es.SaleDate " _
                     & "AND ot.TransactionStatusID IN (" & transactionStatusIDList & ") " _
                     & "Group By ot.ShopID, ot.SaleDate, es.UpdateDate "

        dtGroupOfSaleDateForRecalculate = dbUtil.List(sqlCommand, objCnn, objTrans)
        For i = 0 To dtGroupOfSaleDateForRecalculate.Rows.Count - 1
            sqlCommand = "ReCalculate SummarySaleByDate : SaleDate = " & Format(dtGroupOfSaleDateForRecalculate.Rows(i).Item("SaleDate"), "dd-MM-yyyy") _
                            & ", ShopID = " & dtGroupOfSaleDateForRecalculate.Rows(i).Item("ShopID") _
                            & ", SalePrice = " & Format(dtGroupOfSaleDateForRecalculate.Rows(i).Item("SalePrice"), "#,##0.00") _
                            & ", RowCount = " & dtGroupOfSaleDateForRecalculate.Rows(i).Item("RowCount") _
                            & ", UpdateDate = " & Format(dtGroupOfSaleDateForRecalculate.Rows(i).Item("UpdateDate"), "dd-MM-yyyy HH:mm:ss")
            WriteDataToLogFile(xmlFileName, sqlCommand, objCnn.ServerThread, 0)
        Next

        ' The temp table is dropped explicitly because the same connection may serve the next
        ' import.
        sqlCommand = "Drop Temporary Table If Exists ReCalculateSummarySale" & tempTableSuffix & ";"
        Return dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Applies HQ's acknowledgement of exported sales at a branch. Every transaction on the listed
    ''' shop and sale dates is first marked 2, those HQ lists as received are raised to 1, and
    ''' whatever is still 2 is reset to 0. Does nothing when the dataset lacks
    ''' TransactionAlreadyAtHQ_SaleDate or when
    ''' ExportDataMySQL.IsExportSaleDataOnlyAlreadyExportToHQIs0ToWebService returns True.
    ''' </summary>
    Public Shared Sub SetAlreadyExportToHQAtBranchForAutoExportIncludeSale(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                         ByVal objTrans As MySqlTransaction, ByVal dsUpdateData As DataSet, _
                                                         ByVal toShopID As Integer, _
                                                         ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String)
        Dim sqlCommand, logMsg As String
        Dim dtTransactionCode As DataTable
        Dim i As Integer
        Dim isExecuteCommand As Boolean

        If dsUpdateData.Tables.Contains("TransactionAlreadyAtHQ_SaleDate") = False Then
            Return
        End If

        If ExportDataMySQL.IsExportSaleDataOnlyAlreadyExportToHQIs0ToWebService(dbUtil, objCnn, objTrans) = True Then
            Exit Sub
        End If

        'Reset AlreadyExportToHQ
        logMsg = "Set AlreadyExportToHQ At Branch : Start"
        WriteDataToLogFile(logMsg, "", objCnn.ServerThread, 0)

        dtTransactionCode = dsUpdateData.Tables("TransactionAlreadyAtHQ_SaleDate")
        For i = 0 To dtTransactionCode.Rows.Count - 1
            ' Marks every transaction of this shop and date with 2 as a pending state, which later
            ' steps move to 1 or 0.
            sqlCommand = "Update OrderTransaction Set AlreadyExportToHQ = 2 Where SaleDate = " _
                            & FormatDateForMySQL(CDate(dtTransactionCode.Rows(i).Item("SaleDate"))) _
                            & " AND ShopID = " & CInt(dtTransactionCode.Rows(i).Item("ProductLevelID"))
            dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

            logMsg = "Set AlreadyExportToHQ At Branch : Reset Already Export To HQ for ShopID = " & dtTransactionCode.Rows(i).Item("ProductLevelID") _
                            & ", SaleDate = " & Format(dtTransactionCode.Rows(i).Item("SaleDate"), "dd-MM-yyyy")
            WriteDataToLogFile(logMsg, "", objCnn.ServerThread, 0)
        Next

        'Update Already Export To HQ
        Dim rowCount As Integer = 0
        Dim computerIDOfPreviousData As Integer = 0
        Dim transactionCode As StringBuilder = New StringBuilder
        Dim dtEditedAfterHQ As DataTable
        Dim drOfSpecificComputerID() As DataRow


        dtTransactionCode = dsUpdateData.Tables("TransactionAlreadyAtHQ_Transaction")
        ' The edited-after-export check only runs when the transaction list carries an UpdateDate
        ' column; without it, every listed transaction is confirmed.
        If dtTransactionCode.Columns.Contains("UpdateDate") = True Then
            ' This scratch table is named only by toShopID. It is TEMPORARY, so it belongs to this
            ' connection, and gets its index in the CREATE, since DDL on an ordinary table, and
            ' any ALTER TABLE, would commit objTrans.
            sqlCommand = "Drop Temporary Table If Exists CheckTransactionAlreadyExportToHQ" & toShopID & ";"
            dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

            sqlCommand = "Create Temporary Table If NOT Exists CheckTransactionAlreadyExportToHQ" & toShopID & "  (TransactionID int NOT NULL, " _
                            & "ComputerID int NOT NULL, UpdateDate datetime NULL, INDEX DocumentIndex (TransactionID, ComputerID)) "
            dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

            rowCount = 0
            isExecuteCommand = False
            transactionCode = New StringBuilder
            ' Uses the same batching as the summary recalculation: one pass past the last row
            ' flushes the remainder, and a batch is sent once 800 tuples are queued.
            For i = 0 To dtTransactionCode.Rows.Count
                If i = 0 Then
                    isExecuteCommand = False
                ElseIf i = dtTransactionCode.Rows.Count Then
                    isExecuteCommand = True
                ElseIf rowCount >= 800 Then
                    isExecuteCommand = True
                Else
                    isExecuteCommand = False
                End If

                If isExecuteCommand = True Then
                    sqlCommand = transactionCode.ToString
                    sqlCommand = "Insert INTO CheckTransactionAlreadyExportToHQ" & toShopID & "(TransactionID, ComputerID, UpdateDate) VALUES" _
                                    & Mid(sqlCommand, 1, Len(sqlCommand) - 2) & ";"
                    dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)
                    transactionCode = New StringBuilder
                    rowCount = 0
                End If

                If i = dtTransactionCode.Rows.Count Then
                    Exit For
                End If

                If IsDBNull(dtTransactionCode.Rows(i).Item("UpdateDate")) = False Then
                    logMsg = FormatDateTimeForMySQL(CDate(dtTransactionCode.Rows(i).Item("UpdateDate")))
                Else
                    logMsg = "NULL"
                End If
                sqlCommand = "(" & CInt(dtTransactionCode.Rows(i).Item("TransactionID")) & ", " & CInt(dtTransactionCode.Rows(i).Item("ComputerID")) _
                                & ", " & logMsg & "), "
                transactionCode.Append(sqlCommand)
                rowCount = rowCount + 1
            Next

            'Check Transaction Edit After Insert into CheckTransactionAlreadyExportToHQ
            sqlCommand = "Select d.TransactionID, d.ComputerID From CheckTransactionAlreadyExportToHQ" & toShopID & " d, OrderTransaction ot " _
                            & "Where d.TransactionID = ot.TransactionID AND d.ComputerID = ot.ComputerID AND " _
                            & " ot.UpdateDate > d.UpdateDate "
            ' Finds transactions edited at the branch after the copy HQ received, by comparing the
            ' local UpdateDate with the one sent back. A NULL UpdateDate in the list never
            ' matches, because a comparison with NULL is not true.
            dtEditedAfterHQ = dbUtil.List(sqlCommand, objCnn, objTrans)
            For i = 0 To dtEditedAfterHQ.Rows.Count - 1
                ' These transactions are removed from the list so they are not set to 1 and fall
                ' back to 0 at the end. Delete followed by AcceptChanges takes the rows out of
                ' Rows, which also changes the caller's dataset, since it is the same DataTable
                ' object.
                drOfSpecificComputerID = dtTransactionCode.Select("TransactionID = " & dtEditedAfterHQ.Rows(i).Item("TransactionID") _
                                            & " AND ComputerID = " & dtEditedAfterHQ.Rows(i).Item("ComputerID"))
                For kk As Integer = 0 To drOfSpecificComputerID.Length - 1
                    drOfSpecificComputerID(kk).Delete()
                Next
                dtTransactionCode.AcceptChanges()
            Next


        End If

        ' Builds IN lists of TransactionID per ComputerID. A batch is flushed when 800 IDs are
        ' queued or when ComputerID differs from the previous row, so each UPDATE names one
        ' ComputerID. Unsorted rows still give correct results, only in more and smaller
        ' statements. Example: rows (1,10), (1,11), (2,5) give ComputerID 1 with 10, 11 at i = 2,
        ' then ComputerID 2 with 5 in the extra pass.
        For i = 0 To dtTransactionCode.Rows.Count
            ' rowCount and transactionCode start empty here, either from their declarations or
            ' from the earlier loop's final flush.
            If i = 0 Then
                isExecuteCommand = False
            ElseIf i = dtTransactionCode.Rows.Count Then
                isExecuteCommand = True
            ElseIf rowCount = 800 Then
                isExecuteCommand = True
            ElseIf computerIDOfPreviousData <> dtTransactionCode.Rows(i).Item("ComputerID") Then
                isExecuteCommand = True
            Else
                isExecuteCommand = False
            End If

            If isExecuteCommand = True Then
                sqlCommand = transactionCode.ToString
                sqlCommand = Mid(sqlCommand, 1, Len(sqlCommand) - 2)

                logMsg = "Set AlreadyExportToHQ At Branch : Set AlreadyExportToHQ for " _
                                & "ComputerID = " & computerIDOfPreviousData & ", TransactionStatusID IN (" & sqlCommand & ")."
                WriteDataToLogFile(logMsg, "", objCnn.ServerThread, 0)

                ' Only rows still pending at 2 are confirmed, so transactions outside the listed
                ' sale dates keep their value.
                sqlCommand = "Update OrderTransaction Set AlreadyExportToHQ = 1 Where " _
                                & "ComputerID = " & computerIDOfPreviousData & " AND TransactionID IN (" & sqlCommand & ") " _
                                & "AND AlreadyExportToHQ = 2 "
                dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

                transactionCode = New StringBuilder
                rowCount = 0
            End If

            If i = dtTransactionCode.Rows.Count Then
                Exit For
            End If

            computerIDOfPreviousData = CInt(dtTransactionCode.Rows(i).Item("ComputerID"))
            transactionCode.Append(CInt(dtTransactionCode.Rows(i).Item("TransactionID")) & ", ")
            rowCount = rowCount + 1
        Next

        ' A transaction still at 2 was on a listed date but was either not confirmed by HQ or
        ' edited after HQ's copy, and 0 lets it be exported again. This statement is not limited
        ' to the listed dates, so it clears any 2 in the table.
        sqlCommand = "Update OrderTransaction Set AlreadyExportToHQ = 0 Where AlreadyExportToHQ = 2 "
        dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

        logMsg = "Set AlreadyExportToHQ At Branch : Finish."
        WriteDataToLogFile(logMsg, " ", objCnn.ServerThread, 0)
    End Sub

    ''' <summary>
    ''' Collects the MemberID values of dtRedeemHistory into a comma-separated list and rebuilds
    ''' those totals through the string overload. An empty table returns 0 without touching the
    ''' database, and duplicate members only repeat in the IN list.
    ''' </summary>
    Public Shared Function CalculateCurrentTotalRedeemPoint(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal objTrans As MySqlTransaction, _
                                                            ByVal dtRedeemHistory As DataTable, _
                                                            ByVal fromShopID As Integer, _
                                                            ByVal updateDate As String) As Integer

        Dim i As Integer
        Dim groupOfMemberID As String

        If dtRedeemHistory.Rows.Count = 0 Then
            Return 0
        End If
        groupOfMemberID = ""
        For i = 0 To dtRedeemHistory.Rows.Count - 1
            groupOfMemberID = groupOfMemberID & CInt(dtRedeemHistory.Rows(i).Item("MemberID")) & ", "
        Next
        ' Mid removes the final ", ".
        groupOfMemberID = Mid(groupOfMemberID, 1, Len(groupOfMemberID) - 2)

        Return CalculateCurrentTotalRedeemPoint(dbUtil, objCnn, objTrans, groupOfMemberID, updateDate)

    End Function

    ''' <summary>
    ''' Rebuilds RewardPointSummary for the members in groupOfMemberID, which is placed unquoted in
    ''' the SQL and so must be a comma-separated list of numeric IDs. updateDate is also inserted as
    ''' given, so it must already be a SQL literal. Returns 0 in all cases.
    ''' </summary>
    Public Shared Function CalculateCurrentTotalRedeemPoint(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal objTrans As MySqlTransaction, _
                                                            ByVal groupOfMemberID As String, _
                                                            ByVal updateDate As String) As Integer

        Dim sqlCommand As String
        Dim dtRedeemHistory, dtLastTransferPointDate As DataTable
        Dim i As Integer
        Dim isExecCommand As Boolean
        Dim lastTransferPointDate As Date
        Dim groupOfInfo As StringBuilder


        ' Rows with a zero InsertAtHQDateTime take their HistoryDateTime, so the Max taken below
        ' yields a real time for them.
        sqlCommand = "Update RewardPointHistory Set InsertAtHQDateTime = HistoryDateTime Where MemberID IN " _
                        & "(" & groupOfMemberID & ") AND InsertAtHQDateTime = {d '0000-00-00'} "
        dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

        ' Points with a PointDate before the latest TransferPointDate in the backup log are left
        ' out of the sum.
        sqlCommand = "Select Max(TransferPointDate) as TransferPointDate From RewardPointHistoryBackupLog "
        dtLastTransferPointDate = dbUtil.List(sqlCommand, objCnn, objTrans)
        If dtLastTransferPointDate.Rows.Count = 0 Then
            ' When there are no log rows or the maximum is NULL, the date keeps its default value,
            ' the PointDate filter below is skipped, and all history is summed.
            lastTransferPointDate = Nothing
        ElseIf IsDBNull(dtLastTransferPointDate.Rows(0).Item("TransferPointDate")) = True Then
            lastTransferPointDate = Nothing
        Else
            lastTransferPointDate = CDate(dtLastTransferPointDate.Rows(0).Item("TransferPointDate"))
        End If

        sqlCommand = "Select MemberID, Sum(TotalPoint) as TotalPoint, Max(InsertAtHQDateTime) as UpdateDate From RewardPointHistory Where MemberID IN (" _
                        & groupOfMemberID & ") "
        If lastTransferPointDate <> Nothing Then
            sqlCommand = sqlCommand & " AND PointDate >= " & FormatDateForMySQL(lastTransferPointDate) & " "
        End If
        sqlCommand = sqlCommand & "Group By MemberID "
        dtRedeemHistory = dbUtil.List(sqlCommand, objCnn, objTrans)

        ' Existing totals for every listed member are deleted, so a member without matching
        ' history ends with no summary row rather than a zero row.
        sqlCommand = "Delete From RewardPointSummary Where MemberID IN (" & groupOfMemberID & ") "
        dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)

        If dtRedeemHistory.Rows.Count > 0 Then
            isExecCommand = False

            groupOfInfo = New StringBuilder
            ' Batches hold up to 3000 rows, with a flush at each multiple of 3000 and one in the
            ' extra pass past the last row. Example: 7,000 rows give inserts at i = 3000, 6000 and
            ' 7000 with 3000, 3000 and 1000 tuples.
            For i = 0 To dtRedeemHistory.Rows.Count
                If i = 0 Then
                    isExecCommand = False
                ElseIf i = dtRedeemHistory.Rows.Count Then
                    isExecCommand = True
                ElseIf i Mod 3000 = 0 Then
                    isExecCommand = True
                Else
                    isExecCommand = False
                End If

                If isExecCommand = True Then
                    sqlCommand = groupOfInfo.ToString

                    If sqlCommand <> "" Then
                        sqlCommand = "Insert INTO RewardPointSummary(MemberID, TotalPoint, UpdateDate) VALUES " _
                                        & Mid(sqlCommand, 1, Len(sqlCommand) - 2)

                        dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)
                    End If

                    groupOfInfo = New StringBuilder
                End If

                If i = dtRedeemHistory.Rows.Count Then
                    Exit For
                End If

                ' A NULL sum is replaced by 0 in the DataTable so that CDec below has a value.
                If IsDBNull(dtRedeemHistory.Rows(i).Item("TotalPoint")) = True Then
                    dtRedeemHistory.Rows(i).Item("TotalPoint") = 0
                End If

                ' Without a history timestamp, the caller's updateDate literal is written
                ' unchanged.
                If IsDBNull(dtRedeemHistory.Rows(i).Item("UpdateDate")) = True Then
                    sqlCommand = updateDate
                Else
                    sqlCommand = FormatDateTimeForMySQL(CDate(dtRedeemHistory.Rows(i).Item("UpdateDate")))
                End If

                ' InvariantCulture keeps "." as the decimal separator in the SQL, whatever the
                ' machine's culture.
                groupOfInfo.Append("(" & dtRedeemHistory.Rows(i).Item("MemberID") & ", " _
                                        & CDec(dtRedeemHistory.Rows(i).Item("TotalPoint")).ToString(CultureInfo.InvariantCulture) & ", " & sqlCommand & "), ")
            Next
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Adds each row's TotalPoint to the member's current total, or inserts a new summary row when
    ''' the member has none. Example: an existing total of 120 and a row with -20 leave 100. The
    ''' function sets no return value, so it returns 0 on every path.
    ''' </summary>
    Public Shared Function UpdateCurrentTotalRedeemPoint(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal objTrans As MySqlTransaction, _
                                                            ByVal dtRedeemHistory As DataTable, _
                                                            ByVal updateDate As String) As Integer

        Dim i As Integer
        Dim groupOfMemberID, sqlCommand As String
        Dim dtCurrentRewardPointSummary As DataTable
        Dim drCheck() As DataRow

        If dtRedeemHistory.Rows.Count = 0 Then
            Exit Function
        End If

        groupOfMemberID = ""
        For i = 0 To dtRedeemHistory.Rows.Count - 1
            groupOfMemberID = groupOfMemberID & CInt(dtRedeemHistory.Rows(i).Item("MemberID")) & ", "
        Next
        groupOfMemberID = Mid(groupOfMemberID, 1, Len(groupOfMemberID) - 2)

        ' Current summaries are read once before the loop, so each row's choice between insert and
        ' update rests on this snapshot.
        sqlCommand = "Select * From RewardPointSummary Where MemberID IN (" & groupOfMemberID & ") "
        dtCurrentRewardPointSummary = dbUtil.List(sqlCommand, objCnn, objTrans)

        For i = 0 To dtRedeemHistory.Rows.Count - 1
            drCheck = dtCurrentRewardPointSummary.Select("MemberID = " & CInt(dtRedeemHistory.Rows(i).Item("MemberID")))
            If drCheck.Length = 0 Then
                sqlCommand = "Insert INTO RewardPointSummary(MemberID, TotalPoint, UpdateDate) VALUES(" _
                                & CInt(dtRedeemHistory.Rows(i).Item("MemberID")) & "," & CDec(dtRedeemHistory.Rows(i).Item("TotalPoint")).ToString(CultureInfo.InvariantCulture) _
                                & ", " & updateDate & ") "
            Else
                ' The update is relative, so applying the same dtRedeemHistory twice adds its
                ' points twice.
                sqlCommand = "Update RewardPointSummary Set TotalPoint = TotalPoint + " & CDec(dtRedeemHistory.Rows(i).Item("TotalPoint")).ToString(CultureInfo.InvariantCulture) _
                                & ", UpdateDate = " & updateDate & " " _
                                & "Where MemberID = " & CInt(dtRedeemHistory.Rows(i).Item("MemberID"))
            End If
            dbUtil.sqlExecute(sqlCommand, objCnn, objTrans)
        Next

    End Function

End Class
