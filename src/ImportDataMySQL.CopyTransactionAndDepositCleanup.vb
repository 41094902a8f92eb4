' Copies imported sale data into the main tables and clears leftovers from the shop being
' imported. The export method reads the transaction headers marked in TransactionData_ForImport up
' to a time bound. It also builds a DataSet of named tables with a parallel array of their names,
' and the marker-delete method clears the same bound afterwards. The deposit check loads incoming
' deposit keys into a per-shop temporary table and drops from the DataSet every deposit the
' database already holds at the same or a newer UpdateDate. The two delete methods remove
' front-table and e-print rows in batches grouped by key, all inside the caller's transaction.
Imports System.Text

Imports MySql.Data.MySqlClient

Imports POSMySQL.POSControl

Partial Public Class ImportDataMySQL

#Region "Get Transaction Data that want to copy"
    ''' <summary>
    ''' Only the OrderTransaction table is filled from the database; every other table is added
    ''' empty with just its name. exportTableName ends up in the same order as dsData.Tables, one
    ''' entry per table. Tables named in an IsTableExist check are added only when dtAllTable lists
    ''' them, so the array length varies with the schema.
    ''' </summary>
    Public Shared Function ImportCopyTransaction_ExportTransactionAndCreateExportTableName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal exportToTime As String, ByVal tableImportCopyName As String, ByVal dtAllTable As DataTable, ByRef exportTableName() As String) As DataSet

        Dim dsData As New DataSet
        Dim dtData As New DataTable
        ' The array starts with one slot for OrderTransaction; each later table grows it by one
        ' with ReDim Preserve.
        ReDim exportTableName(0)

        ' tableImportCopyName is appended straight to "OrderTransaction" to pick the source table,
        ' and exportToTime is spliced in as raw SQL text, so the caller must pass a complete MySQL
        ' value such as a quoted datetime.
        Dim strSql As String
        'get transaction
        strSql = "Select ot.* From OrderTransaction" & _
        tableImportCopyName & _
        " ot, TransactionData_ForImport est " & _
        "Where ot.TransactionID = est.TransactionID AND ot.ComputerID = est.ComputerID AND est.InsertDateTime <= " & exportToTime & _
        " Order by ot.ComputerID "

        ' Only headers whose TransactionID and ComputerID pair appears in
        ' TransactionData_ForImport with InsertDateTime at or before the bound are returned,
        ' sorted by ComputerID.
        dtData = dbUtil.List(strSql, objCnn, objTrans)
        dtData.TableName = "OrderTransaction"
        dsData.Tables.Add(dtData)

        'get transaction
        ReDim exportTableName(0)
        ' The name is taken from the table just added, so array index 0 always matches
        ' dsData.Tables(0).
        exportTableName(0) = dtData.TableName

        'OrderTransactionAddressDetail
        dtData = New DataTable
        dtData.TableName = "OrderTransactionAddressDetail"
        dsData.Tables.Add(dtData)
        ' UBound + 1 extends the array by one slot and the new last slot gets the name, e.g. from
        ' length 1 to length 2 with index 1 set to "OrderTransactionAddressDetail".
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderTransactionDeliveryDetail
        dtData = New DataTable
        dtData.TableName = "OrderTransactionDeliveryDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'Delivery_DispatcherTaskLink added oct 3, 2015
        If ExportDataMySQL.IsTableExist(dtAllTable, "Delivery_DispatcherTaskLink") = True Then
            dtData = New DataTable
            dtData.TableName = "Delivery_DispatcherTaskLink"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        'wireless order
        dtData = New DataTable
        dtData.TableName = "WirelessOrderTransaction"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderTransactionOtherIncomeDetail
        If ExportDataMySQL.IsTableExist(dtAllTable, "OrderTransactionOtherIncomeDetail") = True Then
            dtData = New DataTable
            dtData.TableName = "OrderTransactionOtherIncomeDetail"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        'OrderTransactionTimeDetail added oct 6, 2015
        If ExportDataMySQL.IsTableExist(dtAllTable, "OrderTransactionTimeDetail") = True Then
            dtData = New DataTable
            dtData.TableName = "OrderTransactionTimeDetail"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        'PayByVoucher
        dtData = New DataTable
        dtData.TableName = "PayByVoucher"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'PayDetail
        dtData = New DataTable
        dtData.TableName = "PayDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'EDC_PaymentInfo
        If ExportDataMySQL.IsTableExist(dtAllTable, "EDC_PaymentInfo") = True Then
            dtData = New DataTable
            dtData.TableName = "EDC_PaymentInfo"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        'EDC_VoidTransaction
        If ExportDataMySQL.IsTableExist(dtAllTable, "EDC_VoidTransaction") = True Then
            dtData = New DataTable
            dtData.TableName = "EDC_VoidTransaction"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        'Cancan_PaymentInfo, RBSC_PaymentInfo, BuzzBee_ManualVoidPayDetail
        For Each paymentTableName As String In {"Cancan_PaymentInfo", "RBSC_PaymentInfo", "BuzzBee_ManualVoidPayDetail"}
            ' Each of these three payment tables is checked on its own, so any subset of them may
            ' be added.
            If ExportDataMySQL.IsTableExist(dtAllTable, paymentTableName) = True Then
                dtData = New DataTable
                dtData.TableName = paymentTableName
                dsData.Tables.Add(dtData)
                ReDim Preserve exportTableName(UBound(exportTableName) + 1)
                exportTableName(UBound(exportTableName)) = dtData.TableName
            End If
        Next

        'RecordOrderTransaction
        If ExportDataMySQL.IsTableExist(dtAllTable, "RecordOrderTransaction") = True Then
            ' RecordOrderDetail and RecordPromotionDetail are added only together with
            ' RecordOrderTransaction, under the single existence check on RecordOrderTransaction.
            dtData = New DataTable
            dtData.TableName = "RecordOrderTransaction"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName

            'RecordOrderDetail
            dtData = New DataTable
            dtData.TableName = "RecordOrderDetail"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName

            'RecordPromotionDetail
            dtData = New DataTable
            dtData.TableName = "RecordPromotionDetail"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        'OrderDetail
        dtData = New DataTable
        dtData.TableName = "OrderDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderDiscountDetail
        dtData = New DataTable
        dtData.TableName = "OrderDiscountDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderUnSelectComponent
        dtData = New DataTable
        dtData.TableName = "OrderUnSelectComponent"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderBookRecord
        dtData = New DataTable
        dtData.TableName = "OrderBookRecord"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderCommissionDetail
        dtData = New DataTable
        dtData.TableName = "OrderCommissionDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderSpaProductSetLinkDetail
        dtData = New DataTable
        dtData.TableName = "OrderSpaProductSetLinkDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderProductLinkDetail
        dtData = New DataTable
        dtData.TableName = "OrderProductLinkDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderStaffDetail
        dtData = New DataTable
        dtData.TableName = "OrderStaffDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderProcessDetail
        dtData = New DataTable
        dtData.TableName = "OrderProcessDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderPrintNoRecord
        If ExportDataMySQL.IsTableExist(dtAllTable, "OrderPrintNoRecord") = True Then
            dtData = New DataTable
            dtData.TableName = "OrderPrintNoRecord"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        'OrderCommentDetail
        If ExportDataMySQL.IsTableExist(dtAllTable, "OrderCommentDetail") = True Then
            dtData = New DataTable
            dtData.TableName = "OrderCommentDetail"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        'OrderCommentWithPriceDetail added nov 19, 2015
        If ExportDataMySQL.IsTableExist(dtAllTable, "OrderCommentWithPriceDetail") = True Then
            dtData = New DataTable
            dtData.TableName = "OrderCommentWithPriceDetail"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        'OrderPromotionDiscountDetail
        dtData = New DataTable
        dtData.TableName = "OrderPromotionDiscountDetail"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'OrderCreateCouponVoucher
        dtData = New DataTable
        dtData.TableName = "OrderCreateCouponVoucher"
        dsData.Tables.Add(dtData)
        ReDim Preserve exportTableName(UBound(exportTableName) + 1)
        exportTableName(UBound(exportTableName)) = dtData.TableName

        'KDS_OrderProcessHeader
        If ExportDataMySQL.IsTableExist(dtAllTable, "KDS_OrderProcessHeader") = True Then
            dtData = New DataTable
            dtData.TableName = "KDS_OrderProcessHeader"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName

            ' KDS_OrderProcessDetail is not checked on its own; it is added whenever
            ' KDS_OrderProcessHeader exists.
            dtData = New DataTable
            dtData.TableName = "KDS_OrderProcessDetail"
            dsData.Tables.Add(dtData)
            ReDim Preserve exportTableName(UBound(exportTableName) + 1)
            exportTableName(UBound(exportTableName)) = dtData.TableName
        End If

        ' Callers can walk exportTableName and dsData.Tables by the same index, since both were
        ' filled in the same order.
        Return dsData
    End Function

    Public Shared Function ImportCopyTransaction_DeleteAlreadyImportTransactionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal copyToTime As String) As Integer
        Dim strSql As String
        ' The "<=" bound is the same form as in the export query, so passing the same time clears
        ' the markers that query used; copyToTime is spliced in as raw SQL text and returns
        ' whatever dbUtil.sqlExecute reports.
        strSql = "Delete From TransactionData_ForImport Where InsertDateTime <= " & copyToTime
        Return dbUtil.sqlExecute(strSql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Drops from dsSaleData each deposit whose incoming UpdateDate is not newer than the one
    ''' already stored in DepositTransaction, so older copies never overwrite current rows. The
    ''' temporary table name carries fromShopID, keeping imports for different shops apart by name.
    ''' </summary>
    Public Shared Sub CheckAndRemoveDepositThatNotToBeUpdate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtDepositTransaction As DataTable, ByRef dsSaleData As DataSet, ByVal fromShopID As Integer)
        ' With no incoming deposits there is nothing to compare, and no temporary table is
        ' created.
        If dtDepositTransaction.Rows.Count = 0 Then Exit Sub

        'create CheckUpdateDeposit table for checking update
        Dim strSql As String
        Dim blnInsert As Boolean
        Dim count As Integer = 0

        ' The table is dropped first so that a table left behind by a failed earlier run cannot
        ' keep old rows. It is TEMPORARY and gets its index in the CREATE below, since DDL on an
        ' ordinary table, and any ALTER TABLE, would commit objTrans.
        strSql = "Drop Temporary Table If Exists CheckUpdateDeposit" & fromShopID & ";"
        dbUtil.sqlExecute(strSql, objCnn, objTrans)


        strSql = "Create Temporary Table If NOT Exists " & _
        "CheckUpdateDeposit" & fromShopID & _
        "  (TransactionID int NOT NULL, ComputerID int NOT NULL, UpdateDate datetime NULL, INDEX TransactionIndex (TransactionID, ComputerID)) "
        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        Dim strDBTime As String

        Dim strSB As StringBuilder
        strSB = New StringBuilder
        ' The loop runs one step past the last row so the final partial batch is inserted at i =
        ' Rows.Count. A batch is also sent once 5000 rows are buffered: with 12000 rows, inserts
        ' happen at i = 5000, 10000 and 12000 with 5000, 5000 and 2000 rows.
        For i = 0 To dtDepositTransaction.Rows.Count
            If i = dtDepositTransaction.Rows.Count Then
                blnInsert = True
            ElseIf count >= 5000 Then
                blnInsert = True
            Else
                blnInsert = False
            End If

            If blnInsert = True Then
                strSql = strSB.ToString
                ' Each buffered tuple ends with ", ", so cutting the last two characters leaves a
                ' valid multi-row VALUES list.
                strSql = "Insert INTO CheckUpdateDeposit" & fromShopID & _
                   "(TransactionID, ComputerID, UpdateDate) VALUES" & Mid(strSql, 1, Len(strSql) - 2) & ";"
                dbUtil.sqlExecute(strSql, objCnn, objTrans)

                strSB = New StringBuilder
                count = 0
            End If
            If i = dtDepositTransaction.Rows.Count Then
                Exit For
            End If

            ' A null UpdateDate is stored as SQL NULL; the later "<=" join never matches NULL, so
            ' such deposits are always kept.
            If Not IsDBNull(dtDepositTransaction.Rows(i).Item("UpdateDate")) Then
                strDBTime = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(CType(dtDepositTransaction.Rows(i).Item("UpdateDate"), Date))
            Else
                strDBTime = "NULL"
            End If
            ' TransactionID and ComputerID are written as bare values from the row, and the date
            ' is formatted for MySQL by the shared helper.
            strSql = "(" & dtDepositTransaction.Rows(i).Item("TransactionID") & ", " & dtDepositTransaction.Rows(i).Item("ComputerID") & "," & _
                            strDBTime & "), "
            strSB.Append(strSql)
            count = count + 1

        Next

        'check insert data in the same shop
        Dim dtUpToDateDeposit As DataTable
        ' A row is selected when the database copy has the same or a later UpdateDate, e.g.
        ' incoming 10:00 against stored 10:00 or 11:00 is dropped, but against stored 09:00 it
        ' stays to be updated.
        strSql = "Select d.TransactionID, d.ComputerID From " & _
        "CheckUpdateDeposit" & fromShopID & " d, DepositTransaction ot " & _
        "Where d.TransactionID = ot.TransactionID AND d.ComputerID = ot.ComputerID AND " & _
        " d.UpdateDate <= ot.UpdateDate "
        dtUpToDateDeposit = dbUtil.List(strSql, objCnn, objTrans)
        For i = 0 To dtUpToDateDeposit.Rows.Count - 1
            ' The header table is found in dsSaleData by dtDepositTransaction's TableName; the six
            ' detail tables below are cleared for the same key so no detail row is left without
            ' its header.
            RemoveDepositDataInUpdateDepositDataTable(CInt(dtUpToDateDeposit.Rows(i).Item("TransactionID")), CInt(dtUpToDateDeposit.Rows(i).Item("ComputerID")), dtDepositTransaction.TableName, dsSaleData)
            RemoveDepositDataInUpdateDepositDataTable(CInt(dtUpToDateDeposit.Rows(i).Item("TransactionID")), CInt(dtUpToDateDeposit.Rows(i).Item("ComputerID")), "DepositOrderDetail", dsSaleData)
            RemoveDepositDataInUpdateDepositDataTable(CInt(dtUpToDateDeposit.Rows(i).Item("TransactionID")), CInt(dtUpToDateDeposit.Rows(i).Item("ComputerID")), "DepositOrderProductLinkDetail", dsSaleData)
            RemoveDepositDataInUpdateDepositDataTable(CInt(dtUpToDateDeposit.Rows(i).Item("TransactionID")), CInt(dtUpToDateDeposit.Rows(i).Item("ComputerID")), "DepositOrderPromotionDiscountDetail", dsSaleData)
            RemoveDepositDataInUpdateDepositDataTable(CInt(dtUpToDateDeposit.Rows(i).Item("TransactionID")), CInt(dtUpToDateDeposit.Rows(i).Item("ComputerID")), "DepositOtherIncomeDetail", dsSaleData)
            RemoveDepositDataInUpdateDepositDataTable(CInt(dtUpToDateDeposit.Rows(i).Item("TransactionID")), CInt(dtUpToDateDeposit.Rows(i).Item("ComputerID")), "DepositPayByVoucher", dsSaleData)
            RemoveDepositDataInUpdateDepositDataTable(CInt(dtUpToDateDeposit.Rows(i).Item("TransactionID")), CInt(dtUpToDateDeposit.Rows(i).Item("ComputerID")), "DepositOrderCommentDetailLink", dsSaleData)
        Next

        ' The table is dropped again at the end so it does not stay on the connection for a later
        ' call.
        strSql = "Drop Temporary Table If Exists CheckUpdateDeposit" & fromShopID & ";"
        dbUtil.sqlExecute(strSql, objCnn, objTrans)
    End Sub

    ''' <summary>
    ''' A missing table is skipped, so the caller can list detail tables that a given DataSet may
    ''' not contain.
    ''' </summary>
    Public Shared Sub RemoveDepositDataInUpdateDepositDataTable(ByVal transID As Integer, ByVal transComID As Integer, ByVal tableName As String, ByRef dsSaleData As DataSet)
        Dim dt As DataTable
        dt = dsSaleData.Tables.Item(tableName)
        If dt Is Nothing = True Then Exit Sub
        Dim dr() As DataRow
        ' The filter matches on both keys, e.g. transID 12 and transComID 3 give "TransactionID =
        ' 12 AND ComputerID = 3".
        dr = dt.Select("TransactionID = " & transID & " AND ComputerID = " & transComID)

        For i = 0 To dr.Length - 1
            dr(i).Delete()
        Next
        ' AcceptChanges turns the deleted rows into true removals, so they leave the table instead
        ' of staying as pending deletions.
        dt.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Removes the front-table rows of fromShopID in batches, one ComputerID per batch. The key
    ''' list is read first, then each batch runs the same condition against three tables, and the
    ''' per-shop OrderProcessDetailFront and QueueCustomerFront rows are deleted last.
    ''' </summary>
    Public Shared Function DeleteSaleDataInFrontTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal fromShopID As Integer, ByVal dsSaleData As DataSet) As Integer

        Dim deleteCondition As String
        Dim strSql As String
        Dim blnDeleteData As Boolean
        Dim computerID As Integer
        '---preparing delele data
        strSql = "Select TransactionID, ComputerID From OrderTransactionFront Where ShopID = " & fromShopID & " Order By ComputerID, TransactionID "
        Dim dt As DataTable
        ' The rows are sorted by ComputerID so every batch can carry a single ComputerID in its
        ' condition.
        dt = dbUtil.List(strSql, objCnn, objTrans)

        Dim strSB As StringBuilder
        strSB = New StringBuilder

        Try
            If dt.Rows.Count <> 0 Then
                computerID = CInt(dt.Rows(0).Item("ComputerID"))
            End If
            ' The loop goes to Rows.Count so the last batch is sent at i = Rows.Count, after the
            ' final row has been appended.
            For i = 0 To dt.Rows.Count
                ' A batch is sent at the end, at every nonzero multiple of 9000 rows, or when
                ' ComputerID changes. For example, rows (1,10), (1,11), (2,5) give "IN (10, 11)
                ' AND ComputerID = 1" at i = 2, then "IN (5) AND ComputerID = 2" at i = 3.
                If i = dt.Rows.Count Or (i Mod 9000 = 0 And i <> 0) Then
                    blnDeleteData = True
                ElseIf computerID <> dt.Rows(i).Item("ComputerID") Then
                    blnDeleteData = True
                Else
                    blnDeleteData = False
                End If

                If blnDeleteData = True Then
                    strSql = strSB.ToString
                    If Trim(strSql) <> "" Then
                        ' An empty buffer becomes -1 so the IN list stays valid SQL; with no rows
                        ' at all this single delete runs with ComputerID 0 and then the loop
                        ' exits.
                        strSql = Mid(strSql, 1, Len(strSql) - 2)
                    Else
                        strSql = "-1"
                    End If

                    ' The same condition is applied to all three tables so a transaction's header,
                    ' details and price rows leave together.
                    deleteCondition = " TransactionID IN (" & strSql & ") AND ComputerID = " & computerID
                    '---------delete Data

                    strSql = "Delete From OrderTransactionFront Where " & deleteCondition
                    dbUtil.sqlExecute(strSql, objCnn, objTrans)

                    strSql = "Delete From OrderDetailFront Where " & deleteCondition
                    dbUtil.sqlExecute(strSql, objCnn, objTrans)

                    strSql = "Delete From OrderDetailPriceCalculateTemp Where " & deleteCondition
                    dbUtil.sqlExecute(strSql, objCnn, objTrans)

                    strSB = New StringBuilder

                    ' The current ComputerID is updated after the batch is sent, so the row at i
                    ' that caused the change starts the next batch.
                    If i = dt.Rows.Count Then
                        Exit For
                    ElseIf computerID <> dt.Rows(i).Item("ComputerID") Then
                        computerID = CInt(dt.Rows(i).Item("ComputerID"))
                    End If

                End If

                strSB.Append(dt.Rows(i).Item("TransactionID") & ", ")

            Next

            ' The rows here are matched on the ProductLevelID column against fromShopID, unlike
            ' the ShopID match used for the queue table.
            strSql = "Delete From OrderProcessDetailFront Where ProductLevelID = " & fromShopID
            dbUtil.sqlExecute(strSql, objCnn, objTrans)

            strSql = "Delete From QueueCustomerFront Where ShopID = " & fromShopID
            dbUtil.sqlExecute(strSql, objCnn, objTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes e-print rows from three tables, grouping TransactionIDs that share PrintReceiptType,
    ''' PrintNo and ComputerID into one IN list per delete.
    ''' </summary>
    Public Shared Function DeleteEPrintDataInAllTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtEPrintData As DataTable, ByVal dsSaleData As DataSet) As Integer

        If dtEPrintData.Rows.Count = 0 Then Exit Function

        Dim blnDeleteData As Boolean

        Dim strSql As String
        Dim computerID As Integer, printReceiptType As Integer, printNo As Integer
        Dim recordCount As Integer

        Dim strSB As StringBuilder
        strSB = New StringBuilder

        Dim deleteCondition As String

        Try
            If dtEPrintData.Rows.Count <> 0 Then
                computerID = CInt(dtEPrintData.Rows(0).Item("ComputerID"))
            End If
            ' The loop runs to Rows.Count so the last group is flushed after its final row.
            For i = 0 To dtEPrintData.Rows.Count
                If i = dtEPrintData.Rows.Count Then
                    blnDeleteData = True
                ElseIf (recordCount Mod 5000 And i <> 0) Then
                    blnDeleteData = True
                ElseIf printReceiptType <> dtEPrintData.Rows(i).Item("PrintReceiptType") Then
                    ' A change in any of the three print keys sends the buffered group.
                    ' printReceiptType and printNo start at zero, so if the first row has other
                    ' values a delete with the -1 placeholder runs before any ID is buffered.
                    blnDeleteData = True
                ElseIf printNo <> dtEPrintData.Rows(i).Item("PrintNo") Then
                    blnDeleteData = True
                ElseIf computerID <> dtEPrintData.Rows(i).Item("ComputerID") Then
                    blnDeleteData = True
                Else
                    blnDeleteData = False
                End If

                If blnDeleteData = True Then
                    strSql = strSB.ToString
                    If Trim(strSql) <> "" Then
                        ' Trimming the trailing ", " leaves a comma-separated ID list; an empty
                        ' buffer becomes -1 to keep the IN clause valid.
                        strSql = Mid(strSql, 1, Len(strSql) - 2)
                    Else
                        strSql = "-1"
                    End If

                    ' The condition pins all three print keys of the current group, so rows of
                    ' another receipt type or print number with the same TransactionID are not
                    ' touched.
                    deleteCondition = " TransactionID IN (" & strSql & ") AND ComputerID = " & computerID & _
                           " AND  PrintReceiptType = " & printReceiptType & " AND PrintNo = " & printNo
                    '---------delete Data
                    strSql = "Delete From EPrintReceiptDetailPrintTime Where " & deleteCondition
                    dbUtil.sqlExecute(strSql, objCnn, objTrans)

                    strSql = "Delete From EPrintReceiptDetail Where " & deleteCondition
                    dbUtil.sqlExecute(strSql, objCnn, objTrans)

                    strSql = "Delete From EPrintReceiptDetailFontType Where " & deleteCondition
                    dbUtil.sqlExecute(strSql, objCnn, objTrans)

                    strSB = New StringBuilder

                    If i = dtEPrintData.Rows.Count Then
                        Exit For
                    End If

                    ' The keys are taken from the row that started the new group, and that row's
                    ' TransactionID is appended just below as the group's first entry.
                    printReceiptType = CInt(dtEPrintData.Rows(i).Item("PrintReceiptType"))
                    printNo = CInt(dtEPrintData.Rows(i).Item("PrintNo"))
                    computerID = CInt(dtEPrintData.Rows(i).Item("ComputerID"))
                End If

                strSB.Append(dtEPrintData.Rows(i).Item("TransactionID") & ", ")
                recordCount = recordCount + 1

            Next

        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region
End Class
