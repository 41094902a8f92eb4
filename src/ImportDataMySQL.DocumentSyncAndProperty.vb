' These shared routines apply data received from another shop inside the caller's MySQL connection
' and transaction. They flag documents as exported, reconcile voucher sync logs, and replace the
' printer and property tables while keeping locally owned columns. They also record transfer-log
' result codes and prepare copies of sale tables. Several of them stage keys in a scratch table
' named after the source shop, join against it and drop it. Every statement receives the same
' objTrans, so the caller decides whether the whole import commits or rolls back.
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl
Partial Public Class ImportDataMySQL



#Region "Set Already Export To HQ for Update in Document"
    ''' <summary>
    ''' Filters dtDocData in place, then marks the surviving documents locally in two passes. First
    ''' it removes each incoming row whose local Document copy has a later UpdateDate. Then it sets
    ''' AlreadyExportToHQ and AlreadyExportToBranch for the rows that remain. The caller's table
    ''' loses rows, so callers that reuse dtDocData afterwards see only the documents that were
    ''' flagged.
    ''' </summary>
    Public Shared Function SetAlreadyExportToHQInDocument(ByVal dbUtil As CDBUtil, _
                                            ByVal objCnn As MySqlConnection, _
                                            ByVal objTrans As MySqlTransaction, _
                                            ByVal dtDocData As DataTable, ByVal fromShopID As Integer) As String
        ' With no rows there is nothing to compare, so the scratch table is never created.
        If dtDocData.Rows.Count = 0 Then
            Return ""
        End If
        Dim sSQL As String
        ' The suffix joins the shop and the connection's server thread, for example shop 5 on
        ' thread 1234 gives "5_1234". Imports from different shops or connections therefore stage
        ' into different tables.
        Dim tempTableSuffix As String = fromShopID & "_" & objCnn.ServerThread
        ' Dropping first discards a table left behind by an earlier run that failed before its own
        ' drop.
        sSQL = "Drop Table If Exists CheckUpdateDocumentForExportToHQ" & tempTableSuffix & ";"
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        sSQL = "Create Table If NOT Exists CheckUpdateDocumentForExportToHQ" & tempTableSuffix & "  (DocumentID int NOT NULL, ShopID int NOT NULL, UpdateDate datetime NULL) "
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        Dim j As Integer
        For j = 0 To dtDocData.Rows.Count - 1
            Dim updateDateStr As String
            ' The date is spliced into the SQL text rather than bound as a parameter. A missing
            ' date becomes the SQL keyword NULL.
            If Not IsDBNull(dtDocData.Rows(j).Item("UpdateDate")) Then
                updateDateStr = FormatDateTimeForMySQL(CDate(dtDocData.Rows(j).Item("UpdateDate")))
            Else
                updateDateStr = "NULL"
            End If
            sSQL = "Insert INTO CheckUpdateDocumentForExportToHQ" & tempTableSuffix & "(DocumentID, ShopID, UpdateDate) " & _
                    "VALUES(@DocumentID, @ShopID," & updateDateStr & ")"
            Using cmd As New MySqlCommand(sSQL, objCnn, objTrans)
                cmd.Parameters.AddWithValue("@DocumentID", dtDocData.Rows(j).Item("DocumentID"))
                cmd.Parameters.AddWithValue("@ShopID", dtDocData.Rows(j).Item("ShopID"))
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' The join returns only documents whose local copy is newer than the incoming one. An
        ' incoming NULL UpdateDate makes the comparison NULL, so such rows are never returned and
        ' never filtered out.
        sSQL = "Select d.DocumentID, d.ShopID From Document d, CheckUpdateDocumentForExportToHQ" & tempTableSuffix & " nd " & _
                        "Where d.DocumentID = nd.DocumentID AND d.ShopID = nd.ShopID AND  d.UpdateDate > nd.UpdateDate "
        Dim dtDoc As DataTable = dbUtil.List(sSQL, objCnn, objTrans)
        sSQL = "Drop Table If Exists CheckUpdateDocumentForExportToHQ" & tempTableSuffix & ";"
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        ' For each newer local document, the first matching incoming row is removed. Leaving the
        ' inner loop right after RemoveAt keeps the shifted indexes from being used.
        For i As Integer = 0 To dtDoc.Rows.Count - 1
            For j = 0 To dtDocData.Rows.Count - 1
                If j >= dtDocData.Rows.Count Then
                    Exit For
                End If
                If dtDocData.Rows(j).Item("DocumentID") = dtDoc.Rows(i).Item("DocumentID") And _
                    dtDocData.Rows(j).Item("ShopID") = dtDoc.Rows(i).Item("ShopID") Then
                    dtDocData.Rows.RemoveAt(j)
                    Exit For
                End If
            Next
        Next
        ' If every incoming document was stale, no flag updates are needed.
        If dtDocData.Rows.Count = 0 Then
            Return ""
        End If
        Dim isFlushBatch As Boolean
        Dim Docids As New System.Collections.Generic.List(Of Object)
        Dim shopID As Integer
        ' Both passes walk the same filtered rows but choose different rows and a different column
        ' to set.
        For k As Integer = 0 To 1 ' 0 for AlreadyExportToHQ Update, 1 for AlreadyExportToBranch Update
            ' The loop runs one step past the last row. That extra step, with j equal to Count,
            ' forces the final batch to be written.
            For j = 0 To dtDocData.Rows.Count
                If j = dtDocData.Rows.Count Then
                    isFlushBatch = True
                Else
                    If j = 0 Then
                        isFlushBatch = False
                    Else
                        ' shopID still holds the previous row's ShopID here, because it is
                        ' reassigned only after the flush check. For ShopIDs 3,3,7 the batch for
                        ' shop 3 is flushed at j=2 and the batch for shop 7 at j=3. Unsorted rows
                        ' just produce more, smaller batches.
                        If shopID <> dtDocData.Rows(j).Item("ShopID") Then
                            isFlushBatch = True
                        Else
                            isFlushBatch = False
                        End If
                    End If
                End If
                ' A shop with no qualifying rows leaves Docids empty, so no UPDATE is issued for
                ' it.
                If isFlushBatch And (Docids.Count > 0) Then
                    If k = 0 Then
                        sSQL = "Update Document Set AlreadyExportToHQ = 1 "
                    Else
                        sSQL = "Update Document Set AlreadyExportToBranch = 1 "
                    End If
                    Dim idParams As New Text.StringBuilder
                    For p As Integer = 0 To Docids.Count - 1
                        If p > 0 Then idParams.Append(", ")
                        idParams.Append("@DocID" & p)
                    Next
                    ' ShopID is concatenated as a number. The document IDs are bound as @DocID0,
                    ' @DocID1 and so on, one per collected row, with no cap on batch size.
                    sSQL = sSQL & " Where ShopID = " & shopID _
                        & " AND DocumentID IN (" & idParams.ToString() & ") "
                    Using cmd As New MySqlCommand(sSQL, objCnn, objTrans)
                        For p As Integer = 0 To Docids.Count - 1
                            cmd.Parameters.AddWithValue("@DocID" & p, Docids(p))
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Clearing after each flush keeps IDs from one shop out of the next shop's
                    ' statement, and starts the second pass empty.
                    Docids.Clear()
                End If
                If j = dtDocData.Rows.Count Then
                    Exit For
                Else
                    shopID = dtDocData.Rows(j).Item("ShopID")
                    If k = 0 Then ' With AlreadyExportToHQ is 1 or (AlreadyExportToHQ = 0 And AlreadyExportToBranch = 0) will be Set AlreadyExportToHQ = 1
                        ' In the first pass a row qualifies when it is already flagged for HQ or
                        ' carries neither flag.
                        If (dtDocData.Rows(j).Item("AlreadyExportToHQ") = 1) Or ((dtDocData.Rows(j).Item("AlreadyExportToHQ") = 0 And dtDocData.Rows(j).Item("AlreadyExportToBranch") = 0)) Then
                            Docids.Add(dtDocData.Rows(j).Item("DocumentID"))
                        End If
                    Else
                        ' In the second pass only rows already flagged for the branch qualify.
                        If dtDocData.Rows(j).Item("AlreadyExportToBranch") = 1 Then
                            Docids.Add(dtDocData.Rows(j).Item("DocumentID"))
                        End If
                    End If
                End If
            Next
        Next
        Return ""
    End Function
#End Region

#Region "Update Export Status in VoucherSyncLog"
    ''' <summary>
    ''' Separates incoming sync-log rows by SyncStatus. Rows with status 1 have their LogUDIDs
    ''' staged in a scratch table. Every other row updates its Voucher_SyncLogFront record in place
    ''' and is dropped from a working copy. The staged rows take ShopID, TransactionID and
    ''' ComputerID from the existing local records. Those local records are then deleted and the
    ''' copy is inserted back.
    ''' </summary>
    Public Shared Function UpdateSyncStatusInEVoucherSyncLog(ByVal dbUtil As CDBUtil, _
                                       ByVal objCnn As MySqlConnection, _
                                       ByVal objTrans As MySqlTransaction, _
                                       ByVal dtVoucherSyncLog As DataTable, ByVal fromShopID As Integer) As String
        ' Logging is fixed on by this local, so every branch below writes to the log file.
        Dim writeSQLLog As Boolean = True
        If dtVoucherSyncLog.Rows.Count = 0 Then
            If writeSQLLog = True Then
                WriteDataToLogFile("Update Status For VoucherSyncLog : No SyncLog", "", objCnn.ServerThread, 0)
            End If
            Return ""
        End If
        Dim sSQL As String
        ' Unlike the document scratch table, this name carries only the source shop ID.
        sSQL = "Drop Table If Exists DeleteVoucherSyncLog" & fromShopID & "; "
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        sSQL = "Create Table If Not Exists DeleteVoucherSyncLog" & fromShopID & " (LogUDID varchar(50) NULL); "
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        ' Working on a copy lets rows be removed below without altering the caller's table.
        Dim dtSyncLogCopy As DataTable = dtVoucherSyncLog.Copy
        Dim rows() As DataRow
        Dim sqlInsertData As New Text.StringBuilder
        Dim noOfInsert As Integer = 0
        For i As Integer = 0 To dtSyncLogCopy.Rows.Count - 1
            ' The For bound was fixed at the original row count, but rows are removed during the
            ' loop. Once i reaches the shrunken Count, the loop must stop before Rows(i) goes out
            ' of range.
            If i = dtSyncLogCopy.Rows.Count Then Exit For
            If writeSQLLog = True Then
                sSQL = "Update Status For VoucherSyncLog : LogUDID = " & dtSyncLogCopy.Rows(i).Item("LogUDID") & " : SyncStatus = " & dtSyncLogCopy.Rows(i).Item("SyncStatus")
                WriteDataToLogFile(sSQL, "", objCnn.ServerThread, 0)
            End If
            If dtSyncLogCopy.Rows(i).Item("SyncStatus") = 1 Then
                ' Values are flushed once more than 200 are pending, so a batch holds 201 IDs.
                ' With 450 successful rows, the inserts hold 201, 201 and then 48 at the end.
                If noOfInsert > 200 Then
                    Dim sqlInsert As String = sqlInsertData.ToString
                    If sqlInsert <> "" Then
                        ' Mid drops the trailing ", " that every appended value carries.
                        sSQL = "Insert INTO DeleteVoucherSyncLog" & fromShopID & "(LogUDID) VALUES" & Mid(sqlInsert, 1, Len(sqlInsert) - 2) & ";"
                        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
                        If writeSQLLog = True Then
                            WriteDataToLogFile("Update Status For VoucherSyncLog : Insert DeleteVoucherSyncLog For SyncSuccess", "", objCnn.ServerThread, 0)
                        End If
                    End If
                    sqlInsertData = New Text.StringBuilder
                    noOfInsert = 0
                End If
                ' The ID is inlined into the VALUES list, so it is passed through
                ' ReplaceSuitableStringForSQL and wrapped in quotes.
                sqlInsertData.Append("(" & "'" & ReplaceSuitableStringForSQL(dtSyncLogCopy.Rows(i).Item("LogUDID").ToString()) & "'" & "), ")
                noOfInsert = noOfInsert + 1
            Else
                Dim updateSyncDate As String
                If Not IsDBNull(dtSyncLogCopy.Rows(i).Item("SyncDateTime")) Then
                    updateSyncDate = FormatDateTimeForMySQL(CDate(dtSyncLogCopy.Rows(i).Item("SyncDateTime")))
                Else
                    updateSyncDate = "NULL"
                End If
                ' A NULL SyncNote is replaced with an empty string in the copy before it is bound.
                If IsDBNull(dtSyncLogCopy.Rows(i).Item("SyncNote")) Then dtSyncLogCopy.Rows(i).Item("SyncNote") = ""
                ' Only SyncDateTime is inlined, as a formatted literal or NULL. The other values
                ' are parameters.
                sSQL = "Update Voucher_SyncLogFront Set SyncDateTime = " & updateSyncDate & _
                                        ", NoSync = @NoSync" & _
                                        ", SyncNote = @SyncNote " & _
                        "Where LogUDID = @LogUDID"
                Using cmd As New MySqlCommand(sSQL, objCnn, objTrans)
                    cmd.Parameters.AddWithValue("@NoSync", dtSyncLogCopy.Rows(i).Item("NoSync"))
                    cmd.Parameters.AddWithValue("@SyncNote", dtSyncLogCopy.Rows(i).Item("SyncNote"))
                    cmd.Parameters.AddWithValue("@LogUDID", dtSyncLogCopy.Rows(i).Item("LogUDID").ToString())
                    cmd.ExecuteNonQuery()
                End Using
                If writeSQLLog = True Then
                    sSQL = "Update Status For VoucherSyncLog : UnSuccss SyncLog : LogUDDID = " & dtSyncLogCopy.Rows(i).Item("LogUDID") & ", SyncDataTime = " & updateSyncDate
                    WriteDataToLogFile(sSQL, "", objCnn.ServerThread, 0)
                End If
                ' After the removal, i is stepped back so the next iteration revisits the same
                ' index, which now holds the following row. In the end the copy holds only
                ' status-1 rows.
                dtSyncLogCopy.Rows.RemoveAt(i)
                i = i - 1
            End If
        Next
        ' Writes whatever remains after the last full batch.
        If noOfInsert <> 0 Then
            Dim sqlInsert As String = sqlInsertData.ToString
            If sqlInsert <> "" Then
                sSQL = "Insert INTO DeleteVoucherSyncLog" & fromShopID & "(LogUDID) VALUES" & Mid(sqlInsert, 1, Len(sqlInsert) - 2)
                dbUtil.sqlExecute(sSQL, objCnn, objTrans)
                If writeSQLLog = True Then
                    WriteDataToLogFile("Update Status For VoucherSyncLog : Insert DeleteVoucherSyncLog For SyncSuccess", "", objCnn.ServerThread, 0)
                End If
            End If
            sqlInsertData = New Text.StringBuilder
            noOfInsert = 0
        End If
        ' The copy now holds only status-1 rows. If there are none, the merge and delete steps are
        ' skipped.
        If dtSyncLogCopy.Rows.Count > 0 Then
            Dim dtVoucherSyncLogFront As DataTable
            sSQL = "Select vf.* From Voucher_SyncLogFront vf, DeleteVoucherSyncLog" & fromShopID & " d Where vf.LogUDID = d.LogUDID "
            dtVoucherSyncLogFront = dbUtil.List(sSQL, objCnn, objTrans)
            For i As Integer = 0 To dtSyncLogCopy.Rows.Count - 1
                ' The ID is escaped because it is quoted inside a DataTable filter expression.
                rows = dtVoucherSyncLogFront.Select("LogUDID = '" & _
                                                                ReplaceSuitableStringForSQL(CStr(dtSyncLogCopy.Rows(i).Item("LogUDID"))) & "'")
                ' When no local record exists, the incoming ShopID, TransactionID and ComputerID
                ' are kept.
                If rows.Length > 0 Then
                    dtSyncLogCopy.Rows(i).Item("ShopID") = rows(0).Item("ShopID")
                    dtSyncLogCopy.Rows(i).Item("TransactionID") = rows(0).Item("TransactionID")
                    dtSyncLogCopy.Rows(i).Item("ComputerID") = rows(0).Item("ComputerID")
                End If
            Next
            If writeSQLLog = True Then
                WriteDataToLogFile("Update Status For VoucherSyncLog : Update ShopID/ TransactionID/ ComputerID Back To Original To dtSyncLog Success.", "", objCnn.ServerThread, 0)
            End If
            ' Delete LogIN Before
            sSQL = _
                "Delete From Voucher_SyncLogFront Where LogUDID IN (Select LogUDID From DeleteVoucherSyncLog" & fromShopID & ") "
            ' The old local records are removed before the copy is added back, so the rows written
            ' next do not sit beside the ones they replace.
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
            If writeSQLLog = True Then
                WriteDataToLogFile("Update Status For VoucherSyncLog : Delete Data In SyncLogFront Before Add Block Success", "", objCnn.ServerThread, 0)
            End If
            ' Inserts the status-1 rows, now carrying the local identifiers, into
            ' Voucher_SyncLogFront.
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtSyncLogCopy, "Voucher_SyncLogFront", False, "")
            If writeSQLLog = True Then
                WriteDataToLogFile("Update Status For VoucherSyncLog : Add Block For SyncSuccess", "", objCnn.ServerThread, 0)
            End If
        End If
        ' The scratch table is dropped only on this path. An exception earlier leaves it for the
        ' next run's opening drop.
        sSQL = "Drop Table If Exists DeleteVoucherSyncLog" & fromShopID & "; "
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        Return ""
    End Function

