Imports POSMySQL.POSControl
Imports POSMySQL.POSMySQLModule
Imports MySql.Data.MySqlClient
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports pRoMiSeUtil.pRoMiSeUtil
Partial Public Class ImportDataMySQL

#Region "Module to Add or Update Data to Database"
    ''' <summary>
    ''' Tries one fast path and one slow path. It first hands the whole table to
    ''' AddBlockOfDataInToDatabase, which sends multi-row inserts. If that throws, it builds one
    ''' INSERT per row from the same column information and runs each one in turn, so the error from
    ''' the first row that fails reaches the caller.
    ''' </summary>
    Public Shared Function AddNewDataToDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal AddDataTable As DataTable, _
                                        ByVal TableName As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String
        Dim i As Integer
        Dim strInsertSQL As String
        Dim AddColumnSQL As String
        Dim dataColumnInfoTable As New DataTable
        Dim strInsertSQLOnlyColumn As String = ""
        Dim strAddSQLOnlyValue As String

        Try
            'Add the data into database.
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, AddDataTable, TableName, isWriteSQLLog, xmlFileName)
        Catch ex As Exception  'Could not insert the block of data into database.
            'Get the column information.
            dataColumnInfoTable = GetTableInfo(dbUtil, objCnn, objTrans, TableName, AddDataTable, True)
            ' GetTableInfo is called with True, as in AddBlockOfDataInToDatabase, so the per-row
            ' statements use the same column list as the block statements did.
            AddColumnSQL = GenerateAddColumnSQL(dataColumnInfoTable)
            strInsertSQLOnlyColumn = "Insert INTO " & TableName & " (" & AddColumnSQL & ") values "
            ' Each row becomes its own statement. For example, 3 rows give 3 separate "Insert INTO
            ' T (cols) values (...)" executions inside the caller's transaction.
            For i = 0 To AddDataTable.Rows.Count - 1
                strAddSQLOnlyValue = "(" & GenerateAddSQL(dataColumnInfoTable, AddDataTable, i) & ") "
                strInsertSQL = strInsertSQLOnlyColumn & strAddSQLOnlyValue
                If Trim(strInsertSQL) <> "" Then
                    'Insert the data into database.
                    Try
                        dbUtil.sqlExecute(strInsertSQL, objCnn, objTrans)
                    Catch ex1 As Exception
                        Dim errString As String
                        errString = ex1.ToString
                        ' The first failing row ends the loop and the method; rows after it are
                        ' not attempted.
                        Throw ex1
                    End Try
                End If
            Next i
        End Try
        ' Returns an empty string when the block insert succeeded. When the per-row path ran, it
        ' returns the "Insert INTO T (cols) values " prefix.
        AddNewDataToDatabase = strInsertSQLOnlyColumn
    End Function

    ''' <summary>
    ''' Replaces rows by key. It first deletes every database row whose primaryKey matches an
    ''' incoming row, in DELETE ... IN batches of up to 5,000 keys, and then inserts all incoming
    ''' rows with AddBlockOfDataInToDatabase. The return value is always an empty string.
    ''' </summary>
    Public Shared Function AddNewOrUpdateDataToDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                        ByVal updateData As DataTable, ByVal TableName As String, _
                                                        ByVal primaryKey As String, _
                                                        ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String

        Dim strSQL As String
        Dim strCheckPrimaryKey As String = ""
        Dim AddNewOrUpdateError As String = ""
        Dim canUpdateDataToDatabase As Boolean

        'Delete the Data, which is in updateData Table from database, 
        Try
            ' An empty table returns before any SQL is sent.
            If updateData.Rows.Count = 0 Then
                Return AddNewOrUpdateError
            End If
            ' The loop runs one step past the last row so that step only flushes the pending keys.
            ' For example, 12,000 rows give deletes at i = 5,000 (rows 0–4,999), i = 10,000 (rows
            ' 5,000–9,999) and i = 12,000 (rows 10,000–11,999).
            For i = 0 To updateData.Rows.Count
                If i = updateData.Rows.Count Then
                    canUpdateDataToDatabase = True
                Else
                    ' At i = 0 no keys have been gathered, so nothing is flushed.
                    If i = 0 Then
                        canUpdateDataToDatabase = False
                    Else
                        If i Mod 5000 = 0 Then
                            canUpdateDataToDatabase = True
                        Else
                            canUpdateDataToDatabase = False
                        End If
                    End If
                End If

                ' The non-empty check keeps the IN list from being empty.
                If canUpdateDataToDatabase And (strCheckPrimaryKey <> "") Then
                    ' Mid drops the trailing ", " left by the last appended key.
                    strCheckPrimaryKey = Mid(strCheckPrimaryKey, 1, Len(strCheckPrimaryKey) - 2)
                    strSQL = " Delete From " & TableName & " Where " & primaryKey & " IN (" & strCheckPrimaryKey & ") "
                    If isWriteSQLLog Then
                        WriteSQLStatementLogFile(xmlFileName, "Delete Data From " & TableName, strSQL)
                    End If
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                    strCheckPrimaryKey = ""
                End If

                If i = updateData.Rows.Count Then
                    Exit For
                End If
                ' Each key is wrapped in quotes after escaping. It is appended after the flush
                ' check, so row i always lands in the next batch rather than the one just sent.
                strCheckPrimaryKey = strCheckPrimaryKey & "'" & ReplaceSuitableStringForSQL(Convert.ToString(updateData.Rows(i).Item(primaryKey))) & "', "
            Next

            ' The insert runs only after every delete batch has finished, so no delete can remove
            ' a row inserted by this call.
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, updateData, TableName, isWriteSQLLog, xmlFileName)
        Catch ex As Exception
            Throw ex
        End Try

        Return AddNewOrUpdateError
    End Function

    ''' <summary>
    ''' Reads the whole table ordered by primaryKey and walks it alongside updateData with the
    ''' pointer j. It deletes the matching database row, if there is one, and then inserts each
    ''' incoming row with its own INSERT. The walk finds matches only if updateData is also sorted
    ''' ascending by primaryKey. Always returns an empty string.
    ''' </summary>
    Public Shared Function AddNewOrUpdateDataToDatabaseOldVersion(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                        ByVal updateData As DataTable, ByVal TableName As String, ByVal primaryKey As String) As String
        Dim strSQL As String
        Dim AddColumnSQL As String
        Dim strAddDataSQL As String
        Dim strInsertSQL As String
        Dim i, j As Integer
        Dim DBTable As New DataTable
        Dim dataColumnInfoTable As New DataTable
        Dim AddNewOrUpdateError As String = ""
        Dim isExistInDatabase As Boolean  'isExistInDatabase = True:  Revise Data in Database.

        'Delete the Data, which is in updateData Table from database, 
        Try
            j = 0
            ' Every row of the table is loaded into memory for the key comparison.
            strSQL = " Select * From " & TableName & " Order by " & primaryKey
            DBTable = dbUtil.List(strSQL, objCnn, objTrans)
            dataColumnInfoTable = GetTableInfo(dbUtil, objCnn, objTrans, TableName, updateData, False)
            AddColumnSQL = GenerateAddColumnSQL(dataColumnInfoTable)

            For i = 0 To updateData.Rows.Count - 1
                If i >= updateData.Rows.Count Then Exit For
                ' Once j passes the last database row, no later incoming key can match.
                If j >= DBTable.Rows.Count Then
                    isExistInDatabase = False
                ElseIf (DBTable.Rows(j).Item(primaryKey) = updateData.Rows(i).Item(primaryKey)) Then
                    isExistInDatabase = True
                Else
                    ' Moves j forward to the first database key that is not smaller than the
                    ' incoming key. For example, with database keys 1, 3, 5 and incoming key 3, j
                    ' moves from index 0 to 1 and a match is found. For incoming key 4, j stays on
                    ' key 5 and no match is found.
                    If DBTable.Rows(j).Item(primaryKey) < updateData.Rows(i).Item(primaryKey) Then
                        For j = j To DBTable.Rows.Count - 1
                            If DBTable.Rows(j).Item(primaryKey) >= updateData.Rows(i).Item(primaryKey) Then Exit For
                        Next
                    End If
                    If j >= DBTable.Rows.Count Then
                        isExistInDatabase = False
                    ElseIf DBTable.Rows(j).Item(primaryKey) = updateData.Rows(i).Item(primaryKey) Then
                        isExistInDatabase = True
                    Else
                        isExistInDatabase = False
                    End If
                End If

                ' The delete uses the database row's own key value as a parameter.
                If isExistInDatabase Then
                    'Delete the Data from Database if this Data is added into updateData Table
                    strSQL = "Delete From " & TableName & " Where " & primaryKey & " = @PrimaryKeyValue"
                    Using deleteCommand As New MySqlCommand(strSQL, objCnn, objTrans)
                        deleteCommand.Parameters.AddWithValue("@PrimaryKeyValue", DBTable.Rows(j).Item(primaryKey))
                        deleteCommand.ExecuteNonQuery()
                    End Using
                    ' After a match, j moves past the deleted row so the next incoming key is
                    ' compared with the following database row.
                    j = j + 1
                End If

                strAddDataSQL = GenerateAddSQL(dataColumnInfoTable, updateData, i)

                ' The insert runs for every incoming row, matched or not.
                strInsertSQL = "Insert INTO " & TableName & " (" & AddColumnSQL & ") values (" & strAddDataSQL & ")"
                If Trim(strInsertSQL) <> "" Then
                    dbUtil.sqlExecute(strInsertSQL, objCnn, objTrans)
                End If
            Next i
        Catch ex As Exception
            Throw ex
        End Try

        Return AddNewOrUpdateError
    End Function
#End Region

    ''' <summary>
    ''' Copies IsOutOfStock from Products into the rows of dtProductOverWrite, matching by ProductID
    ''' and changing the rows in place. Rows whose ProductID is not in Products keep their own
    ''' value. The return type is String, so each 0 comes back as "0".
    ''' </summary>
    Public Shared Function SetIsOutOfStockForProductOverWrite(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtProductOverWrite As DataTable, _
                                                              ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String
        ' An empty table returns before any query, which also keeps the IN list below from being
        ' empty.
        If dtProductOverWrite.Rows.Count = 0 Then Return 0
        Dim strSQL As String
        Dim productList As String = ""
        Dim productListTable As DataTable
        Dim findRecord() As DataRow
        Dim i As Integer
        Dim productListCommand As New MySqlCommand()
        For i = 0 To dtProductOverWrite.Rows.Count - 1
            ' Each row gets its own parameter, @ProductID0, @ProductID1 and so on, so the IN list
            ' has as many placeholders as rows.
            productList = productList & "@ProductID" & i & ", "
            productListCommand.Parameters.AddWithValue("@ProductID" & i, dtProductOverWrite.Rows(i).Item("ProductID"))
        Next
        ' Removes the trailing ", " after the last placeholder.
        productList = Mid(productList, 1, Len(productList) - 2)

        strSQL = "Select ProductID, IsOutOfStock From Products Where ProductID IN (" & productList & ") "
        productListCommand.CommandText = strSQL
        productListCommand.Connection = objCnn
        productListCommand.Transaction = objTrans
        productListTable = New DataTable
        ' The command carries the caller's connection and transaction, so the read sees changes
        ' already made in that transaction.
        Using productListAdapter As New MySqlDataAdapter(productListCommand)
            productListAdapter.Fill(productListTable)
        End Using
        productListCommand.Dispose()

        For i = 0 To dtProductOverWrite.Rows.Count - 1
            ' The ProductID value goes into the DataTable filter without quotes, so it is compared
            ' as a number.
            findRecord = productListTable.Select("ProductID = " & dtProductOverWrite.Rows(i).Item("ProductID") & " ")
            If findRecord.Length > 0 Then
                dtProductOverWrite.Rows(i).Item("IsOutOfStock") = findRecord(0).Item("IsOutOfStock")
            End If
        Next
        Return 0
    End Function

#Region "Module to Update the Log for the Import/Export File"
    ''' <summary>
    ''' Works only on the first row of dtLog. It deletes the TransferDataLog row that matches its
    ''' LogID, GroupType, DataType and FromShopID. It then inserts that log again with the
    ''' import-success result code, adds a second success entry for this import, and copies the log
    ''' into the temporary export table. An empty table returns 0 with no SQL sent.
    ''' </summary>
    Public Shared Function UpdateImportLogAndInsertExportLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtLog As DataTable, _
                                                             ByVal staffID As Integer, ByVal importDateTime As String) As Integer
        Dim batchID As Integer
        Dim batchShopID As Integer
        If dtLog.Rows.Count = 0 Then Return 0

        Dim strSQL As String = "Delete From TransferDataLog Where LogID = @LogID AND GroupType = @GroupType" & _
                                " AND " & " DataType = @DataType AND FromShopID = @FromShopID"
        Using deleteCommand As New MySqlCommand(strSQL, objCnn, objTrans)
            deleteCommand.Parameters.AddWithValue("@LogID", dtLog.Rows(0).Item("LogID"))
            deleteCommand.Parameters.AddWithValue("@GroupType", dtLog.Rows(0).Item("GroupType"))
            deleteCommand.Parameters.AddWithValue("@DataType", dtLog.Rows(0).Item("DataType"))
            deleteCommand.Parameters.AddWithValue("@FromShopID", dtLog.Rows(0).Item("FromShopID"))
            deleteCommand.ExecuteNonQuery()
        End Using

        Dim DeleteError As Integer
        ' The text "NULL" is passed on as a SQL literal when the criteria time is DBNull.
        Dim useCriteriaStartTime As String = "NULL"
        Dim useCriteriaEndTime As String = "NULL"

        If Not IsDBNull(dtLog.Rows(0).Item("CriteriaStartTime")) Then
            useCriteriaStartTime = FormatDateTimeForMySQL(dtLog.Rows(0).Item("CriteriaStartTime"))
        End If
        If Not IsDBNull(dtLog.Rows(0).Item("CriteriaEndTime")) Then
            useCriteriaEndTime = FormatDateTimeForMySQL(dtLog.Rows(0).Item("CriteriaEndTime"))
        End If

        ' A missing column, or a DBNull that cannot convert to Integer, throws here and the value
        ' falls back to 0. BatchShopID is handled the same way below.
        Try
            batchID = dtLog.Rows(0).Item("BatchID")
        Catch ex As Exception
            batchID = 0
        End Try
        Try
            batchShopID = dtLog.Rows(0).Item("BatchShopID")
        Catch ex As Exception
            batchShopID = 0
        End Try

        ' The original log is written again with its own staff and log time, but its result code
        ' is set to LOG_RESULTCODE_IMPORTSUCCESS.
        ManageTransferLogMySQL.InsertNewTransferLog(dbUtil, objCnn, objTrans, dtLog.Rows(0).Item("LogID"), dtLog.Rows(0).Item("GroupType"), dtLog.Rows(0).Item("DataType"), dtLog.Rows(0).Item("FromShopID"), _
                                    dtLog.Rows(0).Item("DestinationShopID"), dtLog.Rows(0).Item("FileName"), dtLog.Rows(0).Item("StaffID"), _
                                    FormatDateTimeForMySQL(dtLog.Rows(0).Item("LogDateTime")), useCriteriaStartTime, useCriteriaEndTime, _
                                    dtLog.Rows(0).Item("IsFromLastUpdate"), batchID, batchShopID, LOG_RESULTCODE_IMPORTSUCCESS)
        ' The second entry uses LogID -1, the import group type, and the importing staffID and
        ' importDateTime. importDateTime must already be a SQL literal.
        ManageTransferLogMySQL.InsertNewTransferLog(dbUtil, objCnn, objTrans, -1, LOG_GROUPTYPE_IMPORTDATA, dtLog.Rows(0).Item("DataType"), dtLog.Rows(0).Item("FromShopID"), _
                                    dtLog.Rows(0).Item("DestinationShopID"), dtLog.Rows(0).Item("FileName"), staffID, importDateTime, useCriteriaStartTime, _
                                    useCriteriaEndTime, dtLog.Rows(0).Item("IsFromLastUpdate"), batchID, batchShopID, LOG_RESULTCODE_IMPORTSUCCESS)
        ' The temporary export table receives the log's original ResultCode, not the success code
        ' used above.
        ManageTransferLogMySQL.InsertTransferExportLogIntoTempTable(dbUtil, objCnn, objTrans, dtLog.Rows(0).Item("LogID"), dtLog.Rows(0).Item("GroupType"), dtLog.Rows(0).Item("DataType"), dtLog.Rows(0).Item("FromShopID"), _
                                                dtLog.Rows(0).Item("DestinationShopID"), dtLog.Rows(0).Item("ResultCode"))
        ' DeleteError is never assigned, so this returns 0.
        Return DeleteError
    End Function

    ''' <summary>
    ''' Writes one auto-export-to-HQ log entry from the first row of dtLog, passing 2 in the
    ''' DataStatus position of the column order noted below. The function has no Return after the
    ''' call, so it yields Integer's default of 0.
    ''' </summary>
    Public Shared Function InsertExportLogForAutoExportToHQ(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtLog As DataTable, _
                                                             ByVal staffID As Integer, ByVal importDateTime As String, ByVal isExportToHQ As Integer, _
                                                             ByVal dataType As Integer) As Integer
        If dtLog.Rows.Count = 0 Then Return 0
        Dim strExportDateTime As String

        ' A DBNull ExportDateTime is passed as the SQL literal NULL.
        If Not IsDBNull(dtLog.Rows(0).Item("ExportDateTime")) Then
            strExportDateTime = FormatDateTimeForMySQL(dtLog.Rows(0).Item("ExportDateTime"))
        Else
            strExportDateTime = "NULL"
        End If

        'LogID, FromShopID, ToShopID, ExportDateTime, ImportDateTime, DataStatus, IsExportToHQ, DataType
        ManageTransferLogMySQL.InsertNewTransferLogForAutoExportToHQ(dbUtil, objCnn, objTrans, dtLog.Rows(0).Item("LogID"), dtLog.Rows(0).Item("FromShopID"), _
                                    dtLog.Rows(0).Item("DestinationShopID"), strExportDateTime, importDateTime, 2, _
                                    isExportToHQ, dataType)
    End Function

    ''' <summary>
    ''' Records the last update date for a pair of shops. It creates the InnoDB table when SHOW
    ''' TABLE STATUS finds no InnoDB table with that name. It then replaces the pair's row by
    ''' deleting it and inserting it again. updateDate is placed into the SQL unchanged and must be
    ''' a SQL literal. Returns 0 by default.
    ''' </summary>
    Public Shared Function SetUpdateDateTransferLogForAutoExportToHQ(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                    ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal updateDate As String) As Integer
        Dim strSQL As String
        Dim dtTableStatus As DataTable
        strSQL = "Show Table Status Where Engine = 'InnoDB' AND Name = 'TransferDataLogForAutoExportToHQUpdateDate' "
        dtTableStatus = dbUtil.List(strSQL, objCnn, objTrans)
        If dtTableStatus.Rows.Count = 0 Then
            strSQL = "CREATE TABLE TransferDataLogForAutoExportToHQUpdateDate " & _
                        "(FromShopID INT(11) NOT NULL DEFAULT '0', " & _
                        "DestinationShopID INT(11) NOT NULL DEFAULT '0', " & _
                        "LastUpdateDate datetime NULL, " & _
                        "PRIMARY KEY(fromShopID, DestinationShopID) ) TYPE=INNODB;"
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End If

        ' Deleting before inserting keeps at most one row per FromShopID and DestinationShopID,
        ' matching the table's primary key.
        strSQL = "Delete From TransferDataLogForAutoExportToHQUpdateDate Where " & _
                    "FromShopID = " & fromShopID & " AND DestinationShopID = " & toShopID
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        strSQL = "Insert INTO TransferDataLogForAutoExportToHQUpdateDate(FromShopID, DestinationShopID, LastUpdateDate) " & _
                        "VALUES(" & fromShopID & ", " & toShopID & ", " & updateDate & ")"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Sets ImportDateTime on the log rows that match LogID and FromShopID. importDateTime is
    ''' placed into the SQL unchanged, so it must be a SQL literal such as a quoted date or NULL.
    ''' </summary>
    Public Shared Function UpdateImportTimeInTransferLogForAutoExportToHQ(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                            ByVal logID As Integer, ByVal fromShopID As Integer, ByVal importDateTime As String) As Integer
        Dim strSQL As String = "Update TransferDataLogForAutoExportToHQ Set ImportDateTime = " & importDateTime & _
                                " Where LogID = " & logID & " AND FromShopID = " & fromShopID
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Uses the same delete-then-insert pattern to keep one UpdateWebServiceDateTime row per
    ''' ShopID. updateDate must be a SQL literal.
    ''' </summary>
    Public Shared Function UpdateAutoExportToHQDateTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                        ByVal shopID As Integer, ByVal updateDate As String) As Integer
        Dim strSQL As String

        strSQL = "Delete From UpdateWebServiceDateTime Where ShopID = " & shopID
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Insert INTO UpdateWebServiceDateTime(ShopID, UpdateDate) VALUES(" & shopID & ", " & updateDate & ")"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function

#End Region

#Region "Module to Change the Data in Database to AlreadyExportToHQ"
    ''' <summary>
    ''' Sets AlreadyExportToHQ = 1 on every row whose primaryKey is in updateData, using UPDATE ...
    ''' IN batches of up to 9,000 quoted keys. For example, 20,000 rows flush at i = 9,000, 18,000
    ''' and 20,000. Always returns 0.
    ''' </summary>
    Public Shared Function SetAlreadyExportToHQInDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal updateData As DataTable, _
                                                        ByVal fromShopID As Integer, ByVal primaryKey As String, ByVal tableName As String) As Integer
        Dim i As Integer
        Dim strSQL As String
        Dim strCheckPrimaryKey As String = ""
        Dim canUpdateDataToDatabase As Boolean

        If updateData.Rows.Count = 0 Then
            Return 0
        End If

        For i = 0 To updateData.Rows.Count
            If i = updateData.Rows.Count Then
                canUpdateDataToDatabase = True
            Else
                If i = 0 Then
                    canUpdateDataToDatabase = False
                Else
                    If i Mod 9000 = 0 Then
                        canUpdateDataToDatabase = True
                    Else
                        canUpdateDataToDatabase = False
                    End If
                End If
            End If

            ' No empty-list check is needed here. A flush only happens at a multiple of 9,000 or
            ' at the end, and the early return guarantees at least one key has been gathered by
            ' then.
            If canUpdateDataToDatabase Then
                strSQL = "Update " & tableName & " Set AlreadyExportToHQ = 1 " & _
                            " Where " & primaryKey & " IN (" & Mid(strCheckPrimaryKey, 1, Len(strCheckPrimaryKey) - 2) & ") "
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                strCheckPrimaryKey = ""
            End If

            If i = updateData.Rows.Count Then Exit For
            strCheckPrimaryKey = strCheckPrimaryKey & "'" & ReplaceSuitableStringForSQL(Convert.ToString(updateData.Rows(i).Item(primaryKey))) & "', "

        Next

        Return 0
    End Function

    ''' <summary>
    ''' Groups consecutive rows by strKey1 and sends one UPDATE per group, with the strKey2 values
    ''' in an IN list. For example, rows (1,a), (1,b), (2,c) give "key1 = '1' AND key2 IN ('a','b')"
    ''' at i = 2 and "key1 = '2' AND key2 IN ('c')" at the end. Rows should be sorted by strKey1;
    ''' otherwise one key1 value is split over several updates. Groups have no size cap.
    ''' </summary>
    Public Shared Function SetAlreadyExportToHQInDatabaseFor2KeyTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal updateData As DataTable, _
                                                                        ByVal fromShopID As Integer, ByVal strKey1 As String, ByVal strKey2 As String, _
                                                                        ByVal alreadyExportColumnName As String, ByVal tableName As String) As Integer
        Dim key1Value As Integer
        Dim i As Integer
        Dim strSQL As String
        Dim strCheckPrimaryKey As String = ""
        Dim canUpdateDataToDatabase As Boolean

        If updateData.Rows.Count = 0 Then
            Return 0
        End If
        key1Value = 0
        For i = 0 To updateData.Rows.Count
            If i = updateData.Rows.Count Then
                canUpdateDataToDatabase = True
            Else
                If i = 0 Then
                    canUpdateDataToDatabase = False
                Else
                    ' key1Value is an Integer, so strKey1 values must convert to whole numbers. A
                    ' change from the previous row's key1 triggers a flush.
                    If key1Value <> updateData.Rows(i).Item(strKey1) Then
                        canUpdateDataToDatabase = True
                    Else
                        canUpdateDataToDatabase = False
                    End If
                End If
            End If

            If canUpdateDataToDatabase Then
                strSQL = "Update " & tableName & " Set " & alreadyExportColumnName & " = 1 " & _
                            " Where " & strKey1 & " = '" & key1Value & "' AND " & strKey2 & " IN (" & _
                            Mid(strCheckPrimaryKey, 1, Len(strCheckPrimaryKey) - 2) & ") "
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                strCheckPrimaryKey = ""
            End If

            If i = updateData.Rows.Count Then Exit For
            ' key1Value is updated only after the flush, so each UPDATE uses the key1 of the group
            ' just finished.
            key1Value = updateData.Rows(i).Item(strKey1)
            strCheckPrimaryKey = strCheckPrimaryKey & "'" & ReplaceSuitableStringForSQL(CStr(updateData.Rows(i).Item(strKey2))) & "', "
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Generalizes the two-key version. Every key name except the last defines the group, and the
    ''' last key's values go into the IN list. A flush happens whenever any group key changes
    ''' between consecutive rows, and once more at the end. With two names it behaves like
    ''' SetAlreadyExportToHQInDatabaseFor2KeyTable.
    ''' </summary>
    Public Shared Function SetAlreadyExportToHQInDatabaseForMoreThan2KeyTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal updateData As DataTable, _
                                                                        ByVal fromShopID As Integer, ByVal strKeyName() As String, _
                                                                        ByVal alreadyExportColumnName As String, ByVal tableName As String) As Integer
        Dim i, j As Integer
        Dim strSQL As String
        Dim strCheckPrimaryKey As String = ""
        Dim canUpdateDataToDatabase As Boolean
        Dim strWhereCondition As String
        Dim arrKeyValue() As Integer
        'arrKeyValue(0) to arrKeyValue(strKeyName.length - 2) is the value of Key in Where condition, strKeyName.Length - 1 is the Key to update the AlreadyExportToHQ = 1

        If updateData.Rows.Count = 0 Then
            Return 0
        End If
        ' The array holds one value per group key, that is, one fewer than strKeyName.Length.
        ReDim arrKeyValue(strKeyName.Length - 2)
        For j = 0 To arrKeyValue.Length - 1
            arrKeyValue(j) = 0
        Next

        For i = 0 To updateData.Rows.Count
            If i = updateData.Rows.Count Then
                canUpdateDataToDatabase = True
            Else
                If i = 0 Then
                    canUpdateDataToDatabase = False
                Else
                    canUpdateDataToDatabase = False
                    ' The first group key that differs is enough to flush, so the remaining keys
                    ' are not compared.
                    For j = 0 To arrKeyValue.Length - 1
                        If arrKeyValue(j) <> updateData.Rows(i).Item(strKeyName(j)) Then
                            canUpdateDataToDatabase = True
                            Exit For
                        End If
                    Next
                End If
            End If

            If canUpdateDataToDatabase Then
                strWhereCondition = ""
                For j = 0 To arrKeyValue.Length - 1
                    ' Each group key is quoted and joined with AND, and the trailing AND connects
                    ' to the IN clause on the last key.
                    strWhereCondition = strWhereCondition & strKeyName(j) & " = '" & arrKeyValue(j) & "' AND "
                Next

                strSQL = "Update " & tableName & " Set " & alreadyExportColumnName & " = 1 " & _
                            " Where " & strWhereCondition & strKeyName(strKeyName.Length - 1) & " IN (" & _
                            Mid(strCheckPrimaryKey, 1, Len(strCheckPrimaryKey) - 2) & ") "
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                strCheckPrimaryKey = ""
            End If

            If i = updateData.Rows.Count Then Exit For

            ' The group values are copied from row i only after the flush, so the UPDATE just sent
            ' used the previous group's values.
            For j = 0 To arrKeyValue.Length - 1
                arrKeyValue(j) = updateData.Rows(i).Item(strKeyName(j))
            Next

            strCheckPrimaryKey = strCheckPrimaryKey & "'" & _
                    ReplaceSuitableStringForSQL(CStr(updateData.Rows(i).Item(strKeyName(strKeyName.Length - 1)))) & "', "
        Next

        Return 0
    End Function
#End Region

End Class
