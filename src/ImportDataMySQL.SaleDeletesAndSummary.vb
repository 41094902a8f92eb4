' Deletes rows in MySQL tables that match keys in incoming DataTables, and replaces per-date
' summary rows and per-computer product-group rows, always through the connection and transaction
' the caller passes in. Most delete methods share one batching loop. It walks the table one index
' past its last row and collects key IDs into a comma list. It sends a DELETE whenever the owning
' computer or shop changes, at every 9000th row, and once more at the end, so each statement is
' scoped to one owner. The replace methods delete existing rows for the affected keys first and
' then pass the remaining rows to AddBlockOfDataInToDatabase on the same transaction.
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSe_ManageData_Class.ManageDataFileAndFolderModule
Imports pRoMiSeProgramProperty.CShopConfigurationInfoClass
Imports pRoMiSeProgramProperty.CShopInfoClasspRoMiSe
Imports pRoMiSeProgramProperty.CHelpTableClasspRoMiSe
Imports pRoMiSeProgramProperty.CProductStockClasspRoMiSe
Imports pRoMiSeProgramProperty.COrderTransactionClasspRoMiSe
Imports pRoMiSeProgramProperty.CSaleDocumentClasspRoMiSe
Imports pRoMiSeProgramProperty.CComputerClasspRoMiSe
Imports pRoMiSeProgramProperty.CProductPremiumGroupClasspRoMiSe
Imports pRoMiSeProgramProperty.CPaymentTransactionClasspRoMiSe
Imports pRoMiSeProgramProperty.CShopShiftClasspRoMiSe
Imports pRoMiSeProgramProperty.CPromotionHappyHourClasspRoMiSe
Imports pRoMiSeProgramProperty.CAccessRightClass