#End Region

#Region "Add Or Update Printers In Database"
    ''' <summary>
    ''' Keeps each printer's local device names and status while taking the rest of the incoming
    ''' printer data. Incoming rows are matched to local rows by PrinterID through a nested scan.
    ''' The matching rows get PrinterDeviceName, PrinterDeviceNameFor98 and PrinterStatus from the
    ''' local table. Printers unknown locally keep their incoming values. The table named by
    ''' UpdateData.TableName is then replaced wholesale.
    ''' </summary>
    Public Shared Function AddOrUpdatePrintersInDatabase(ByVal dbUtil As CDBUtil, _
                                                       ByVal objCnn As MySqlConnection, _
                                                       ByVal objTrans As MySqlTransaction, _
                                                       ByVal UpdateData As DataTable, _
                                                       ByVal isWriteSQLLog As Boolean, _
                                                       ByVal xmlFileName As String) As String
        Try
            Dim sSQL As String = "Select * From Printers Order by PrinterID "
            Dim dtPrinters As DataTable = dbUtil.List(sSQL, objCnn, objTrans)
            Dim i, j As Integer
            For i = 0 To UpdateData.Rows.Count - 1
                For j = 0 To dtPrinters.Rows.Count - 1
                    If dtPrinters.Rows(j).Item("PrinterID") = UpdateData.Rows(i).Item("PrinterID") Then
                        UpdateData.Rows(i).Item("PrinterDeviceName") = dtPrinters.Rows(j).Item("PrinterDeviceName")
                        UpdateData.Rows(i).Item("PrinterDeviceNameFor98") = dtPrinters.Rows(j).Item("PrinterDeviceNameFor98")
                        UpdateData.Rows(i).Item("PrinterStatus") = dtPrinters.Rows(j).Item("PrinterStatus")
                        Exit For
                    End If
                Next
            Next
            DeleteAllDataInDatabaseAndAddDataToDatabase(dbUtil, objCnn, objTrans, UpdateData, UpdateData.TableName, isWriteSQLLog, xmlFileName)
        Catch ex As Exception
            Throw ex
        End Try
        Return ""
    End Function
#End Region

#Region "Export ProgramPropertyValue"
    ''' <summary>
    ''' Overwrites UpdateData in place with local values for properties flagged CanChangeAtBranch.
    ''' For each local value, incoming rows with the same ProgramTypeID, PropertyID and KeyID
    ''' receive the local PropertyValue, PropertyDateValue and PropertyTextValue. Local NULLs become
    ''' the midnight-only Date literal or an empty string, so the incoming table never gets DBNull
    ''' there.
    ''' </summary>
    Public Shared Function SetProgramPropertyValueThatCanChangeAtBranch(ByVal dbUtil As CDBUtil, _
                                               ByVal objCnn As MySqlConnection, _
                                               ByVal objTrans As MySqlTransaction, _
                                               ByRef UpdateData As DataTable) As String
        Try
            Dim sSQL As String
            sSQL = "Select pv.* From ProgramProperty pp, ProgramPropertyValue pv " & _
                    "Where pp.ProgramTypeID = pv.ProgramTypeID AND pp.PropertyID = pv.PropertyID AND pp.CanChangeAtBranch = 1 "
            Dim dtProgramPropertyValue As DataTable = dbUtil.List(sSQL, objCnn, objTrans)
            Dim rows() As DataRow
            Dim i, j As Integer
            For i = 0 To dtProgramPropertyValue.Rows.Count - 1
                ' The three keys are inlined unquoted into the filter, so they must be numeric.
                rows = UpdateData.Select("ProgramTypeID = " & dtProgramPropertyValue.Rows(i).Item("ProgramTypeID") & _
                                " AND " & _
                                "PropertyID = " & dtProgramPropertyValue.Rows(i).Item("PropertyID") & _
                                " AND KeyID = " & dtProgramPropertyValue.Rows(i).Item("KeyID"))
                For j = 0 To rows.Length - 1
                    rows(j).Item("PropertyValue") = dtProgramPropertyValue.Rows(i).Item("PropertyValue")
                    If IsDBNull(dtProgramPropertyValue.Rows(i).Item("PropertyDateValue")) Then
                        rows(j).Item("PropertyDateValue") = #12:00:00 AM#
                    Else
                        rows(j).Item("PropertyDateValue") = dtProgramPropertyValue.Rows(i).Item("PropertyDateValue")
                    End If
                    If IsDBNull(dtProgramPropertyValue.Rows(i).Item("PropertyTextValue")) Then
                        rows(j).Item("PropertyTextValue") = ""
                    Else
                        rows(j).Item("PropertyTextValue") = dtProgramPropertyValue.Rows(i).Item("PropertyTextValue")
                    End If
                Next
            Next
        Catch ex As Exception
            Throw ex
        End Try
        Return ""
    End Function
