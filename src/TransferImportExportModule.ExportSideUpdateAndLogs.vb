' Applies the outcome of an import back onto the database it was exported from. It marks exported
' rows, stamps transfer and sync logs, records batch details, writes per-shop success logs into
' the send folder and records user transfer logs. The update functions share one pattern. Each
' opens a serializable transaction on the caller's connection and walks the data set's tables by
' name, handing each known table to an ImportDataMySQL or ManageTransferLogMySQL routine. It
' commits when all tables are done. On an exception it logs the error, rolls back, disposes the
' data set and returns False with the error text set. The module-level manageDBUtil,
' POSManageDataType and strManageDataDirectory are shared by all of them.
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports System.IO


Partial Module TransferImportExportModule

    ''' <summary>
    ''' Writes the import time, result code and error text into the first TransferSyncDataLog row,
    ''' when that table exists. It then hands the whole data set to
    ''' UpdateDataInAutoExportToDataSetAtExportSide and returns that function's result unchanged.
    ''' </summary>
    Friend Function UpdateDataInTransferSyncDataSetAtExportSide(ByVal transConn As MySqlConnection, ByVal dsUpdate As DataSet, _
                                           ByVal isExportToHQ As Boolean, ByVal importFor As ProgramFor, _
                                           ByVal importDateTime As Date, ByVal isImportSuccess As Boolean, _
                                           ByVal importErrorText As String, ByRef errorText As String) As Boolean

        ' Only row 0 is touched, so the table must hold at least one row. Otherwise Rows(0) throws
        ' here, outside any handler.
        If dsUpdate.Tables.Contains("TransferSyncDataLog") = True Then
            dsUpdate.Tables("TransferSyncDataLog").Rows(0).Item("ImportDateTime") = importDateTime
            If isImportSuccess = True Then
                dsUpdate.Tables("TransferSyncDataLog").Rows(0).Item("LogResult") = LOG_RESULTCODE_IMPORTSUCCESS
            Else
                dsUpdate.Tables("TransferSyncDataLog").Rows(0).Item("LogResult") = LOG_RESULTCODE_IMPORTERROR
            End If
            dsUpdate.Tables("TransferSyncDataLog").Rows(0).Item("LogError") = importErrorText
        End If
        Return UpdateDataInAutoExportToDataSetAtExportSide(transConn, dsUpdate, 0, isExportToHQ, importFor, errorText)

    End Function

    ''' <summary>
    ''' Returns True only after the transaction commits. It returns False without touching the
    ''' database when the direction does not fit this side, when the mode is not one of the three
    ''' same-format modes, or when any table update fails.
    ''' </summary>
    Friend Function UpdateDataInAutoExportToDataSetAtExportSide(ByVal transConn As MySqlConnection, ByVal dsUpdate As DataSet, _
                ByVal exportDataType As Integer, _
                ByVal isExportToHQ As Boolean, ByVal importFor As ProgramFor, ByRef errorText As String) As Boolean

        Dim i As Integer, errorMessage As String
        Dim k, shopID, exportLogID As Integer
        Dim sqlStr As String
        Dim currentTime As String, tranCurrentTime As String
        Dim taskCaption As String
        Dim tableName As String

        ' At HQ with isExportToHQ True, or at a branch with it False, the data set was not meant
        ' for this side. errorText is left as the caller passed it on these early returns, so a
        ' False here carries no message.
        If importFor = ProgramFor.HeadQuarter And isExportToHQ = True Then
            '----- Not Update Data -----
            Return False
        End If
        If importFor = ProgramFor.Branch And isExportToHQ = False Then
            '----- Not Update Data -----
            Return False
        End If

        ' Only AutoExportToHQ, SyncPickTransactionData and TransferSyncDataBetweenDBMode continue.
        ' Every other mode returns False, again without setting errorText.
        Select Case POSManageDataType
            Case ManageDataTypeMode.AutoExportToHQ, ManageDataTypeMode.SyncPickTransactionData, ManageDataTypeMode.TransferSyncDataBetweenDBMode
                '----- Data In Same Format -----
            Case ManageDataTypeMode.DirectImportDataSetToHQ, ManageDataTypeMode.FromWebService, ManageDataTypeMode.SyncData
                '----- Direct Update Data Type -----
                Return False
            Case Else
                Return False
        End Select

        Dim allTableNameList As DataTable

        ' The table list is read before the transaction begins and is only used by the offline
        ' member update below.
        allTableNameList = ExportDataMySQL.ListAllTableName(manageDBUtil, transConn)

        tableName = ""

        ' Uses the database server's clock rather than the local one, so times stay consistent
        ' with other rows written on that server.
        currentTime = FormatDateTimeForMySQL(ImportDataMySQL.GetServerCurrentDateTime(manageDBUtil, transConn))
        ' tranCurrentTime keeps the server time because currentTime is overwritten once a
        ' TransferSyncDataLog table is seen. The offline member update takes tranCurrentTime;
        ' a TransferLogDetailForExport table after it receives the imported time or the text
        ' "NULL" instead of the server time.
        tranCurrentTime = currentTime
        ' Serializable isolation: every table below is committed or rolled back as one unit.
        Dim tran As MySqlTransaction = transConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' Tables are handled in data set order, and that order matters. currentTime can be
            ' replaced by the TransferSyncDataLog case and shopID is set by the
            ' TransferLogDetailForExport case, and both carry into later tables.
            For i = 0 To dsUpdate.Tables.Count - 1
                tableName = dsUpdate.Tables(i).TableName
                ' UCase makes the name match case-insensitive. Tables with names not listed below
                ' are skipped silently.
                Select Case UCase(tableName)
                    Case "TRANSFERLOGDETAILFOREXPORT"
                        ' Only row 0 is read. The shop and log IDs found there identify the
                        ' transfer log entry that gets the import time.
                        shopID = dsUpdate.Tables(i).Rows(0).Item("FromShopID")
                        Dim ToShopID As Integer
                        ToShopID = dsUpdate.Tables(i).Rows(0).Item("DestinationShopID")
                        exportLogID = dsUpdate.Tables(i).Rows(0).Item("LogID")
                        ' currentTime is the server time unless a TransferSyncDataLog table came
                        ' earlier, in which case it is that table's import time or the text
                        ' "NULL".
                        ImportDataMySQL.UpdateImportTimeInTransferLogForAutoExportToHQ(manageDBUtil, transConn, tran, exportLogID, shopID, currentTime)

                    Case "TRANSFERSYNCDATALOG"
                        ' A DBNull or a Date.MinValue import time both become the literal string
                        ' "NULL". For example, an ImportDateTime of Date.MinValue gives
                        ' currentTime = "NULL", while 2 March at 10:15 is formatted for MySQL.
                        If IsDBNull(dsUpdate.Tables(i).Rows(0).Item("ImportDateTime")) = True Then
                            currentTime = "NULL"
                        ElseIf dsUpdate.Tables(i).Rows(0).Item("ImportDateTime") = Date.MinValue Then
                            currentTime = "NULL"
                        Else
                            currentTime = FormatDateTimeForMySQL(dsUpdate.Tables(i).Rows(0).Item("ImportDateTime"))
                        End If
                        ' Replaced with an empty string so that the CStr call below does not fail
                        ' on DBNull.
                        If IsDBNull(dsUpdate.Tables(i).Rows(0).Item("LogError")) = True Then
                            dsUpdate.Tables(i).Rows(0).Item("LogError") = ""
                        End If

                        ' Passes both the imported time (currentTime, possibly "NULL") and the
                        ' server time kept in tranCurrentTime.
                        ManageTransferLogMySQL.UpdateTransferSyncLogImportTime(manageDBUtil, transConn, tran, CStr(dsUpdate.Tables(i).Rows(0).Item("SyncID")), currentTime, tranCurrentTime, CInt(dsUpdate.Tables(i).Rows(0).Item("LogResult")), CStr(dsUpdate.Tables(i).Rows(0).Item("LogError")))
                        ' On an import error the remaining tables are skipped, but the log update
                        ' above is still committed and the function still returns True.
                        If dsUpdate.Tables(i).Rows(0).Item("LogResult") = LOG_RESULTCODE_IMPORTERROR Then
                            '----- Import Data Error -----
                            Exit For
                        End If

                    Case "ORDERTRANSACTION"
                        ' The same key rows mark OrderTransaction and then DepositTransaction,
                        ' matched on ComputerID and TransactionID.
                        ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "ComputerID", "TransactionID", "AlreadyExportToHQ", tableName)

                        ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "ComputerID", "TransactionID", "AlreadyExportToHQ", "DepositTransaction")

                    ' Both table names write to RewardPointHistory, keyed by HistoryComputerID and
                    ' HistoryID.
                    Case "REWARDPOINTHISTORY", "CRMREWARDPOINTHISTORY"
                        ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "HistoryComputerID", "HistoryID", "AlreadyExportToHQ", "RewardPointHistory")

                    Case "VALUEDESIGN_CARDNODETAIL"
                        ImportDataMySQL.SetAlreadyExportToHQInDatabase(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "CardNo", "ValueDesign_CardNoDetail")

                    ' Both names map to PrepaidCardHistory with the same History-prefixed key
                    ' pair.
                    Case "PREPAIDCARDHISTORY", "CRMPREPAIDCARDHISTORY"
                        ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "HistoryComputerID", "HistoryID", "AlreadyExportToHQ", "PrepaidCardHistory")

                    Case "PREPAIDCARDTOPUPDETAIL"
                        ' Declared with upper bound 3, the array holds four key columns, indexes 0
                        ' to 3, and all four are filled.
                        Dim keyNameArray(3) As String
                        keyNameArray(0) = "CardProductLevelID"
                        keyNameArray(1) = "CardID"
                        keyNameArray(2) = "ComputerID"
                        keyNameArray(3) = "TransactionID"
                        ImportDataMySQL.SetAlreadyExportToHQInDatabaseForMoreThan2KeyTable(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, keyNameArray, "AlreadyExportToHQ", "PrepaidCardTopupDetail")

                    Case "MEMBERPROMOTIONPACKAGE"
                        ImportDataMySQL.SetAlreadyExportToHQInDatabase(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "PackageID", "MemberPromotionPackage")

                    Case "MEMBERPROMOTIONPACKAGEDETAIL"
                        ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "DetailID", "PackageID", "AlreadyExportToHQ", "MemberPromotionPackageDetail")

                    Case "PREPAIDCARDREFUNDDETAIL"
                        ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "RefundComputerID", "RefundID", "AlreadyExportToHQ", "PrepaidCardRefundDetail")

                    Case "REWARDPOINTTRANSACTIONOFFLINEMEMBER"
                        ' Each row is written to the log file before the table is saved, so the
                        ' member code, member ID and reward status can be traced afterwards.
                        errorMessage = "REWARDPOINTTRANSACTIONOFFLINEMEMBER : Update Data : "
                        For k = 0 To dsUpdate.Tables(i).Rows.Count - 1
                            ' The row itself is changed, so the value written to the database
                            ' below is an empty string rather than NULL.
                            If IsDBNull(dsUpdate.Tables(i).Rows(k).Item("MemberCode")) = True Then
                                dsUpdate.Tables(i).Rows(k).Item("MemberCode") = ""
                            End If
                            sqlStr = errorMessage & " : MemberCode = '" & dsUpdate.Tables(i).Rows(k).Item("MemberCode") & "', For MemberID = " & dsUpdate.Tables(i).Rows(k).Item("ForMemberID") & ", CalculateRewardStatus = " & dsUpdate.Tables(i).Rows(k).Item("CalculateRewardStatus")
                            WriteDataToLogFile(sqlStr, "", transConn.ServerThread, 0)
                        Next

                        ' The rows are written into RewardPointTransactionOfflineMember, keyed by
                        ' ComputerID and TransactionID, before the member and reward point update
                        ' that follows.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, tran, dsUpdate.Tables(i), "ComputerID", "TransactionID", "RewardPointTransactionOfflineMember", False, "")

                        ' Takes tranCurrentTime, the server time, because currentTime may already
                        ' hold "NULL" or an imported time by now.
                        OfflineMember_UpdateMemberDataAndUpdateRewardPoint(transConn, tran, 0, dsUpdate.Tables(i), allTableNameList, tranCurrentTime, True)

                    Case "MEMBERS"
                        ImportDataMySQL.SetAlreadyExportToHQInDatabase(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "MemberID", tableName)

                    Case "DOCUMENT"
                        ImportDataMySQL.SetAlreadyExportToHQInDocument(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1)


                    Case "PICKTRANSACTIONDETAIL"
                        ' Only in SyncPickTransactionData mode. The flag column here is
                        ' AlreadySyncData instead of AlreadyExportToHQ.
                        If POSManageDataType = ManageDataTypeMode.SyncPickTransactionData Then
                            ImportDataMySQL.SetAlreadyExportToHQInDatabaseFor2KeyTable(manageDBUtil, transConn, tran, dsUpdate.Tables(i), 1, "ComputerID", "TransactionID", "AlreadySyncData", tableName)
                        End If

                    Case "VOUCHER_SYNCLOG"
                        ' shopID comes from an earlier TransferLogDetailForExport table. If none
                        ' came before, it still holds its initial value of 0.
                        ImportDataMySQL.UpdateSyncStatusInEVoucherSyncLog(manageDBUtil, transConn, tran, dsUpdate.Tables(i), shopID)

                End Select
            Next

            tran.Commit()

        Catch ex As Exception
            ' The caption only names the mode, and isExportToHQ decides whether the failure is
            ' reported as at HQ (False) or at a branch (True).
            If POSManageDataType = ManageDataTypeMode.TransferSyncDataBetweenDBMode Then
                taskCaption = "From TransferSyncDataBetweenDB DataSet"
            Else
                taskCaption = "From AutoExportToBranch DataSet"
            End If
            If isExportToHQ = False Then
                WriteImportErrorToLogFile("Update Data " & taskCaption & " At HQ fail.", "At DataTable = " & tableName & " : " & ex.ToString, 0)
                errorText = "Update Data " & taskCaption & " At HQ fail.At DataTable = " & tableName & " : " & ex.ToString
            Else
                WriteImportErrorToLogFile("Update Data " & taskCaption & " At Branch fail.", "At DataTable = " & tableName & " : " & ex.ToString, 0)
                errorText = "Update Data " & taskCaption & " At Branch fail.At DataTable = " & tableName & " : " & ex.ToString
            End If

            ' A failing rollback is swallowed, so the original error text is what reaches the
            ' caller.
            Try
                tran.Rollback()
            Catch exRoll As Exception
            End Try

            ' The data set is disposed only on failure, so a caller that gets False must not reuse
            ' it.
            Call dsUpdate.Dispose()

            Return False
        End Try

        ' errorText is cleared only after a successful commit.
        errorText = ""

        Return True

    End Function

    ''' <summary>
    ''' Marks the SyncDataLogFront rows as synced inside one serializable transaction and ignores
    ''' every other table. The error message on failure always names AutoExportToHQ and Branch,
    ''' whatever the actual mode.
    ''' </summary>
    Friend Function UpdateDataForSyncDataSetAtExportSide(ByVal transConn As MySqlConnection, ByVal dsUpdate As DataSet, _
                                           ByRef errorText As String) As Boolean

        Dim i As Integer
        Dim currentTime As String
        Dim tableName As String

        tableName = ""

        ' Uses the local clock through Now, unlike the other update functions, which ask the
        ' server for its time.
        currentTime = FormatDateTimeForMySQL(Now)
        Dim tran As MySqlTransaction = transConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            For i = 0 To dsUpdate.Tables.Count - 1
                tableName = dsUpdate.Tables(i).TableName
                Select Case UCase(tableName)

                    Case "SYNCDATALOGFRONT"
                        ImportDataMySQL.SyncData_SetSuccessSyncDataLog(manageDBUtil, transConn, tran, dsUpdate.Tables(i), currentTime)

                End Select
            Next

            tran.Commit()

        Catch ex As Exception
            WriteImportErrorToLogFile("Update Data From AutoExportToHQ DataSet At Branch fail.", "At DataTable = " & tableName & " : " & ex.ToString, 0)
            errorText = "Update Data From AutoExportToHQ DataSet At Branch fail.At DataTable = " & tableName & " : " & ex.ToString

            Try
                tran.Rollback()
            Catch exRoll As Exception
            End Try

            Call dsUpdate.Dispose()

            Return False
        End Try

        errorText = ""

        Return True

    End Function

    ''' <summary>
    ''' Stores batch transfer details in one serializable transaction. Every
    ''' TransferDataLogBatchDetail row gets the server time as its import time before it is written,
    ''' and TransferDataLogBatchFileDetail rows are added as they are.
    ''' </summary>
    Friend Function UpdateTransferBatchDetailDataSet(ByVal transConn As MySqlConnection, ByVal fileName As String, ByVal dsBatch As DataSet, _
                                                 ByVal threadNo As Integer, ByVal isWriteSQLStatementLog As Boolean, ByRef resultText As String) As Boolean
        Dim tableName As String, i As Integer
        Dim currentDateTime As Date, m As Integer

        tableName = ""

        currentDateTime = ImportDataMySQL.GetServerCurrentDateTime(manageDBUtil, transConn)
        Dim tran As MySqlTransaction = transConn.BeginTransaction(IsolationLevel.Serializable)
        Try

            For i = 0 To dsBatch.Tables.Count - 1
                tableName = dsBatch.Tables(i).TableName
                Select Case UCase(tableName)

                    Case "TRANSFERDATALOGBATCHDETAIL"
                        ' Changes the in-memory rows, so the stamped time is what gets written and
                        ' the caller's data set keeps it too.
                        For m = 0 To dsBatch.Tables(i).Rows.Count - 1
                            dsBatch.Tables(i).Rows(m).Item("ImportDateTime") = currentDateTime
                        Next
                        ImportDataMySQL.DeleteAllTransferDataBatchTableAndAddDataToDatabase(manageDBUtil, transConn, tran, dsBatch.Tables(i), isWriteSQLStatementLog, fileName)

                    Case "TRANSFERDATALOGBATCHFILEDETAIL"
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, tran, dsBatch.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                End Select
            Next

            tran.Commit()

        Catch ex As Exception

            WriteImportErrorToLogFile("Update Batch File Data fail.", "At DataTable = " & tableName & " : " & ex.ToString, 0)
            resultText = "Update Batch File Data fail.At DataTable = " & tableName & " : " & ex.ToString

            Try
                tran.Rollback()
            Catch exRoll As Exception
            End Try

            ' As in the other update functions, the batch data set is disposed only when the
            ' update fails.
            Call dsBatch.Dispose()

            Return False
        End Try

        resultText = ""

        Return True

    End Function

    ''' <summary>
    ''' Walks the From/To shop pairs in the export log temp table. For each new pair it builds an
    ''' update data set and writes it as a zipped XML file into the send folder. No transaction is
    ''' used, so files written before a failure stay in place when False is returned.
    ''' </summary>
    Friend Function CreateSuccessExportLogDataToSendFolder(ByVal transConn As MySqlConnection, _
                                                       ByVal threadNo As Integer) As Boolean

        Dim i As Integer, currentDateTime As Date
        Dim dsUpdate As DataSet
        Dim oldFromShopID As Integer, oldToShopID As Integer
        Dim errString As String, fileName As String
        Dim processStep As Integer
        Dim tableArray As DataTable, toRegionID As Integer

        ' One local timestamp is taken for all files in this run, so they share the time used in
        ' their names.
        currentDateTime = Now
        processStep = 1
        tableArray = ManageTransferLogMySQL.GetFromAndToShopFromTransferExportLogTempTable(manageDBUtil, transConn)

        Try
            For i = 0 To tableArray.Rows.Count - 1
                ' Change detection only compares a row with the one before it, so rows must be
                ' ordered by FromShopID and then ToShopID. Resetting oldToShopID to -1 makes the
                ' pair count as new when only the From shop changes. For example, rows (1,5) then
                ' (2,5) produce two files.
                If oldFromShopID <> tableArray.Rows(i).Item("FromShopID") Then
                    oldFromShopID = tableArray.Rows(i).Item("FromShopID")
                    oldToShopID = -1
                End If
                If oldToShopID <> tableArray.Rows(i).Item("ToShopID") Then
                    oldToShopID = tableArray.Rows(i).Item("ToShopID")

                    toRegionID = tableArray.Rows(i).Item("ToRegionID")

                    ' processStep records the last stage reached, and the handler below turns it
                    ' into a message. Step 4 means the failure came after a file was written,
                    ' while a later row was being read.
                    processStep = 2
                    dsUpdate = ManageTransferLogMySQL.ExportUpdateExportLogDataSet(manageDBUtil, transConn, oldFromShopID, oldToShopID)
                    processStep = 3
                    fileName = ExportImportFile_Data.GenerateExportFileName(toRegionID, 0, oldToShopID, oldFromShopID, currentDateTime, 0, True)
                    fileName = strManageDataDirectory & FOLDER_SEND & Path.DirectorySeparatorChar & fileName
                    ' The file name is built from the destination region, the two shops and the
                    ' run time, and the file goes under the send folder.
                    WriteDataToXMLZipFile(dsUpdate, fileName, "", threadNo, oldToShopID)
                    processStep = 4
                End If
            Next

        Catch ex As Exception
            Select Case processStep
                Case 1
                    errString = "Create New TransferLog Failed"
                Case 2
                    errString = "Generate Data for Transfer Failed"
                Case 3
                    errString = "Write DataSet to Send Folder Failed"
                Case 4
                    errString = "Write Transfer File Log"
                Case Else
                    errString = "Other ProcessStep(" & processStep & ")"
            End Select

            WriteImportErrorToLogFile(errString & " At Function CreateSuccessExportLogDataToSendFolder", ex.ToString, threadNo)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Groups successful export log rows into user transfer logs. A new log is inserted for each
    ''' consecutive From/To pair, and every row adds a data-type entry under that pair's log ID,
    ''' always as NewData. For the SynchronizeData command or in retry mode, the From shop is also
    ''' marked as successfully synchronized.
    ''' </summary>
    Friend Function CreateSuccessImportUserTransferLog(ByVal transConn As MySqlConnection, ByVal fromCommand As ProgramCommandData, _
                           ByVal retryMode As Boolean, ByVal threadNo As Integer) As Boolean

        Dim i As Integer, oldFromShopID As Integer, oldToShopID As Integer
        Dim logID As Integer, processDateTime As Date, dateString As String
        Dim tran As MySqlTransaction
        Dim tableArray As DataTable

        processDateTime = ImportDataMySQL.GetServerCurrentDateTime(manageDBUtil, transConn)
        dateString = FormatDateTimeForMySQL(processDateTime)
        tableArray = ManageTransferLogMySQL.ListSuccessfulExportLogFromTransferExportLogTable(manageDBUtil, transConn)

        ' Begins a transaction with the connection's default isolation level, unlike the
        ' serializable transactions used above.
        tran = transConn.BeginTransaction()
        Try
            For i = 0 To tableArray.Rows.Count - 1
                ' A change in either shop ID starts a new log, so rows must arrive grouped by
                ' pair. Following rows of the same pair reuse logID.
                If oldFromShopID <> tableArray.Rows(i).Item("FromShopID") Or oldToShopID <> tableArray.Rows(i).Item("ToShopID") Then
                    oldFromShopID = tableArray.Rows(i).Item("FromShopID")
                    oldToShopID = tableArray.Rows(i).Item("ToShopID")
                    If fromCommand = ProgramCommandData.SynchronizeData Or retryMode = True Then
                        ManageTransferLogMySQL.UpdateSuccessSynchronizeData(manageDBUtil, transConn, tran, oldFromShopID, dateString)
                    End If
                    logID = ManageTransferLogMySQL.InsertUserTransferLog(manageDBUtil, transConn, tran, oldFromShopID, oldToShopID, dateString)
                End If
                ManageTransferLogMySQL.InsertUserTransferLogDataType(manageDBUtil, transConn, tran, logID, oldFromShopID, oldToShopID, tableArray.Rows(i).Item("DataType"), TransferDataNewOrModify.NewData)
            Next
            tran.Commit()

        Catch ex As Exception
            ' Rollback is not wrapped in its own handler here, so an exception from it leaves the
            ' function instead of reaching the False return.
            tran.Rollback()
            WriteImportErrorToLogFile(ex.ToString & " At Function CreateSuccessImportUserTransferLog", ex.ToString, threadNo)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Either control may be Nothing and is then skipped. Refresh repaints at once, so the text and
    ''' bar update while long work runs on the same thread. A value outside the bar's Minimum to
    ''' Maximum range makes the Value assignment throw.
    ''' </summary>
    Friend Sub SetDisplayProgress(ByVal lblDisplay As Label, ByVal pgbDisplay As ProgressBar, ByVal displayText As String, ByVal displayBarValue As Integer)

        If lblDisplay Is Nothing = False Then
            lblDisplay.Text = displayText
            lblDisplay.Refresh()
        End If

        If pgbDisplay Is Nothing = False Then
            pgbDisplay.Value = displayBarValue
            pgbDisplay.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the first table named exactly TransferLogDetailForExport has a row 0
    ''' whose DestinationShopID exists in this database. A data set without that table returns
    ''' False. The name match here is case-sensitive, unlike the UCase matching above.
    ''' </summary>
    Friend Function CheckImportToProperBranch(ByVal conn As MySqlConnection, ByVal dsImport As DataSet) As Boolean

        Dim i As Integer
        Dim success As Boolean = False

        For i = 0 To dsImport.Tables.Count - 1
            If dsImport.Tables(i).TableName = "TransferLogDetailForExport" Then
                success = ImportDataMySQL.IsShopExistInDatabase(manageDBUtil, conn, dsImport.Tables(i).Rows(0).Item("DestinationShopID"))
                Exit For
            End If
        Next

        Return success

    End Function

    ''' <summary>
    ''' Returns the DatabaseName from the first matching table whose row 0 can be read, or an empty
    ''' string if none can.
    ''' </summary>
    Friend Function GetImportDatabaseName(ByVal dsImport As DataSet) As String

        Dim i As Integer
        Dim databaseName As String = ""

        For i = 0 To dsImport.Tables.Count - 1
            Select Case dsImport.Tables(i).TableName
                Case "TransferLogDetailForExport", "TransferDataLogBatchDetail"
                    Try
                        ' Exit For is reached only after a successful read. If
                        ' TransferLogDetailForExport has no rows, or the value cannot be read as a
                        ' string, the result is reset to "" and a later TransferDataLogBatchDetail
                        ' table is tried.
                        databaseName = dsImport.Tables(i).Rows(0).Item("DatabaseName")
                        Exit For
                    Catch ex As Exception
                        databaseName = ""
                    End Try
            End Select
        Next

        Return databaseName

    End Function

    ''' <summary>
    ''' Follows the same pattern as GetImportDatabaseName for the IPAddress column: first readable
    ''' row 0 of either table, otherwise an empty string.
    ''' </summary>
    Friend Function GetImportIPAddress(ByVal dsImport As DataSet) As String

        Dim i As Integer
        Dim ipAddress As String = ""

        For i = 0 To dsImport.Tables.Count - 1
            Select Case dsImport.Tables(i).TableName
                Case "TransferLogDetailForExport", "TransferDataLogBatchDetail"
                    Try
                        ipAddress = dsImport.Tables(i).Rows(0).Item("IPAddress")
                        Exit For
                    Catch ex As Exception
                        ipAddress = ""
                    End Try
            End Select
        Next

        Return ipAddress

    End Function

End Module
