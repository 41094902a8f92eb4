' Shared helpers for the MySQL import: they batch rows into multi-row INSERT statements,
' recalculate prepaid card balances, copy receipt numbers onto picked transactions, delete
' documents after a failed import, and read program property settings. Every method builds SQL
' text by concatenation and runs it through CDBUtil's sqlExecute or List on the caller's
' connection. Where a transaction is passed, the work commits or rolls back with the caller. The
' batching loops share one pattern: the index runs one past the last row so a final pass flushes
' whatever is buffered, and the trailing ", " separator is cut off before sending. Integer keys go
' through IntegerValueForSQL so they are written in invariant culture.
Imports System.IO
Imports System.Text
Imports MySql.Data.MySqlClient
Imports AMS.Profile
Imports POSMySQL
Imports pRoMiSe_ManageData_Class.AdditionalClass
Imports pRoMiSe_ManageData_Class.XmlTransferPickTransaction
Imports POSMySQL.POSControl
Imports pRoMiSeDBRestore


Partial Public Class ImportDataMySQL

#Region "Transfer Prepaid Card File"

    ''' <summary>
    ''' Collects the card and product-level pairs named in the incoming info and history tables. It
    ''' then sets each pair's CurrentAmountMoney in PrepaidCardInfo to the sum of all its
    ''' PrepaidCardHistory amounts, inserting a PrepaidCardInfo row when the update reports zero.
    ''' The sum is read from the database, so the history rows must already be written. Returns 0 on
    ''' every path.
    ''' </summary>
    Public Shared Function CalculateAndUpdateCurrentTotalPrepaidAmount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtPrepaidInfo As DataTable, ByVal dtPrepaidHistory As DataTable, ByVal fromShopID As Integer, ByVal updateDate As String) As Integer
        Dim foundEnd As Boolean
        Dim dtClear As DataTable
        Dim i As Integer
        Dim j As Integer

        Dim insertDateTime As DateTime
        Dim totalAddInStatement As Integer
        Dim sqlStatement As StringBuilder
        Dim sql As String
        Dim tableName As String
        Dim amount As Decimal
        Dim convertUpdateDate As String

        ' The temporary table name carries the shop ID and the connection's server thread, e.g.
        ' shop 12 on thread 345 gives CalculatePrepaidAmount12_345.
        tableName = fromShopID & "_" & objCnn.ServerThread

        ' With both tables empty there is nothing to recalculate, so no temporary table is
        ' created.
        If dtPrepaidHistory.Rows.Count = 0 And dtPrepaidInfo.Rows.Count = 0 Then
            Return 0
        End If

        'Create Table Prepare For Calculate
        sql = "Drop Temporary Table If Exists CalculatePrepaidAmount" & tableName & ";"
        ' Temporary tables last for the whole session, so any table of the same name left by an
        ' earlier call on this connection is dropped first.
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Create Temporary Table If NOT Exists CalculatePrepaidAmount" & tableName & "  (CardID int NOT NULL, ProductLevelID int NOT NULL) "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sqlStatement = New StringBuilder
        totalAddInStatement = 0

        ' Both inputs feed the same temporary table; pairs present in both are harmless because
        ' the later select uses Distinct.
        For j = 0 To 1
            If j = 0 Then
                dtClear = dtPrepaidInfo
            Else
                dtClear = dtPrepaidHistory
            End If

            If dtClear.Rows.Count = 0 Then
                GoTo NextStep
            End If

            ' The loop runs to Rows.Count, one past the last row, so the final pass only flushes
            ' and adds no row.
            For i = 0 To dtClear.Rows.Count
                If i = dtClear.Rows.Count Then
                    foundEnd = True
                Else
                    ' Flushes once 800 pairs are buffered, e.g. 1700 rows go out as 800 at i =
                    ' 800, 800 at i = 1600 and 100 at the end.
                    If totalAddInStatement = 800 Then
                        foundEnd = True
                    Else
                        foundEnd = False
                    End If
                End If

                If foundEnd = True Then
                    sql = sqlStatement.ToString

                    ' Mid drops the last two characters, the ", " left after the final tuple.
                    sql = "Insert INTO CalculatePrepaidAmount" & tableName & "(CardID, ProductLevelID) VALUES" & (Mid(sql, 1, Len(sql) - 2))
                    dbUtil.sqlExecute(sql, objCnn, objTrans)
                    sqlStatement = New StringBuilder
                    totalAddInStatement = 0
                End If

                If i = dtClear.Rows.Count Then
                    Exit For
                End If

                sqlStatement.Append("(" & IntegerValueForSQL(dtClear.Rows(i)("CardID")) & ", " & IntegerValueForSQL(dtClear.Rows(i)("ProductLevelID")) & "), ")
                totalAddInStatement = totalAddInStatement + 1
            Next i
NextStep:
        Next j

        insertDateTime = DateTime.MinValue

        'select all record need to update
        sql = "Select ph.CardID, ph.ProductLevelID, Sum(Amount) as Amount, Max(InsertAtHQDateTime) as UpdateDate"
        ' The derived table cp reduces the collected pairs to distinct ones, and the join sums
        ' every history amount of each pair. The stored balance is therefore a full recalculation,
        ' not an increment, and MAX(InsertAtHQDateTime) becomes its update time.
        sql = sql & " From PrepaidCardHistory ph, (Select Distinct CardID, ProductLevelID  "
        sql = sql & " From CalculatePrepaidAmount" & tableName & ") cp Where ph.CardID = cp.CardID AND ph.ProductLevelID = cp.ProductLevelID "

        If insertDateTime <> DateTime.MinValue Then
            sql = sql & " AND ph.PrepaidDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(insertDateTime) & " "
        End If

        sql = sql & "Group By ph.CardID, ph.ProductLevelID "

        dtClear = dbUtil.List(sql, objCnn, objTrans)

        For i = 0 To dtClear.Rows.Count - 1
            ' MAX gives NULL when no history row of the pair has an InsertAtHQDateTime; the
            ' caller's updateDate, already SQL-ready text, is used instead.
            If IsDBNull(dtClear.Rows(i)("UpdateDate")) = True Then
                convertUpdateDate = updateDate
            Else
                convertUpdateDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(dtClear.Rows(i)("UpdateDate"))
            End If

            ' Invariant culture keeps the decimal point a dot whatever the machine's locale.
            sql = "Update PrepaidCardInfo Set CurrentAmountMoney = " & Convert.ToString(dtClear.Rows(i)("Amount"), System.Globalization.CultureInfo.InvariantCulture) & ", UpdateAmountDateTime = " & convertUpdateDate & _
            " Where CardID = " & dtClear.Rows(i)("CardID") & " AND ProductLevelID = " & dtClear.Rows(i)("ProductLevelID")
            totalAddInStatement = dbUtil.sqlExecute(sql, objCnn, objTrans)
            ' When sqlExecute returns 0 for the update, the pair is given a new PrepaidCardInfo
            ' row holding the same amount and time.
            If totalAddInStatement = 0 Then
                sql = "Insert INTO PrepaidCardInfo(CardID, ProductLevelID, CurrentAmountMoney, UpdateAmountDateTime, UpdateDate, OldCardNo) VALUES(" & _
                dtClear.Rows(i)("CardID") & ", " & dtClear.Rows(i)("ProductLevelID") & ", " & Convert.ToString(dtClear.Rows(i)("Amount"), System.Globalization.CultureInfo.InvariantCulture) & ", " & convertUpdateDate & ", "
                ' The inserted row's UpdateDate is fixed at the start of 2000, and OldCardNo holds
                ' a marker text naming this routine.
                insertDateTime = New Date(2000, 1, 1)
                sql = sql & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(insertDateTime) & ", 'Add From CalculateAndUpdate') "
                dbUtil.sqlExecute(sql, objCnn, objTrans)
            End If
        Next i

        'Drop Table
        sql = "Drop Temporary Table If Exists CalculatePrepaidAmount" & tableName & ";"
        ' Drops the work table so the session does not keep it.
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        Return 0
    End Function

#End Region

#Region "Insert table for import"
    ''' <summary>
    ''' Inserts every row of AddDataTable into TableName through multi-row INSERT statements kept
    ''' below 90% of the server's max_allowed_packet. The column list and the row tuples come from
    ''' GetTableInfo, GenerateAddColumnSQL and GenerateAddSQL. When isWriteSQLLog is set, each
    ''' statement is copied to the SQL log under xmlFileName. Exceptions are rethrown to the caller.
    ''' </summary>
    Public Shared Function AddBlockOfDataInToDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal AddDataTable As DataTable, ByVal TableName As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String
        Dim dt As New DataTable
        Dim tmpInsert As String
        Dim strInsert As StringBuilder
        Dim tmpSQL As String
        Dim totalLenOfCurString As Integer
        Dim isFirstRowInsert As Boolean
        Dim foundEnd As Boolean
        Dim i, maxAllowPacketSize As Integer
        Dim txtError As String
        Dim insertStatement As String
        Dim sql As String
        Dim returnTable As DataTable

        txtError = ""
        If AddDataTable.Rows.Count = 0 Then
            Return 0
        End If

        sql = "Show Variables "
        returnTable = dbUtil.List(sql, objCnn, objTrans)
        ' This default is used when the server reports no max_allowed_packet variable.
        maxAllowPacketSize = 1048000
        For i = 0 To returnTable.Rows.Count - 1
            If returnTable.Rows(i)("Variable_Name") = "max_allowed_packet" Then
                maxAllowPacketSize = returnTable.Rows(i)("Value")
                Exit For
            End If
        Next i

        ' Leaves 10% headroom, e.g. a 4194304 limit becomes CInt(3774873.6) = 3774874.
        maxAllowPacketSize = CInt(0.9 * maxAllowPacketSize)

        Try
            dt = ImportDataMySQL.GetTableInfo(dbUtil, objCnn, objTrans, TableName, AddDataTable, True)
            tmpInsert = ImportDataMySQL.GenerateAddColumnSQL(dt)
            tmpSQL = ("Insert INTO " & TableName & " (" & tmpInsert) & ") values "
            strInsert = New StringBuilder(tmpSQL)
            totalLenOfCurString = Len(tmpSQL)
            isFirstRowInsert = True

            For i = 0 To AddDataTable.Rows.Count - 1
                tmpInsert = "(" & ImportDataMySQL.GenerateAddSQL(dt, AddDataTable, i) & ")"
                ' The running length already includes the INSERT prefix; the extra 2 counts the ",
                ' " placed before the row.
                totalLenOfCurString = totalLenOfCurString + Len(tmpInsert) + 2
                ' When adding this row would reach the limit, the rows already buffered are sent
                ' first, and this row then starts a fresh statement built on the same prefix.
                If (totalLenOfCurString >= maxAllowPacketSize) Then
                    foundEnd = True
                Else
                    foundEnd = False
                End If
                If foundEnd = True Then
                    strInsert.Append(";")
                    insertStatement = strInsert.ToString
                    If isWriteSQLLog = True Then
                        WriteSQLStatementLogFile(xmlFileName, "Add Block Data For Table " & TableName, insertStatement)
                    End If
                    dbUtil.sqlExecute(insertStatement, objCnn, objTrans)
                    strInsert = New StringBuilder(tmpSQL)
                    totalLenOfCurString = Len(tmpSQL)
                    isFirstRowInsert = True
                End If
                If isFirstRowInsert = True Then
                    strInsert.Append(tmpInsert)
                    isFirstRowInsert = False
                Else
                    strInsert.Append(", " & tmpInsert)
                End If


            Next i

            ' After the loop at least one row is always buffered, because the row in the last pass
            ' is appended after any flush.
            If AddDataTable.Rows.Count > 0 Then
                strInsert.Append(";")
                insertStatement = strInsert.ToString
                If isWriteSQLLog = True Then
                    WriteSQLStatementLogFile(xmlFileName, "Add Block Data For Table " & TableName, insertStatement)
                End If
                dbUtil.sqlExecute(insertStatement, objCnn, objTrans)
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return txtError
    End Function
#End Region

#Region "Check Data Type Require Restart Program"
    ''' <summary>
    ''' Returns True when any of the given data type IDs has IsRestartProgram = 1 in
    ''' TransferDataType. IDs missing from the table add no row and count as False.
    ''' </summary>
    Public Shared Function IsDataTypeRestartProgram(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dataType() As Integer) As Boolean
        Dim tmpDataType As String
        Dim sql As String
        Dim i As Integer
        Dim dt As DataTable

        tmpDataType = ""

        For i = 0 To dataType.Length - 1
            tmpDataType = tmpDataType & dataType(i) & ", "
        Next

        ' An empty array becomes IN (-1), so the SQL stays valid instead of ending in IN ().
        If tmpDataType = "" Then
            tmpDataType = "-1"
        Else
            ' Cuts the trailing ", " from the last ID.
            tmpDataType = Mid(tmpDataType, 1, Len(tmpDataType) - 2)
        End If

        sql = "Select IsRestartProgram From TransferDataType Where DataTypeID IN (" & tmpDataType & ") "

        dt = dbUtil.List(sql, objCnn)

        For i = 0 To dt.Rows.Count - 1
            If dt.Rows(i)("ISRestartProgram") = 1 Then
                Return True
            End If
        Next i

        Return False
    End Function
#End Region

#Region "Pick Transaction At HQ"
    ''' <summary>
    ''' True only when the ProgramPropertyValue row for program type 1, property 30 and this product
    ''' level holds PropertyValue 2. A missing row gives False.
    ''' </summary>
    Public Shared Function HasPickTransactionAtHQFeature(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productLevelID As Integer) As Boolean
        Dim sql As String
        Dim dt As New DataTable
        sql = "Select PropertyValue From ProgramPropertyValue Where ProgramTypeID = 1 AND PropertyID = 30 AND KeyID = " & productLevelID
        dt = dbUtil.List(sql, objCnn)
        If dt.Rows.Count = 0 Then
            Return False
        End If

        If dt.Rows(0)("PropertyValue") = 2 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Walks dtTransaction, and at each row whose SaleDate differs from the previous row's, copies
    ''' receipt numbers from PickTransactionDetail into OrderTransaction for that date and that
    ''' row's ShopID. Only the first row of each run of equal SaleDate values triggers work. A date
    ''' that appears again after a different date is processed again, which rewrites only rows that
    ''' still differ.
    ''' </summary>
    Public Shared Function UpdateReceiptNoForPickTransactionAtHQ(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtTransaction As DataTable) As Integer
        ' Starts as Nothing, i.e. Date.MinValue, so any real first SaleDate triggers the first
        ' lookup.
        Dim currentSaleDate As Date = Nothing
        Dim i, j As Integer
        Dim saleDateForSQL As String
        Dim dt As DataTable

        For i = 0 To dtTransaction.Rows.Count - 1

            If currentSaleDate <> dtTransaction.Rows(i)("SaleDate") Then
                currentSaleDate = dtTransaction.Rows(i)("SaleDate")
                saleDateForSQL = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(currentSaleDate)

                dt = GetTransactionForUpdateReceiptNo(dbUtil, objCnn, objTrans, saleDateForSQL, dtTransaction.Rows(i)("ShopID"))

                For j = 0 To dt.Rows.Count - 1
                    UpdateReceiptNoInOrderTransaction(dbUtil, objCnn, objTrans, dt.Rows(j)("TransactionID"), dt.Rows(j)("ComputerID"), dt.Rows(j)("DocType"), dt.Rows(j)("ReceiptYear"), dt.Rows(j)("ReceiptMonth"), dt.Rows(j)("ReceiptID"))
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the PickTransactionDetail rows for the given sale date and shop, matched to
    ''' OrderTransaction on TransactionID and ComputerID. Only rows where at least one of DocType,
    ''' ReceiptID, ReceiptYear or ReceiptMonth differs are returned. saleDate must already be
    ''' formatted SQL date text.
    ''' </summary>
    Private Shared Function GetTransactionForUpdateReceiptNo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal saleDate As String, ByVal shopID As Integer) As DataTable
        Dim sql As String
        sql = "Select pt.* From OrderTransaction ot, PickTransactionDetail pt Where ot.SaleDate = " & saleDate & " AND ot.ShopID = " & shopID _
            & " AND  ot.TransactionID = pt.TransactionID AND ot.ComputerID = pt.ComputerID AND (ot.DocType <> pt.DocType OR  ot.ReceiptID <> pt.ReceiptID OR ot.ReceiptYear <> pt.ReceiptYear " _
            & "OR ot.ReceiptMonth <> pt.ReceiptMonth) "

        Return dbUtil.List(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Overwrites the four receipt fields of the single OrderTransaction row keyed by TransactionID
    ''' and ComputerID, and returns sqlExecute's result.
    ''' </summary>
    Private Shared Function UpdateReceiptNoInOrderTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                              ByVal transID As Integer, ByVal transComID As Integer, _
                                                              ByVal docType As Integer, ByVal receiptYear As Integer, _
                                                              ByVal receiptMonth As Integer, ByVal receiptID As Integer) As Integer

        Dim sql As String
        sql = "Update OrderTransaction Set DocType = " & docType & ", ReceiptYear = " & receiptYear & ", ReceiptMonth = " & receiptMonth & ", ReceiptID = " & receiptID _
            & " Where TransactionID = " & transID & " AND ComputerID = " & transComID

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function
#End Region