#End Region


#Region "Update Main Property To Branch"
    ''' <summary>
    ''' Protects branch-owned settings when a Property table arrives. Each listed column present in
    ''' the incoming table gets its value from the first local Property row. The Property table is
    ''' then replaced. Column names are upper-cased first, so the match ignores case. Only the first
    ''' row of each table is used. When the local table is empty, the incoming row is written
    ''' unchanged. The Integer result is never assigned, so it is 0.
    ''' </summary>
    Public Shared Function UpdateMainProperty(ByVal dbUtil As CDBUtil, _
                                           ByVal objCnn As MySqlConnection, _
                                           ByVal objTrans As MySqlTransaction, _
                                           ByVal dtProperty As DataTable, _
                                           ByVal isWriteSQLLog As Boolean, _
                                           ByVal xmlFileName As String) As Integer
        If dtProperty.Rows.Count = 0 Then
            Return 0
        End If
        Dim sSQL As String
        sSQL = "Select * From Property "
        Dim dtBackProperty As DataTable = dbUtil.List(sSQL, objCnn, objTrans)
        If dtBackProperty.Rows.Count > 0 Then
            For i As Integer = 0 To dtProperty.Columns.Count - 1
                Select Case UCase(dtProperty.Columns(i).ColumnName)
                    Case "USESMARTCARDINSYSTEM", _
                         "RECORDINBOOKORDER", _
                         "KITCHENPRINTERINSYSTEM", _
                         "FRONTSYSTEMTYPE", _
                         "HEADORBRANCH", _
                         "REMOTEIMAGEFOLDER", _
                         "RESERVEALLOWSELECTSTAFF", _
                         "RESERVEALLOWSELECTROOM", _
                         "SMTPSERVER", _
                         "WEBMASTEREMAIL", _
                         "SMSFEATURE", _
                         "HOTSPOTFEATURE", _
                         "USELOCKTABLEFUNCTION", _
                         "LOCKFRONTLANGUAGE", _
                         "POCKETPCFEATURE", _
                         "ADDINGFROMBRANCH", _
                         "BRANDID", _
                         "BRANDNAME"

                        dtProperty.Rows(0).Item(dtProperty.Columns(i).ColumnName) = _
                            dtBackProperty.Rows(0).Item(dtProperty.Columns(i).ColumnName)
                End Select
            Next i
        End If
        DeleteAllDataInDatabaseAndAddDataToDatabase(dbUtil, objCnn, objTrans, dtProperty, "Property", _
             isWriteSQLLog, xmlFileName)
    End Function
#End Region

#Region "Update Log ID And Result Code for Export"
    ''' <summary>
    ''' Passes each log row's LogID, GroupType, DataType, FromShopID and ResultCode, with one shared
    ''' updateDateTime, to UpdateResultCodeInTransferLog. CInt throws on a DBNull value. The result
    ''' is never assigned, so it is 0.
    ''' </summary>
    Public Shared Function UpdateImportLogStatus(ByVal dbUtil As CDBUtil, _
                                                 ByVal objCnn As MySqlConnection, _
                                                 ByVal objTrans As MySqlTransaction, _
                                                 ByVal dtLog As DataTable, _
                                                 ByVal updateDateTime As String) As Integer
        For i As Integer = 0 To dtLog.Rows.Count - 1
            ManageTransferLogMySQL.UpdateResultCodeInTransferLog(dbUtil, objCnn, objTrans, _
                    CInt(dtLog.Rows(i).Item("LogID")), CInt(dtLog.Rows(i).Item("GroupType")), CInt(dtLog.Rows(i).Item("DataType")), CInt(dtLog.Rows(i).Item("FromShopID")), updateDateTime, CInt(dtLog.Rows(i).Item("ResultCode")))
        Next
    End Function