Partial Public Class ImportDataMySQL

    ''' <summary>
    ''' Deletes the detail and order-detail rows of each full-tax invoice listed in dtEPrintFullTax,
    ''' in batches scoped to one FullTaxInvoiceComputerID. The table should be grouped by computer:
    ''' a computer that appears again after another one just starts a new batch. No return value is
    ''' assigned, and any error is rethrown so the caller can roll back objTrans.
    ''' </summary>
    Public Shared Function DeleteEPrintPTTFullTaxDataInAllTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                ByVal objCnn As MySqlConnection, _
                                                                ByVal objTrans As MySqlTransaction, _
                                                                ByVal dtEPrintFullTax As DataTable, _
                                                                ByVal dsSaleData As DataSet) As Integer
        Dim computerID As Integer, isDeleteData As Boolean, j As Integer
        Dim strFullTaxInvoiceID As New StringBuilder, strQuery As String, whereConStr As String
        Dim i As Integer

        Try

            ' If the table is empty, computerID stays 0 and the loop below runs once at i = 0,
            ' sending one DELETE with the "-1" placeholder list.
            If dtEPrintFullTax.Rows.Count <> 0 Then
                computerID = dtEPrintFullTax.Rows(0).Item("FullTaxInvoiceComputerID")
            End If

            ' The loop runs to Rows.Count inclusive, so the extra pass flushes the last batch. Row
            ' i is read only after the flush checks.
            For i = 0 To dtEPrintFullTax.Rows.Count
                ' A batch is flushed at the end, at each multiple of 9000, or when the computer
                ' changes. For ComputerIDs 1,1,2: at i = 2 the IDs of rows 0 and 1 are deleted
                ' with ComputerID = 1, then row 2 starts a new batch, which is flushed at i = 3.
                If i = dtEPrintFullTax.Rows.Count Or (i Mod 9000 = 0 And i <> 0) Then
                    isDeleteData = True
                ElseIf computerID <> dtEPrintFullTax.Rows(i).Item("FullTaxInvoiceComputerID") Then
                    isDeleteData = True
                Else
                    isDeleteData = False
                End If

                If isDeleteData = True Then
                    whereConStr = strFullTaxInvoiceID.ToString
                    If Trim(whereConStr) <> "" Then
                        ' Drops the trailing ", " left by the last Append.
                        whereConStr = Mid(whereConStr, 1, Len(whereConStr) - 2)
                    Else
                        ' Keeps the IN list non-empty so the statement is still valid SQL when no
                        ' IDs were collected.
                        whereConStr = "-1"
                    End If

                    whereConStr = " FullTaxInvoiceID IN (" & whereConStr & ") AND FullTaxInvoiceComputerID = " & computerID

                    strQuery = "Delete From EPrintPTTFullTaxInvoiceDetail Where " & whereConStr
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)


                    strQuery = "Delete From EPrintPTTFullTaxInvoiceOrderDetail Where " & whereConStr
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)


                    ' Starts a fresh list so the next batch does not repeat IDs that were already
                    ' deleted.
                    strFullTaxInvoiceID = New StringBuilder

                    If i = dtEPrintFullTax.Rows.Count Then
                        Exit For
                    ElseIf computerID <> dtEPrintFullTax.Rows(i).Item("FullTaxInvoiceComputerID") Then
                        computerID = dtEPrintFullTax.Rows(i).Item("FullTaxInvoiceComputerID")
                    End If
                End If


                ' IDs are converted with CLng before being concatenated, so only numbers go into
                ' the IN list.
                strFullTaxInvoiceID.Append(CLng(dtEPrintFullTax.Rows(i).Item("FullTaxInvoiceID")) & ", ")

            Next i
        Catch ex As System.Exception

            Throw ex

        End Try


    End Function

    ''' <summary>
    ''' Deletes rows of the reload table named by reloadTableName by ReloadID, and the four TSC
    ''' issue/redeem detail tables by TSC_TransactionNo. Batches are scoped to one ComputerID and
    ''' follow the same flush rules as the other delete loops. An empty input returns 0 immediately.
    ''' reloadTableName goes into the SQL unchanged.
    ''' </summary>
    Public Shared Function DeleteTSCReloadDataInAllTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                         ByVal objCnn As MySqlConnection, _
                                                         ByVal objTrans As MySqlTransaction, _
                                                         ByVal dtReloadData As DataTable, _
                                                         ByVal reloadTableName As String) As Integer
        Dim computerID As Integer, isDeleteData As Boolean, j As Integer
        Dim strReloadID As New StringBuilder, strTransactionNo As New StringBuilder
        Dim strQuery As String, whereConStr As String, whereConStrForLinkTable As String
        Dim i As Integer

        Try

            If dtReloadData.Rows.Count <> 0 Then
                computerID = dtReloadData.Rows(0).Item("ComputerID")
            Else
                Return 0
            End If

            For i = 0 To dtReloadData.Rows.Count
                If i = dtReloadData.Rows.Count Or (i Mod 9000 = 0 And i <> 0) Then
                    isDeleteData = True
                ElseIf computerID <> dtReloadData.Rows(i).Item("ComputerID") Then
                    isDeleteData = True
                Else
                    isDeleteData = False
                End If

                If isDeleteData = True Then
                    ' Two parallel lists are kept for each batch: numeric ReloadIDs for the reload
                    ' table, and quoted transaction numbers for the linked TSC tables.
                    whereConStr = strReloadID.ToString

                    If Trim(whereConStr) <> "" Then
                        whereConStr = Mid(whereConStr, 1, Len(whereConStr) - 2)
                    Else
                        whereConStr = "-1"
                    End If

                    whereConStr = " ReloadID IN (" & whereConStr & ") AND ComputerID = " & computerID


                    whereConStrForLinkTable = strTransactionNo.ToString

                    If Trim(whereConStrForLinkTable) <> "" Then
                        whereConStrForLinkTable = Mid(whereConStrForLinkTable, 1, Len(whereConStrForLinkTable) - 2)
                    Else
                        ' The placeholder is quoted because TSC_TransactionNo values are compared
                        ' as strings.
                        whereConStrForLinkTable = "'-1'"
                    End If

                    whereConStrForLinkTable = " TSC_TransactionNo IN (" & whereConStrForLinkTable & ") AND ComputerID = " & computerID


                    strQuery = "Delete From " & reloadTableName & " Where " & whereConStr
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)

                    strQuery = "Delete From TSC_IssueCouponDetail Where " & whereConStrForLinkTable
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)

                    strQuery = "Delete From TSC_IssuePointDetail Where " & whereConStrForLinkTable
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)

                    strQuery = "Delete From TSC_RedeemCouponDetail Where " & whereConStrForLinkTable
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)

                    strQuery = "Delete From TSC_RedeemPointDetail Where " & whereConStrForLinkTable
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)

                    ' Both lists are reset together so that they always describe the same set of
                    ' rows.
                    strReloadID = New StringBuilder
                    strTransactionNo = New StringBuilder

                    If i = dtReloadData.Rows.Count Then
                        Exit For
                    ElseIf computerID <> dtReloadData.Rows(i).Item("ComputerID") Then
                        computerID = dtReloadData.Rows(i).Item("ComputerID")
                    End If
                End If


                strReloadID.Append(CLng(dtReloadData.Rows(i).Item("ReloadID")) & ", ")
                ' Transaction numbers are text, so each one is escaped with
                ' MySqlHelper.EscapeString and wrapped in single quotes before it joins the IN
                ' list.
                strTransactionNo.Append("'" & MySqlHelper.EscapeString(Convert.ToString(dtReloadData.Rows(i).Item("TSC_TransactionNo"))) & "', ")
            Next i
        Catch ex As System.Exception

            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Replaces ProductGroupByComputer rows for the computers of one shop. It first deletes every
    ''' row belonging to any computer linked to shopID in ComputerAccess or named in updateData. It
    ''' then inserts updateData and returns the string produced by AddBlockOfDataInToDatabase.
    ''' </summary>
    Public Shared Function UpdateDataForComputerByProductGroup(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                               ByVal objCnn As MySqlConnection, _
                                                               ByVal objTrans As MySqlTransaction, _
                                                               ByVal updateData As DataTable, _
                                                               ByVal shopID As Integer, _
                                                               ByVal isWriteSQLLog As Boolean, _
                                                               ByVal xmlFileName As String) As String
        Dim dtData As DataTable
        Dim computerID As Integer
        Dim strQuery As String, computerIDList As String
        Dim i As Integer

        ' shopID is matched against ComputerAccess.ProductLevelID, so product level and shop are
        ' keyed by the same number here.
        strQuery = "Select ComputerID From ComputerAccess Where ProductLevelID = " & shopID
        dtData = dbUtil.List(strQuery, objCnn, objTrans)

        computerIDList = ""

        For i = 0 To dtData.Rows.Count - 1
            computerIDList &= dtData.Rows(i).Item("ComputerID") & ", "
        Next i

        For i = 0 To updateData.Rows.Count - 1
            ' Computers may appear in both sources or in several rows. The duplicates in the IN
            ' list are harmless.
            computerIDList &= CInt(updateData.Rows(i).Item("ComputerID")) & ", "
        Next i

        ' With no computers from either source, no DELETE is sent and the insert below still runs.
        If computerIDList <> "" Then
            'Delete all ProductGroupByComputer for all computerID
            strQuery = "Delete From ProductGroupByComputer Where ComputerID IN (" & Mid(computerIDList, 1, Len(computerIDList) - 2) & ") "

            ' Logs the statement to xmlFileName before running it, so the log shows it even if it
            ' fails.
            If isWriteSQLLog Then
                WriteSQLStatementLogFile(xmlFileName, "Delete ProductGroupByComputer", strQuery)
            End If
            dbUtil.sqlExecute(strQuery, objCnn, objTrans)
        End If


        ' The insert must come after the delete on the same transaction, or the rows just written
        ' would be removed again.
        Return AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, updateData, "ProductGroupByComputer", isWriteSQLLog, xmlFileName)

    End Function

    ''' <summary>
    ''' Deletes expense or cash-out transactions and their detail rows by TransactionID, in batches
    ''' scoped to one ComputerID. isForExpense picks which pair of tables is affected. The batching
    ''' and the "-1" placeholder work as in the other delete loops.
    ''' </summary>
    Public Shared Function DeleteExpenseOrCashoutTransactionDataInAllTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                           ByVal objCnn As MySqlConnection, _
                                                                           ByVal objTrans As MySqlTransaction, _
                                                                           ByVal dtData As DataTable, _
                                                                           ByVal isForExpense As Boolean) As Integer
        Dim computerID As Integer, isDeleteData As Boolean, j As Integer
        Dim strTransactionID As New StringBuilder, strQuery As String, whereConStr As String
        Dim i As Integer

        Try

            If dtData.Rows.Count <> 0 Then
                computerID = dtData.Rows(0).Item("ComputerID")
            End If

            For i = 0 To dtData.Rows.Count
                If i = dtData.Rows.Count Or (i Mod 9000 = 0 And i <> 0) Then
                    isDeleteData = True
                ElseIf computerID <> dtData.Rows(i).Item("ComputerID") Then
                    isDeleteData = True
                Else
                    isDeleteData = False
                End If

                If isDeleteData = True Then
                    whereConStr = strTransactionID.ToString
                    If Trim(whereConStr) <> "" Then
                        whereConStr = Mid(whereConStr, 1, Len(whereConStr) - 2)
                    Else
                        whereConStr = "-1"
                    End If

                    whereConStr = " TransactionID IN (" & whereConStr & ") AND ComputerID = " & computerID

                    ' Both tables in the chosen pair are keyed by the same TransactionID and
                    ' ComputerID condition, so one WHERE string serves both statements.
                    If isForExpense = True Then
                        strQuery = "Delete From ExpenseOrderTransaction Where " & whereConStr
                        dbUtil.sqlExecute(strQuery, objCnn, objTrans)

                        strQuery = "Delete From ExpenseOrderDetail Where " & whereConStr
                        dbUtil.sqlExecute(strQuery, objCnn, objTrans)
                    Else
                        strQuery = "Delete From CashOutOrderTransaction Where " & whereConStr
                        dbUtil.sqlExecute(strQuery, objCnn, objTrans)

                        strQuery = "Delete From CashOutOrderDetail Where " & whereConStr
                        dbUtil.sqlExecute(strQuery, objCnn, objTrans)
                    End If

                    strTransactionID = New StringBuilder

                    If i = dtData.Rows.Count Then
                        Exit For
                    ElseIf computerID <> dtData.Rows(i).Item("ComputerID") Then
                        computerID = dtData.Rows(i).Item("ComputerID")
                    End If
                End If

                strTransactionID.Append(CLng(dtData.Rows(i).Item("TransactionID")) & ", ")
            Next i
        Catch ex As System.Exception

            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Deletes Document and DocDetail rows by DocumentID. Batches here are scoped to ShopID instead
    ''' of ComputerID, with the same 9000-row cap and a final flush on the extra pass.
    ''' </summary>
    Public Shared Function DeleteSaleDocumentDataInAllTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                            ByVal objCnn As MySqlConnection, _
                                                            ByVal objTrans As MySqlTransaction, _
                                                            ByVal dtSaleDocData As DataTable) As Integer
        Dim shopID As Integer, isDeleteData As Boolean, j As Integer
        Dim strDocumentID As New StringBuilder, strQuery As String, whereConStr As String
        Dim i As Integer

        Try

            If dtSaleDocData.Rows.Count <> 0 Then
                shopID = dtSaleDocData.Rows(0).Item("ShopID")
            End If

            For i = 0 To dtSaleDocData.Rows.Count
                If i = dtSaleDocData.Rows.Count Or (i Mod 9000 = 0 And i <> 0) Then
                    isDeleteData = True
                ElseIf shopID <> dtSaleDocData.Rows(i).Item("ShopID") Then
                    isDeleteData = True
                Else
                    isDeleteData = False
                End If

                If isDeleteData = True Then
                    whereConStr = strDocumentID.ToString

                    If Trim(whereConStr) <> "" Then
                        whereConStr = Mid(whereConStr, 1, Len(whereConStr) - 2)
                    Else
                        whereConStr = "-1"
                    End If

                    ' Each DELETE covers one shop. For ShopIDs 3,3,4 the first statement removes
                    ' two documents with ShopID = 3 and the second removes one with ShopID = 4.
                    whereConStr = " DocumentID IN (" & whereConStr & ") AND ShopID = " & shopID

                    strQuery = "Delete From Document Where " & whereConStr
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)

                    strQuery = "Delete From DocDetail Where " & whereConStr
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)


                    strDocumentID = New StringBuilder

                    If i = dtSaleDocData.Rows.Count Then
                        Exit For
                    ElseIf shopID <> dtSaleDocData.Rows(i).Item("ShopID") Then
                        shopID = dtSaleDocData.Rows(i).Item("ShopID")
                    End If
                End If

                strDocumentID.Append(CLng(dtSaleDocData.Rows(i).Item("DocumentID")) & ", ")
            Next i
        Catch ex As System.Exception

            Throw ex

        End Try
    End Function

    Public Shared Function DeleteShopLinkTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                               ByVal objCnn As MySqlConnection, _
                                               ByVal objTrans As MySqlTransaction, _
                                               ByVal tableName As String, _
                                               ByVal shopID As Integer) As Integer
        ' Convenience overload that assumes the shop column is named ShopID.
        Return DeleteShopLinkTable(dbUtil, objCnn, objTrans, tableName, "ShopID", shopID)
    End Function
    ''' <summary>
    ''' Deletes every row in tableName whose shopIDFieldName column equals shopID and returns the
    ''' value sqlExecute returns. Both names are concatenated into the SQL as written, so they must
    ''' be valid identifiers.
    ''' </summary>
    Public Shared Function DeleteShopLinkTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                               ByVal objCnn As MySqlConnection, _
                                               ByVal objTrans As MySqlTransaction, _
                                               ByVal tableName As String, _
                                               ByVal shopIDFieldName As String, _
                                               ByVal shopID As Integer) As Integer
        Dim strQuery As String
        strQuery = "Delete From " & tableName & " Where " & shopIDFieldName & " = " & shopID
        Return dbUtil.sqlExecute(strQuery, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Deletes SummarySaleByDate and SummaryPaymentByDate rows for the shop and sale-date pairs in
    ''' dtDelSummary, with one pair of statements per run of rows sharing a ShopID. Unlike the other
    ''' delete loops, there is no row cap, so one run's dates all go into a single IN list.
    ''' </summary>
    Public Shared Sub DeleteSummarySaleData(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                            ByVal objCnn As MySqlConnection, _
                                            ByVal objTrans As MySqlTransaction, _
                                            ByVal dtDelSummary As DataTable)
        ' shopID = -1 marks that no row has been read yet, so the first pass never sends a DELETE.
        Dim isDeleteSummaryData As Boolean, shopID As Integer = -1
        Dim saleDateList As String = "", i As Integer

        ' With an empty table the only pass has shopID still -1, so nothing is deleted and the
        ' loop exits.
        For i = 0 To dtDelSummary.Rows.Count
            'Delete Data form SummarySaleByDate and SummaryPaymentByDate
            If shopID = -1 Then
                isDeleteSummaryData = False
            ElseIf i = dtDelSummary.Rows.Count Then
                ' On the extra pass after the last row, the dates of the final shop are flushed.
                isDeleteSummaryData = True
            ElseIf shopID <> dtDelSummary.Rows(i).Item("ShopID") Then
                isDeleteSummaryData = True
            Else
                isDeleteSummaryData = False
            End If

            If isDeleteSummaryData Then
                ' Strips the trailing ", " from the date list built below.
                saleDateList = Mid(saleDateList, 1, Len(saleDateList) - 2)
                Dim deleteQuery As String = "Delete From SummarySaleByDate Where ProductLevelID = " & shopID & " AND SaleDate IN (" & saleDateList & ")"
                dbUtil.sqlExecute(deleteQuery, objCnn, objTrans)

                deleteQuery = "Delete From SummaryPaymentByDate Where ProductLevelID = " & shopID & " AND SaleDate IN (" & saleDateList & ")"
                dbUtil.sqlExecute(deleteQuery, objCnn, objTrans)

                saleDateList = ""
            End If

            If i = dtDelSummary.Rows.Count Then
                Exit For
            Else
                ' The current row is taken after any flush, so it always opens or extends the
                ' batch for its own shop. For ShopIDs 1,1,2 the dates of rows 0 and 1 are deleted
                ' at i = 2 with ProductLevelID = 1.
                shopID = dtDelSummary.Rows(i).Item("ShopID")

                saleDateList &= FormatDateForMySQL(dtDelSummary.Rows(i).Item("SaleDate")) & ", "
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Replaces summary rows in tableName for each ProductLevelID and SaleDate in updateData, then
    ''' inserts the remaining rows and returns AddBlockOfDataInToDatabase's result. When
    ''' checkForUpdateDate is set, incoming rows no newer than the stored row are dropped first.
    ''' updateData is changed in place.
    ''' </summary>
    Public Shared Function UpdateSummarySaleOrPaymentByDate(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                             ByVal objCnn As MySqlConnection, _
                                                             ByVal objTrans As MySqlTransaction, _
                                                             ByVal tableName As String, _
                                                             ByVal updateData As DataTable, _
                                                             ByVal fromShopID As Integer, _
                                                             ByVal checkForUpdateDate As Boolean, _
                                                             ByVal isWriteSQLLog As Boolean, _
                                                             ByVal xmlFileName As String) As String
        Dim strQuery As String
        Dim i As Integer
        Dim productLevelID As Integer, saleDate As Date
        Dim recDate As String

        If updateData.Rows.Count = 0 Then
            Return ""
        End If

        If checkForUpdateDate = True Then
            ' The temporary table name includes the shop and the connection's server thread ID, so
            ' concurrent connections or shops each get their own table.
            Dim tempTableSuffix As String = fromShopID & "_" & objCnn.ServerThread

            ' Drops any leftover table with this name so the inserts below start empty.
            strQuery = "Drop Temporary Table If Exists UpdateSummarySale" & tempTableSuffix & ";"
            dbUtil.sqlExecute(strQuery, objCnn, objTrans)

            ' The scratch table is TEMPORARY, so its CREATE and DROP do not commit the work done
            ' earlier on objTrans.
            strQuery = "Create Temporary Table If NOT Exists UpdateSummarySale" & tempTableSuffix & "  (ProductLevelID int NOT NULL, SaleDate date, UpdateDate datetime NULL) "
            dbUtil.sqlExecute(strQuery, objCnn, objTrans)


            Dim strBuild As New StringBuilder, bufferedRowCount As Integer
            ' Rows are inserted in multi-row VALUES batches of 800. Because the method returned
            ' early on zero rows, no batch is ever empty. For 1600 rows, batches are sent at i =
            ' 800 and at i = 1600.
            For i = 0 To updateData.Rows.Count
                Dim isExecQuery As Boolean

                If i = updateData.Rows.Count Then
                    isExecQuery = True
                ElseIf bufferedRowCount = 800 Then
                    isExecQuery = True
                Else
                    isExecQuery = False
                End If

                If isExecQuery = True Then
                    strQuery = strBuild.ToString
                    strQuery = "Insert INTO UpdateSummarySale" & tempTableSuffix & "(ProductLevelID, SaleDate, UpdateDate) VALUES" & Mid(strQuery, 1, Len(strQuery) - 2)
                    dbUtil.sqlExecute(strQuery, objCnn, objTrans)

                    strBuild = New StringBuilder
                    bufferedRowCount = 0
                End If

                If i = updateData.Rows.Count Then
                    Exit For
                End If

                ' A DBNull UpdateDate is written as SQL NULL, which the filter below treats as not
                ' newer than anything.
                If IsDBNull(updateData.Rows(i).Item("UpdateDate")) = False Then
                    recDate = FormatDateTimeForMySQL(updateData.Rows(i).Item("UpdateDate"))
                Else
                    recDate = "NULL"
                End If
                saleDate = CDate(updateData.Rows(i).Item("SaleDate"))
                strBuild.Append("(" & CInt(updateData.Rows(i).Item("ProductLevelID")) & ", " _
                                & FormatDateForMySQL(saleDate) & "," _
                                & recDate & "), ")

                bufferedRowCount += 1
            Next i


            Dim dtData As DataTable, j As Integer
            ' Finds keys where the stored row is at least as recent as the incoming one, or where
            ' the incoming row has no UpdateDate. Those incoming rows must not overwrite what is
            ' stored.
            strQuery = "Select s.ProductLevelID, s.SaleDate From " & tableName & " s, UpdateSummarySale" & tempTableSuffix & " ur" & _
                       " Where s.ProductLevelID = ur.ProductLevelID AND s.SaleDate = ur.SaleDate AND " & _
                       " ((ur.UpdateDate <= s.UpdateDate) OR (ur.UpdateDate IS NULL))" & _
                       " Order By ProductLevelID, SaleDate "

            dtData = dbUtil.List(strQuery, objCnn, objTrans)

            For i = 0 To dtData.Rows.Count - 1
                saleDate = CDate(dtData.Rows(i).Item("SaleDate"))
                For j = 0 To updateData.Rows.Count - 1
                    If j >= updateData.Rows.Count Then
                        Exit For
                    End If

                    ' Removes every incoming row that matches the stale key. j is stepped back
                    ' after RemoveAt so the row that moves into slot j is also checked. The extra
                    ' j bound check guards against the shrinking Rows.Count.
                    If updateData.Rows(j).Item("ProductLevelID") = dtData.Rows(i).Item("ProductLevelID") _
                        And updateData.Rows(j).Item("SaleDate") = dtData.Rows(i).Item("SaleDate") Then
                        updateData.Rows.RemoveAt(j)
                        j -= 1
                    End If
                Next j
            Next i

            ' Drops the scratch table on this connection once the filter is done, so a later call
            ' starts clean.
            strQuery = "Drop Temporary Table If Exists UpdateSummarySale" & tempTableSuffix & ";"
            dbUtil.sqlExecute(strQuery, objCnn, objTrans)
        End If

        ' If every incoming row was filtered out, nothing is deleted or inserted.
        If updateData.Rows.Count = 0 Then
            Return ""
        End If

        productLevelID = CInt(updateData.Rows(0).Item("ProductLevelID"))
        saleDate = CDate(updateData.Rows(0).Item("SaleDate"))

        ' Sends one DELETE per run of adjacent rows that share a key. For keys
        ' (5,d1),(5,d1),(5,d2), the key (5,d1) is deleted at i = 2 and (5,d2) at i = 3. If equal
        ' keys are not adjacent, the same key is simply deleted again.
        For i = 0 To updateData.Rows.Count
            Dim isDeleteData As Boolean

            If i = updateData.Rows.Count Then
                isDeleteData = True
            ElseIf i = 0 Then
                isDeleteData = False
            ElseIf _
            productLevelID <> updateData.Rows(i).Item("ProductLevelID") _
            Or saleDate <> updateData.Rows(i).Item("SaleDate") Then
                isDeleteData = True
            Else
                isDeleteData = False
            End If

            If isDeleteData = True Then
                'Delete old data
                strQuery = "Delete From " & tableName & " Where ProductLevelID = " & productLevelID & " AND SaleDate = " & FormatDateForMySQL(saleDate)
                If isWriteSQLLog Then
                    WriteSQLStatementLogFile(xmlFileName, "Delete SummarySaleByDate", strQuery)
                End If
                dbUtil.sqlExecute(strQuery, objCnn, objTrans)
            End If

            If i = updateData.Rows.Count Then
                Exit For
            End If

            ' Tracks the key of row i so the next pass can tell whether a new run has begun.
            saleDate = CDate(updateData.Rows(i).Item("SaleDate"))
            productLevelID = CInt(updateData.Rows(i).Item("ProductLevelID"))
        Next i

        ' Inserts all rows left in updateData after the old rows for their keys were deleted on
        ' the same transaction.
        Return AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, updateData, tableName, isWriteSQLLog, xmlFileName)

    End Function

End Class