#Region "Insert TransactionData for Import Copy Transaction "
    ''' <summary>
    ''' Records each transaction's TransactionID and ComputerID in TransactionData_ForImport, all
    ''' with the same importTime, in INSERTs of up to 3000 rows. importTime is inserted as raw SQL
    ''' text, so it must already be a formatted or quoted value.
    ''' </summary>
    Public Shared Function ImportCopyTransaction_InsertTransactionDataForImport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                 ByVal dtTransaction As DataTable, ByVal importTime As String) As Integer

        Dim tmpValue As String
        Dim sql As String
        Dim sqlStatement As StringBuilder
        Dim i As Integer
        Dim foundEnd As Boolean
        Dim totalAddInStatement As Integer
        Dim dt As New DataTable

        tmpValue = ""

        If dtTransaction.Rows.Count = 0 Then
            Return 0
        End If

        sqlStatement = New StringBuilder

        For i = 0 To dtTransaction.Rows.Count
            ' i = 0 never flushes, because nothing is buffered yet.
            If i = 0 Then
                foundEnd = False
            Else
                If i = dtTransaction.Rows.Count Then
                    foundEnd = True
                Else
                    ' Flushes before row i is appended whenever i is a multiple of 3000, e.g. 7000
                    ' rows go out as 3000 at i = 3000, 3000 at i = 6000 and 1000 at the end.
                    If i Mod 3000 = 0 Then
                        foundEnd = True
                    Else
                        foundEnd = False
                    End If
                End If
            End If
            If foundEnd = True Then
                sql = sqlStatement.ToString
                ' The guard skips sending when nothing is buffered.
                If sql <> "" Then
                    sql = Mid(sql, 1, Len(sql) - 2)
                    sql = "Insert INTO TransactionData_ForImport(TransactionID, ComputerID, InsertDateTime) VALUES" & sql

                    dbUtil.sqlExecute(sql, objCnn, objTrans)
                End If
                sqlStatement = New StringBuilder

            End If

            If i = dtTransaction.Rows.Count Then
                Exit For
            End If

            tmpValue = "(" & IntegerValueForSQL(dtTransaction.Rows(i)("TransactionID")) & ", " & IntegerValueForSQL(dtTransaction.Rows(i)("ComputerID")) & ", " & importTime & ")"

            sqlStatement.Append(tmpValue & ", ")
        Next i

    End Function
#End Region

#Region "Get Current Datetime From Server"

    ''' <summary>
    ''' Reads NOW() from the database server so that timestamps follow the server clock. If no row
    ''' comes back, the local clock is used.
    ''' </summary>
    Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Date
        Dim sql As String
        Dim dt As DataTable

        sql = "Select Now() as CurDateTime "
        dt = dbUtil.List(sql, objCnn)

        If dt.Rows.Count = 0 Then
            Return Now
        Else
            Return dt.Rows(0)("CurDateTime")
        End If
    End Function

    ''' <summary>
    ''' Same as the overload above, but the query runs inside objTrans.
    ''' </summary>
    Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Date
        Dim sql As String
        Dim dt As DataTable

        sql = "Select Now() as CurDateTime "
        dt = dbUtil.List(sql, objCnn, objTrans)

        If dt.Rows.Count = 0 Then
            Return Now
        Else
            Return dt.Rows(0)("CurDateTime")
        End If
    End Function