#End Region

    ''' <summary>
    ''' Reads the ImportDataToCopyTable setting from the first Property row. It returns 0 when
    ''' Property has no rows, and throws if the value is DBNull.
    ''' </summary>
    Public Shared Function ImportDataToCopyTableType(ByVal dbUtil As CDBUtil, _
                                                        ByVal objCnn As MySqlConnection, _
                                            ByVal objTrans As MySqlTransaction) As Integer
        Dim sSQL As String = "Select ImportDataToCopyTable From Property "
        Dim dtProperty As DataTable = dbUtil.List(sSQL, objCnn, objTrans)
        If dtProperty.Rows.Count = 0 Then
            Return 0
        End If
        Return CInt(dtProperty.Rows(0).Item("ImportDataToCopyTable"))
    End Function

#Region "Import SaleTransaction Detail Table Files"
    ''' <summary>
    ''' Makes sure a copy table named tableName plus productLevelTableCode exists, with the base
    ''' table's structure through CREATE TABLE ... LIKE. dtAllTable is the list of known tables. The
    ''' IF NOT EXISTS clause also covers a table created after that list was read.
    ''' </summary>
    Public Shared Function CheckAndCreateCopyOfSaleTransactionTable(ByVal dbUtil As CDBUtil, _
                                                    ByVal objCnn As MySqlConnection, _
                                                    ByVal objTrans As MySqlTransaction, ByVal tableName As String, _
                                                     ByVal productLevelTableCode As String, ByVal dtAllTable As DataTable) As Integer
        ' Check if Table Exist else Create New
        If Not ExportDataMySQL.IsTableExist(dtAllTable, tableName & _
                productLevelTableCode) Then
            Dim sSQL As String = "Create Table If NOT Exists " & tableName & productLevelTableCode & " Like " & _
                                    tableName
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        End If
    End Function
#End Region

End Class
