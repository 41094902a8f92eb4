' Moves imported end-of-day, history and redeem-point rows into MySQL inside a transaction the
' caller supplies. Most routines first delete the rows a DataTable is about to replace, then hand
' the table to AddBlockOfDataInToDatabase or AddNewOrUpdateDataToDatabase for insertion. Rows are
' walked in order and split into groups by shop or computer, and into batches of at most 9000
' keys; each group or batch becomes one DELETE ... IN (...) statement, so unsorted input still
' works but yields one group per change of key. One routine rebuilds SessionEndDayDetail from
' per-terminal end-day rows through a temporary table named after the login computer, joined to
' OrderTransaction for receipt totals. Every statement uses the same connection and transaction,
' and most SQL texts can be written to the XML log when logging is on.
Imports pRoMiSe_ManageData_Class
Imports System.Text
Imports jalneNo_ProgramProperty_Class
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports jalneNoMySQLBackupAndRestore.jalneNoMySQLRestore

    Partial Public Class ImportDataMySQL


        ''' <summary>
        ''' Deletes the session dates present in dtEndDay per shop, and for
        ''' SessionTerminalEndDayDetail also per terminal, then inserts the whole table. The
        ''' table-name check ignores case.
        ''' </summary>
        Public Shared Function UpdateSessionEndDayDetailIntoDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
           ByVal objTrans As MySqlTransaction, ByVal dtEndDay As DataTable, ByVal tableName As String, _
           ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
            Dim i, j, k, prdLevelID, computerID As Integer
            Dim isNewGroup, isFromTerminalEndDay As Boolean
            Dim sbSessionDates As New StringBuilder, strSQL, strWhere, strWhere1 As String

            If UCase(tableName) = UCase("SessionTerminalEndDayDetail") Then
                isFromTerminalEndDay = True
            Else
                isFromTerminalEndDay = False
            End If
            Try
                ' With no rows, prdLevelID and computerID stay 0. The loop below still runs once
                ' at i = 0 and issues a delete with the placeholder date for ProductLevelID 0
                ' before the empty table is passed on.
                If dtEndDay.Rows.Count <> 0 Then
                    prdLevelID = dtEndDay.Rows(0).Item("ProductLevelID")
                    If isFromTerminalEndDay Then
                        computerID = dtEndDay.Rows(0).Item("FromComputerID")
                    Else
                        computerID = Nothing
                    End If
                End If

                ' The loop runs one past the last row so that index Rows.Count can flush the final
                ' group. A group ends when the shop changes, when the terminal changes (terminal
                ' table only), or when 9000 rows have been collected. Example: 20000 rows of one
                ' shop flush at i = 9000, 18000 and 20000, giving deletes of 9000, 9000 and 2000
                ' dates.
                For i = 0 To dtEndDay.Rows.Count
                    If i = dtEndDay.Rows.Count Or ((i Mod 9000 = 0) And (i <> 0)) Then
                        isNewGroup = True
                    ElseIf prdLevelID <> dtEndDay.Rows(i).Item("ProductLevelID") Then
                        isNewGroup = True
                    Else
                        isNewGroup = False
                        If isFromTerminalEndDay Then
                            If computerID <> dtEndDay.Rows(i).Item("FromComputerID") Then
                                isNewGroup = True
                            End If
                        End If
                    End If
                    If isNewGroup Then
                        strWhere = sbSessionDates.ToString
                        If Trim(strWhere) <> "" Then
                            ' Drops the trailing ", " left by the last Append.
                            strWhere = Mid(strWhere, 1, Len(strWhere) - 2)
                        Else
                            ' An empty date list would make IN () invalid SQL, so a date ten years
                            ' ahead keeps the statement well formed.
                            strWhere = FormatDateForMySQL(Now.AddYears(10))
                        End If
                        '&& Xóa dữ liệu cũ đi
                        strWhere = " SessionDate IN (" & strWhere & ") AND ProductLevelID = " & prdLevelID
                        ' Terminal rows also remove the shop-level SessionEndDayDetail rows for
                        ' the same dates and shop, before the terminal filter is added.
                        If isFromTerminalEndDay Then
                            strSQL = "Delete From SessionEndDayDetail Where " & strWhere
                            If isWriteSQLLog Then
                                WriteSQLStatementLogFile(xmlFileName, "Delete " & tableName, strSQL)
                            End If
                            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                            ' The delete on the terminal table adds FromComputerID, so rows of
                            ' other terminals for the same dates stay in place.
                            strWhere = strWhere & " AND FromComputerID = " & computerID
                        End If
                        strSQL = "Delete From " & tableName & " Where " & strWhere
                        If isWriteSQLLog Then
                            WriteSQLStatementLogFile(xmlFileName, "Delete " & tableName, strSQL)
                        End If
                        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                        ' After the flush, the row at i starts the next group: its keys are loaded
                        ' below and it falls through to the Append, so no row is skipped.
                        sbSessionDates = New StringBuilder
                        If i = dtEndDay.Rows.Count Then
                            Exit For
                        End If
                        prdLevelID = dtEndDay.Rows(i).Item("ProductLevelID")
                        If isFromTerminalEndDay Then
                            computerID = dtEndDay.Rows(i).Item("FromComputerID")
                        End If
                    End If
                    sbSessionDates.Append(FormatDateForMySQL(dtEndDay.Rows(i).Item("Sessiondate")) & ", ")
                Next i
            Catch ex As Exception
                ' Rethrowing here means AddBlockOfDataInToDatabase is reached only when every
                ' delete succeeded.
                Throw ex
            End Try
            '&& Bắt đầu thêm dữ liệu
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtEndDay, tableName, isWriteSQLLog, xmlFileName)
        End Function

        ''' <summary>
        ''' Builds one SessionEndDayDetail row per shop and session date from terminal end-day rows,
        ''' taking the receipt count and paid total from OrderTransaction. It only inserts; clearing
        ''' the old rows for the same dates and shop happens in the terminal-table path of
        ''' UpdateSessionEndDayDetailIntoDatabase.
        ''' </summary>
        Public Shared Function InsertSessionEndDayDetailFromTerminalEndDay(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
            ByVal objTrans As MySqlTransaction, ByVal dtTerminalEndDay As DataTable, ByVal isWriteSQLLog As Boolean, _
            ByVal xmlFileName As String) As Integer
            Dim isNewGroup As Boolean
            Dim lastSessionDate As Date
            Dim lastProductLevelID, i, j, k, l As Integer
            Dim sSQL As New StringBuilder, strSQL, strWhere As String
            Dim dtFromTerminalEndDay, dtSessionEndDayDetailAddTable, dtSessionEndDaySummary As DataTable
            Dim receiptRow() As DataRow

            '&& Tạo bảng tạm thời để lưu những ngày cần phải insert dữ liệu Ngày kết ca tự động vào trong data
            strSQL = "Drop Temporary Table If Exists UpdateSessionEndDayFromTerminal" & GlobalVariable.LoginComputerID & ";"
            ' The temporary table name carries the login computer ID. It is dropped first, so a
            ' table left from an earlier run on this connection cannot collide or add stale keys.
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            strSQL = "CREATE TEMPORARY TABLE UpdateSessionEndDayFromTerminal" & GlobalVariable.LoginComputerID & " " & _
                "(SessionDate date, ProductLevelID int NOT NULL, FromComputerID int NOT NULL) "
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)

            ' Keys are inserted with multi-row VALUES statements of up to 9000 rows. i = 0 never
            ' flushes because nothing is buffered yet, and i = Rows.Count flushes the remainder
            ' before exiting.
            For i = 0 To dtTerminalEndDay.Rows.Count
                If i = 0 Then
                    isNewGroup = False
                ElseIf i = dtTerminalEndDay.Rows.Count Or ((i Mod 9000 = 0) And (i <> 0)) Then
                    isNewGroup = True
                Else
                    isNewGroup = False
                End If
                If isNewGroup Then
                    '&& Bắt đầu thêm dữ liệu (9000 dòng một)
                    strSQL = sSQL.ToString
                    If strSQL <> "" Then
                        strSQL = "Insert INTO UpdateSessionEndDayFromTerminal" & GlobalVariable.LoginComputerID & _
                            "(SessionDate, ProductLevelID, FromComputerID) VALUES" _
                            & Mid(strSQL, 1, Len(strSQL) - 2)
                        If isWriteSQLLog Then
                            WriteSQLStatementLogFile(xmlFileName, "Insert Data To UpdateSessionEndDayFromTerminal", strSQL)
                        End If
                        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                    End If
                    sSQL = New StringBuilder
                End If
                If i = dtTerminalEndDay.Rows.Count Then
                    Exit For
                End If
                ' Each buffered tuple ends in ", ", which Mid trims when the batch is flushed.
                sSQL.Append("(" & FormatDateForMySQL(dtTerminalEndDay.Rows(i).Item("SessionDate")) & ", " _
                    & FormatImportedValueForSQL(dtTerminalEndDay.Rows(i).Item("ProductLevelID")) & ", " & FormatImportedValueForSQL(dtTerminalEndDay.Rows(i).Item("FromComputerID")) & "), ")
            Next
            '&& Lấy dữ liệu thông tin kết ca từ Order Transaction (lấy theo từng ngày)

            strSQL = "Select ot.SaleDate, ot.ShopID, Count(*)/ Count(Distinct u.FromComputerID) as TotalReceipt, " & _
                " Sum(ReceiptPayPrice)/Count(Distinct u.FromComputerID) as TotalPayPrice, To_Days(ot.SaleDate) as SaleDateDay " & _
               "From OrderTransaction ot, UpdateSessionEndDayFromTerminal" & GlobalVariable.LoginComputerID & " u " & _
               "Where ot.ShopID = u.ProductLevelID AND ot.SaleDate = u.SessionDate AND " & _
               " ot.ReceiptID <> 0 AND ot.TransactionStatusID IN (2,5,8) " & _
               "Group By ot.SaleDate, ot.ShopID "
            ' The join repeats each OrderTransaction row once per terminal listed for that shop
            ' and date. Dividing Count and Sum by the distinct terminal count restores the true
            ' totals when each terminal appears once; for example, 10 receipts and 3 terminals
            ' give 30 joined rows, and 30 / 3 = 10. Only receipts with a non-zero ReceiptID and
            ' status 2, 5 or 8 are counted. To_Days gives an integer day key for DataTable.Select.
            dtSessionEndDaySummary = dbUtil.List(strSQL, objCnn, objTrans)

            strSQL = "Select ss.*, To_Days(ss.SessionDate) as SessionDateDay From SessionTerminalEndDayDetail ss, UpdateSessionEndDayFromTerminal" & GlobalVariable.LoginComputerID & " u " & _
            "Where ss.ProductLevelID = u.ProductLevelID AND ss.SessionDate = u.SessionDate " & _
                "Order By ss.ProductLevelID, ss.SessionDate, ss.EndDayDateTime DESC, ss.IsEndDay "
            ' Ordering by shop, date and EndDayDateTime descending puts the latest terminal
            ' end-day of each shop and date first, and only that first row is used below. In MySQL
            ' descending order, NULL end times sort after non-NULL ones.
            dtFromTerminalEndDay = dbUtil.List(strSQL, objCnn, objTrans)

            ' Nothing gives Date.MinValue and -1 matches no shop, so the first row always starts a
            ' new shop and date.
            lastSessionDate = Nothing
            lastProductLevelID = -1

            sSQL = New StringBuilder
            For k = 0 To dtFromTerminalEndDay.Rows.Count
                If k = 0 Then
                    isNewGroup = False
                ElseIf k = dtFromTerminalEndDay.Rows.Count Or ((j Mod 9000 = 0) And (j <> 0)) Then
                    isNewGroup = True
                Else
                    isNewGroup = False
                End If
                If isNewGroup Then
                    '&& Bắt đầu thêm dữ liệu 
                    strSQL = sSQL.ToString
                    If strSQL <> "" Then
                        strSQL = "Insert INTO SessionEndDayDetail(SessionDate, ProductLevelID, IsEndDay, EndDayStaffID, EndDayDateTime, TotalReceipt, " & _
                        " TotalPayPrice, EndDayComputerID) VALUES" & Mid(strSQL, 1, Len(strSQL) - 2)
                        If isWriteSQLLog Then
                            WriteSQLStatementLogFile(xmlFileName, "Insert Data To EndDayDetail", strSQL)
                        End If
                        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                    End If
                    sSQL = New StringBuilder
                    j = 0
                End If
                If k = dtFromTerminalEndDay.Rows.Count Then
                    Exit For
                End If

                ' Only the first row of each shop and session date produces a tuple.
                If lastSessionDate <> dtFromTerminalEndDay.Rows(k).Item("SessionDate") Or lastProductLevelID <> dtFromTerminalEndDay.Rows(k).Item("ProductLevelID") Then
                    ' Matches the summary row by integer day number and shop, which avoids date
                    ' formatting inside the Select filter.
                    strWhere = "SaleDateDay = " & dtFromTerminalEndDay.Rows(k).Item("SessionDateDay") & " AND ShopID = " & dtFromTerminalEndDay.Rows(k).Item("ProductLevelID")
                    receiptRow = dtSessionEndDaySummary.Select(strWhere)

                    strSQL = "(" & FormatDateForMySQL(dtFromTerminalEndDay.Rows(k).Item("SessionDate")) & ", " & dtFromTerminalEndDay.Rows(k).Item("ProductLevelID") _
                        & ", " & dtFromTerminalEndDay.Rows(k).Item("IsEndDay") & ", " & dtFromTerminalEndDay.Rows(k).Item("EndDayStaffID") & ", "

                    ' A NULL EndDayDateTime is written as SQL NULL rather than formatted.
                    If IsDBNull(dtFromTerminalEndDay.Rows(k).Item("EndDayDateTime")) Then
                        strSQL = strSQL & "NULL, "
                    Else
                        strSQL = strSQL & FormatDateTimeForMySQL(dtFromTerminalEndDay.Rows(k).Item("EndDayDateTime")) & ", "
                    End If
                    ' Shops and dates with no qualifying receipts get 0 receipts and 0 paid. NULL
                    ' aggregates are replaced by 0 in the summary row itself before formatting.
                    If receiptRow.Length <> 0 Then
                        If IsDBNull(receiptRow(0).Item("TotalReceipt")) Then
                            receiptRow(0).Item("TotalReceipt") = 0
                        End If
                        If IsDBNull(receiptRow(0).Item("TotalPayPrice")) Then
                            receiptRow(0).Item("TotalPayPrice") = 0
                        End If
                        strSQL = strSQL & FormatImportedValueForSQL(receiptRow(0).Item("TotalReceipt")) & ", " & FormatImportedValueForSQL(receiptRow(0).Item("TotalPayPrice")) & ", "
                    Else
                        strSQL = strSQL & "0, 0, "
                    End If
                    strSQL = strSQL & dtFromTerminalEndDay.Rows(k).Item("EndDayComputerID") & "), "

                    sSQL.Append(strSQL)
                    j = j + 1
                    '&& Gán giá trị mới cho lastSessionDate, lastProductLevelID
                    lastSessionDate = dtFromTerminalEndDay.Rows(k).Item("SessionDate")
                    lastProductLevelID = dtFromTerminalEndDay.Rows(k).Item("ProductLevelID")
                End If
            Next
            ' Dropping the temporary table at the end frees the name for the next call on this
            ' connection.
            strSQL = "Drop Temporary Table If Exists UpdateSessionEndDayFromTerminal" & GlobalVariable.LoginComputerID & ";"
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End Function

        ''' <summary>
        ''' Replaces history rows. For each run of rows with the same computerColumnName value, it
        ''' deletes the rows in tableName whose historyColumnName is among that run's values, then
        ''' inserts all of dtHistData. An empty table exits at once, so nothing is deleted or added.
        ''' </summary>
        Public Shared Function UpdateTransactionHistoryIntoDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
             ByVal objTrans As MySqlTransaction, ByVal dtHistData As DataTable, ByVal tableName As String, _
             ByVal historyColumnName As String, _
             ByVal computerColumnName As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
            Dim i, j, k, computerID As Integer
            Dim isNewGroup As Boolean
            Dim sSQL As New StringBuilder, strSQL, strWhere As String

            Try
                If dtHistData.Rows.Count <> 0 Then
                    computerID = dtHistData.Rows(0).Item(computerColumnName)
                Else
                    Exit Function
                End If

                For i = 0 To dtHistData.Rows.Count
                    If i = 0 Then
                        isNewGroup = False
                    ElseIf i = dtHistData.Rows.Count Or (i Mod 9000 = 0) Then
                        isNewGroup = True
                    ElseIf computerID <> dtHistData.Rows(i).Item(computerColumnName) Then
                        isNewGroup = True
                    Else
                        isNewGroup = False
                    End If

                    If isNewGroup Then
                        '&& Xóa dữ liệu
                        strWhere = sSQL.ToString
                        If Trim(strWhere) <> "" Then
                            strWhere = Mid(strWhere, 1, Len(strWhere) - 2)
                        Else
                            ' -1 keeps the IN list non-empty.
                            strWhere = "-1"
                        End If
                        ' The listed values come from FormatImportedValueForSQL, so string keys
                        ' are quoted and escaped and numbers use invariant formatting.
                        strWhere = " " & historyColumnName & " IN (" & strWhere & ") AND " & computerColumnName & " = " & computerID


                        strSQL = "Delete From " & tableName & " Where " & strWhere
                        If isWriteSQLLog Then
                            WriteSQLStatementLogFile(xmlFileName, "Delete TransactionHistory Table " & tableName, strSQL)
                        End If
                        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                        sSQL = New StringBuilder
                        If i = dtHistData.Rows.Count Then
                            Exit For
                        End If
                        ' Takes the computer of the row that starts the next group; that row
                        ' itself is appended below.
                        If computerID <> dtHistData.Rows(i).Item(computerColumnName) Then
                            computerID = dtHistData.Rows(i).Item(computerColumnName)
                        End If
                    End If
                    sSQL.Append(FormatImportedValueForSQL(dtHistData.Rows(i).Item(historyColumnName)) & ", ")
                Next i
            Catch ex As Exception
                Throw ex
            End Try
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtHistData, tableName, isWriteSQLLog, xmlFileName)
        End Function
        ''' <summary>
        ''' Replaces the ProductStockToInvSetting rows for each product group code in the dataset's
        ''' PRODUCTGROUP table and each ForGroupCode in addDataTable, then adds addDataTable keyed
        ''' on SettingID.
        ''' </summary>
        Public Shared Function DeleteProductStockToInvSettingAndAddDataToDatabaseForBranch(ByVal dbUtil As CDBUtil, _
            ByVal objCnn As MySqlConnection, _
           ByVal objTrans As MySqlTransaction, ByVal addDataTable As DataTable, ByVal dsProductData As DataSet, ByVal shopID As Integer, _
           ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
            Dim productGroupDetailTable As DataTable
            Dim i As Integer
            Dim prdGroupCodeList, strSQL As String
            strSQL = "Select * From ProductStockToInvSetting"

            Try
                ' The select acts as a probe: if it fails, the function returns 0 without changing
                ' anything. Its rows are not used afterwards.
                productGroupDetailTable = dbUtil.List(strSQL, objCnn, objTrans)
            Catch ex As Exception
                Return 0
            End Try


            productGroupDetailTable = New DataTable

            ' Table names are compared in upper case. With no PRODUCTGROUP table, the empty
            ' DataTable set above contributes no codes; with several, the last one wins.
            For i = 0 To dsProductData.Tables.Count - 1
                If UCase(dsProductData.Tables(i).TableName) = "PRODUCTGROUP" Then
                    productGroupDetailTable = dsProductData.Tables(i)
                End If
            Next

            prdGroupCodeList = ""

            For i = 0 To productGroupDetailTable.Rows.Count - 1
                ' Codes are quoted after ReplaceSuitableStringForSQL. Codes present in both
                ' sources simply repeat in the IN list.
                prdGroupCodeList = prdGroupCodeList & "'" & ReplaceSuitableStringForSQL(productGroupDetailTable.Rows(i).Item("ProductGroupCode")) & "', "
            Next

            For i = 0 To addDataTable.Rows.Count - 1
                prdGroupCodeList = prdGroupCodeList & "'" & ReplaceSuitableStringForSQL(addDataTable.Rows(i).Item("ForGroupCode")) & "', "
            Next

            ' When there are no codes, no delete runs, but rows are still added below.
            If prdGroupCodeList <> "" Then
                '&& Xóa dữ liệu trong ProductStockToInvSetting
                strSQL = "Delete From ProductStockToInvSetting" & _
                " Where ForGroupCode IN (" & Mid(prdGroupCodeList, 1, Len(prdGroupCodeList) - 2) & ")"
                If isWriteSQLLog Then
                    WriteSQLStatementLogFile(xmlFileName, "Delete Data From " & "ProductStockToInvSetting", strSQL)
                End If
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            End If

            '&& Thêm dữ liệu vào trong database
            AddNewOrUpdateDataToDatabase(dbUtil, objCnn, objTrans, addDataTable, "ProductStockToInvSetting", "SettingID", _
            isWriteSQLLog, xmlFileName)
        End Function
        ''' <summary>
        ''' Follows the same delete-then-insert pattern as UpdateTransactionHistoryIntoDatabase,
        ''' fixed to HistoryID keys grouped by ProductLevelID.
        ''' </summary>
        Public Shared Function UpdateTransactionHistoryFeatureOnComputerIntoDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
           ByVal objTrans As MySqlTransaction, ByVal dtHistData As DataTable, ByVal tableName As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
            Dim i, j, k, shopID As Integer
            Dim isNewGroup As Boolean
            Dim sSQL As New StringBuilder, strSQL, strWhere As String

            Try
                If dtHistData.Rows.Count <> 0 Then
                    shopID = dtHistData.Rows(0).Item("ProductLevelID")
                Else
                    Exit Function
                End If

                For i = 0 To dtHistData.Rows.Count
                    If i = 0 Then
                        isNewGroup = False
                    ElseIf i = dtHistData.Rows.Count Or (i Mod 9000 = 0) Then
                        isNewGroup = True
                    ElseIf shopID <> dtHistData.Rows(i).Item("ProductLevelID") Then
                        isNewGroup = True
                    Else
                        isNewGroup = False
                    End If

                    If isNewGroup Then
                        '&& Xóa dữ liệu
                        strWhere = sSQL.ToString
                        If Trim(strWhere) <> "" Then
                            strWhere = Mid(strWhere, 1, Len(strWhere) - 2)
                        Else
                            strWhere = "-1"
                        End If
                        strWhere = " HistoryID IN (" & strWhere & ") AND ProductLevelID = " & shopID
                        strSQL = "Delete From " & tableName & " Where " & strWhere
                        If isWriteSQLLog Then
                            WriteSQLStatementLogFile(xmlFileName, "Delete HistoryFeature From Table " & tableName, strSQL)
                        End If
                        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                        sSQL = New StringBuilder
                        If i = dtHistData.Rows.Count Then
                            Exit For
                        End If
                        If shopID <> dtHistData.Rows(i).Item("ProductLevelID") Then
                            shopID = dtHistData.Rows(i).Item("ProductLevelID")
                        End If
                    End If
                    sSQL.Append(FormatImportedValueForSQL(dtHistData.Rows(i).Item("HistoryID")) & ", ")
                Next i
            Catch ex As Exception
                Throw ex
            End Try
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtHistData, tableName, isWriteSQLLog, xmlFileName)
        End Function

        ''' <summary>
        ''' Deletes redeem-point transactions from both RedeemPointOrderTransaction and
        ''' RedeemPointOrderDetail by TransactionID per ComputerID, in groups of at most 9000, and
        ''' adds nothing back.
        ''' </summary>
        Public Shared Function DeleteRedeemPointTransactionDataInAllTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                   ByVal objTrans As MySqlTransaction, ByVal dtRedeemData As DataTable) As Integer
            Dim i, j, computerID As Integer
            Dim isNewGroup As Boolean
            Dim sSQL As New StringBuilder, strSQL, strWhere As String

            Try
                ' An empty table leaves computerID at 0, so the loop at i = 0 runs one delete pair
                ' with TransactionID -1 and ComputerID 0.
                If dtRedeemData.Rows.Count <> 0 Then
                    computerID = dtRedeemData.Rows(0).Item("ComputerID")
                End If

                For i = 0 To dtRedeemData.Rows.Count
                    If i = dtRedeemData.Rows.Count Or ((i Mod 9000 = 0) And (i <> 0)) Then
                        isNewGroup = True
                    ElseIf computerID <> dtRedeemData.Rows(i).Item("ComputerID") Then
                        isNewGroup = True
                    Else
                        isNewGroup = False
                    End If


                    If isNewGroup Then
                        '&& Xóa dữ liệu (trong bảng RedeemPointOrderTransaction và RedeemPointOrderDetail)
                        strWhere = sSQL.ToString
                        If Trim(strWhere) <> "" Then
                            strWhere = Mid(strWhere, 1, Len(strWhere) - 2)
                        Else
                            strWhere = "-1"
                        End If
                        strWhere = " TransactionID IN (" & strWhere & ") AND ComputerID = " & computerID

                        ' Both tables are filtered by the same TransactionID and ComputerID list
                        ' within the caller's transaction, so they change together.
                        strSQL = "Delete From RedeemPointOrderTransaction Where " & strWhere
                        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                        strSQL = "Delete From RedeemPointOrderDetail Where " & strWhere
                        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                        sSQL = New StringBuilder
                        If i = dtRedeemData.Rows.Count Then
                            Exit For
                        End If
                        If computerID <> dtRedeemData.Rows(i).Item("ComputerID") Then
                            computerID = dtRedeemData.Rows(i).Item("ComputerID")
                        End If
                    End If
                    sSQL.Append(FormatImportedValueForSQL(dtRedeemData.Rows(i).Item("TransactionID")) & ", ")
                Next i
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Builds an SQL literal. Strings are quoted and escaped with MySqlHelper.EscapeString;
        ''' other values use invariant-culture text, so a decimal such as 12.5 never becomes 12,5
        ''' under a comma-decimal locale.
        ''' </summary>
        Private Shared Function FormatImportedValueForSQL(ByVal value As Object) As String
            If TypeOf value Is String Then
                Return "'" & MySqlHelper.EscapeString(CStr(value)) & "'"
            End If
            Return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Sets ReceiveBy on sent transfer documents that are still unreceived, using the approver
        ''' of the approved document that references them.
        ''' </summary>
        Public Shared Function CheckAndSetReceiveByForTransferDocument(ByVal dbUtil As CDBUtil, _
            ByVal objCnn As MySqlConnection, _
           ByVal objTrans As MySqlTransaction) As Integer
            Dim documentTable, sendDocumentTypeTable As DataTable
            Dim strSQL As String
            Dim i, j As Integer
            ' One timestamp, taken before any update, is shared by every updated document.
            Dim strCurrentDateTime As String = FormatDateTimeForMySQL(Now)

            ' Each returned row pairs a sending document type with the type its documents go to.
            strSQL = "Select DocumentTypeID, GoToDocumentTypeID From DocumentTypeProperty Where DocumentFormID IN (3,6) "
            'DocumentForm_TransferStock
            sendDocumentTypeTable = dbUtil.List(strSQL, objCnn, objTrans)

            For i = 0 To sendDocumentTypeTable.Rows.Count - 1
                ' Pairs each sending document d (status 2, ReceiveBy 0) with a document d2 of the
                ' go-to type that also has status 2 and references d through DocumentIDRef and
                ' DocIDRefShopID.
                strSQL = "Select d.DocumentID, d.ShopID, d2.UpdateDate, d2.ApproveBy " & _
                    "From Document d, Document d2 Where d.DocumentID = d2.DocumentIDRef AND d.ShopID = d2.DocIDRefShopID AND " & _
                    " d2.DocumentStatus = 2 AND d.DocumentTypeID = " & sendDocumentTypeTable.Rows(i).Item("DocumentTypeID") & _
                    " AND  d2.DocumentTypeID = " & sendDocumentTypeTable.Rows(i).Item("GoToDocumentTypeID") & _
                    " AND d.DocumentStatus = 2 AND " & _
                    " d.ReceiveBy = 0 "

                documentTable = dbUtil.List(strSQL, objCnn, objTrans)
                For j = 0 To documentTable.Rows.Count - 1
                    ' Copies d2.ApproveBy into ReceiveBy and clears NewSend. If several documents
                    ' reference one sender, each updates it in turn and the last row wins.
                    strSQL = "Update Document Set ReceiveBy = " & documentTable.Rows(j).Item("ApproveBy") & ", UpdateDate = " & strCurrentDateTime & " , NewSend = 0 " & _
                    "Where DocumentID = " & documentTable.Rows(j).Item("DocumentID") & " AND " & " ShopID = " & documentTable.Rows(j).Item("ShopID")
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                Next

            Next


        End Function
    End Class