#End Region

#Region "Check Delete document if import failure"

    ''' <summary>
    ''' Formats one parenthesised VALUES tuple in the column order that
    ''' InsertDataToImportTransferUpdateDocumentLog lists. Only fileName is escaped and quoted;
    ''' logDateTime and docUpdateDate must already be SQL-ready text.
    ''' </summary>
    Public Shared Function StringForImportTransferUpdateDocumentLog(ByVal logDateTime As String, ByVal fromShopID As Integer, _
                                                                     ByVal destinationShopID As Integer, ByVal fileName As String, _
                                                                     ByVal docID As Integer, ByVal docShopID As Integer, _
                                                                     ByVal docTypeID As Integer, ByVal docUpdateDate As String, _
                                                                     ByVal totalDocDetail As Integer, ByVal totalAfterDocDetail As Integer, _
                                                                     ByVal isSuccess As Integer, ByVal isUpdateInDB As Integer) As String
        Return "(" & logDateTime & ", " & fromShopID & ", " & destinationShopID & _
        ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(fileName) & "', " & _
        docID & ", " & docShopID & ", " & docTypeID & ", " & docUpdateDate & _
        ", " & totalDocDetail & ", " & totalAfterDocDetail & ", " & isSuccess & ", " & _
        isUpdateInDB & ") "
    End Function

    ''' <summary>
    ''' groupOfUpdateDocument must hold one or more tuples from
    ''' StringForImportTransferUpdateDocumentLog, separated by commas. The insert runs outside any
    ''' transaction.
    ''' </summary>
    Public Shared Function InsertDataToImportTransferUpdateDocumentLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfUpdateDocument As String) As Integer
        Dim sql As String

        sql = "Insert INTO TransferDataLogForImportDocument(LogDateTime, FromShopID, DestinationShopID, FileName, " & _
                    " DocumentID, ShopID, DocumentTypeID, DocumentUpdateDate, TotalDocDetail, " & _
                    "TotalDocDetailAfterUpdate, ImportSuccess, IsUpdateToDB) VALUES " & groupOfUpdateDocument
        dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function Delete3MonthOldImportTransferUpdateDocumentLog1(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim tmpDate As String
        Dim sql As String

        ' The cutoff is the date three months before the local clock. AddMonths clamps to a
        ' month's last day, so a run on the 31st targets the end of the shorter month.
        tmpDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(Now.AddMonths(-3))
        sql = "Delete From TransferDataLogForImportDocument Where LogDateTime <= " & tmpDate
        dbUtil.sqlExecute(sql, objCnn)

    End Function

    ''' <summary>
    ''' After a failed import, deletes from Document and DocDetail every document listed in the
    ''' Document and SaleDocument tables of dsUpdate, batching the IDs per ShopID. An exception is
    ''' logged with the step and fileName, and it ends only the current table's pass.
    ''' </summary>
    Public Shared Function DeleteDocumentWhenUnSuccessImport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsUpdate As DataSet, ByVal fileName As String) As Integer
        Dim i, j, shopID_delete As Integer
        Dim dt As DataTable
        Dim strDoc As New StringBuilder
        Dim documentID As String
        Dim foundEnd As Boolean
        Dim sql As String
        Dim currentStep As String
        currentStep = ""
        For i = 0 To 1
            If i = 0 Then
                ' A missing table is replaced by an empty one, so both passes follow the same
                ' path.
                If dsUpdate.Tables.Contains("Document") = True Then
                    dt = dsUpdate.Tables("Document")
                Else
                    dt = New DataTable
                End If
            Else
                If dsUpdate.Tables.Contains("SaleDocument") = True Then
                    dt = dsUpdate.Tables("SaleDocument")
                Else
                    dt = New DataTable
                End If
            End If
            Try
                ' An empty table leaves the Try at once, so the next table is still looked at.
                If dt.Rows.Count = 0 Then
                    'nothing delete
                    Exit Try
                Else
                    shopID_delete = dt.Rows(0)("ShopID")
                End If

                ' The loop runs to Rows.Count so the last pass flushes. A flush also happens every
                ' 9000 IDs and whenever ShopID changes, because each DELETE filters on a single
                ' shop. Changes are only seen between neighbouring rows, e.g. shops 1, 2, 1 give
                ' three batches.
                For j = 0 To dt.Rows.Count
                    ' At j = Rows.Count only this test runs, so the ElseIf never reads a row past
                    ' the end.
                    If j = dt.Rows.Count Or ((j Mod 9000 = 0) And (j <> 0)) Then
                        foundEnd = True
                    ElseIf shopID_delete <> dt.Rows(j)("ShopID") Then
                        foundEnd = True
                    Else
                        foundEnd = False
                    End If

                    If foundEnd = True Then
                        documentID = strDoc.ToString
                        If Trim(documentID) <> "" Then
                            documentID = Mid(documentID, 1, Len(documentID) - 2)
                        Else
                            documentID = "-1"
                        End If
                        ' currentStep names the step in progress, so the log shows which delete
                        ' failed.
                        currentStep = "Document"
                        documentID = " DocumentID IN (" & documentID & ") AND ShopID = " & shopID_delete & " "

                        sql = "Delete From Document Where " & documentID

                        ' Document rows go first, then the DocDetail rows with the same ID list
                        ' and shop filter.
                        dbUtil.sqlExecute(sql, objCnn)

                        currentStep = "DocDetail"
                        sql = "Delete From DocDetail Where " & documentID
                        dbUtil.sqlExecute(sql, objCnn)

                        strDoc = New StringBuilder

                        If j = dt.Rows.Count Then
                            Exit Try
                        Else
                            ' Switches the batch to the new shop before row j is appended; after a
                            ' flush caused by size alone, the shop is unchanged.
                            If shopID_delete <> dt.Rows(j)("ShopID") Then
                                shopID_delete = dt.Rows(j)("ShopID")
                            End If
                        End If
                    End If

                    strDoc.Append(IntegerValueForSQL(dt.Rows(j)("DocumentID")) & ", ")
                Next j
            Catch ex As Exception
                currentStep = "Error When Delete Document When Unsuccess Import : " & currentStep & "(" & fileName & ")"
                WriteImportErrorToLogFile(currentStep, ex.ToString, 0)
            End Try
        Next i
    End Function

#End Region

#Region "Check From Setting Shop Not Import Data from Web Service"

    ''' <summary>
    ''' True when the stop-import property for key 1 holds PropertyValue 1. A failed query is
    ''' treated as having no setting and gives False.
    ''' </summary>
    Public Shared Function IsNotImportDataFromWebService(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim dt As New DataTable
        Dim sql As String

        sql = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 7 AND PropertyID = " & MANAGEDATA_STOPIMPORTDATA_FROM_WEBSERVICE & " AND KeyID = 1 "

        Try
            dt = dbUtil.List(sql, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try

        If dt.Rows.Count = 0 Then
            Return False
        End If

        If dt.Rows(0)("PropertyValue") = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Check Setting Calculate Reward Point From Reward History or Reward Calculate Member Table"

    ''' <summary>
    ''' Same kind of lookup for the reward-calculation property, but it runs inside objTrans and
    ''' lets query errors reach the caller.
    ''' </summary>
    Public Shared Function IsCalculateRewardPointFromRewardCalculateMember(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Boolean
        Dim dt As New DataTable
        Dim sql As String

        sql = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 7 AND PropertyID = " & MANAGEDATA_CALCULATEPOINTFROM_REWARDCALCULATEMEMBER_FOR_WEBSERVICE & " AND KeyID = 1 "

        dt = dbUtil.List(sql, objCnn, objTrans)

        If dt.Rows.Count = 0 Then
            Return False
        End If

        If dt.Rows(0)("PropertyValue") = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True when program type 1, property 137 has a value row for fromShopID with PropertyValue 2,
    ''' and the property itself is not marked deleted in ProgramProperty.
    ''' </summary>
    Public Shared Function IsSkipCalculateRewardPointFromRewardPointHistory(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal fromShopID As Integer) As Boolean
        Dim dt As New DataTable
        Dim sql As String

        sql = "Select PropertyValue, PropertyTextValue From ProgramProperty p, ProgramPropertyValue pv Where p.ProgramTypeID = pv.ProgramTypeID"
        sql = sql & " AND p.PropertyID = pv.PropertyID AND p.Deleted = 0 AND  pv.ProgramTypeID = 1 AND pv.PropertyID = 137 AND  pv.KeyID = " & fromShopID _
            & " AND pv.PropertyValue = 2 "

        dt = dbUtil.List(sql, objCnn, objTrans)

        If dt.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Queues every member in dtRewardHistory with AlreadyCalculate = 0 in a single INSERT with no
    ''' batching. A member that appears twice in the history is listed twice in the statement.
    ''' </summary>
    Public Shared Function RewardPoint_InsertRewardPointCalculateMember(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtRewardHistory As DataTable) As Integer
        Dim sql As String
        Dim sqlStatement As New StringBuilder
        Dim i As Integer

        If dtRewardHistory.Rows.Count = 0 Then
            Return 0
        End If

        For i = 0 To dtRewardHistory.Rows.Count - 1
            sqlStatement.Append("(" & IntegerValueForSQL(dtRewardHistory.Rows(i)("MemberID")) & ", 0), ")
        Next i

        sql = sqlStatement.ToString

        If sql <> "" Then
            sql = "Insert INTO RewardPointCalculateMember(MemberID, AlreadyCalculate) VALUES " & Mid(sql, 1, Len(sql) - 2)
            dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If

    End Function

    ''' <summary>
    ''' CLng accepts numbers and numeric text, rounds fractions, and throws on DBNull or non-numeric
    ''' text, so a bad key stops the statement from being built. Invariant culture keeps the digits
    ''' free of local formatting.
    ''' </summary>
    Private Shared Function IntegerValueForSQL(ByVal value As Object) As String
        Return CLng(value).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
