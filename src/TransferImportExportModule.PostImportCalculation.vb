' Runs the checks and bookkeeping that follow a data import. It checks that an import file's
' export direction matches the running program, records a successful import in the centralize
' transfer log, and writes a per-document log of before/after detail counts. The reward point,
' prepaid card and order transaction methods share one deferred pattern. Incoming items first go
' into a staging table, and a single "current access" row (IsCalculate flag plus timestamp)
' decides whether this import also processes the whole staged batch. When it does, the flag is set
' to 1, the batch is processed and deleted, and the flag is reset to 0, all on the caller's
' transaction.
Imports POSMySQL.POSDBSQLFront.POSDBUtil
Imports POSMySQL.POSDBSQLFront.POSBackupRestoreUtil
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeMySQLBackupAndRestore.MySQLBackupAndRestore
Imports MySql.Data.MySqlClient
Imports ZipForge

Partial Module TransferImportExportModule

#Region "Import Validate Type"

    ''' <summary>
    ''' Returns True only when the file's TransferLogDetailForExport table names a direction meant
    ''' for this program type: B2HQ needs HeadQuarter, while HQ2B and T2B need Branch. A mismatch, a
    ''' missing ExportType value or a missing table gives False, and every mismatch is written to
    ''' the import error log for threadNo.
    ''' </summary>
    Friend Function CheckValidImportDataExportForType(ByVal dsImport As DataSet, _
                                                      ByVal importType As ProgramFor, _
                                                      ByVal threadNo As Integer) As Boolean
        Dim tableName As String
        Dim exportType As Object
        Dim i As Integer
        ' Checking import files is for correct programs.

        ' Fixed the table name to TransferLogDetailForExport.
        ' Rows(0).Tables("ExportType") = [HQ2B, B2HQ]

        For i = 0 To dsImport.Tables.Count - 1
            ' The table name is trimmed but compared case-sensitively, so a table named in a
            ' different case is not recognised here and the method ends with False.
            tableName = Trim(dsImport.Tables(i).TableName)
            If tableName = "TransferLogDetailForExport" Then
                Try
                    ' Only the first row is read. An empty table or a missing ExportType column
                    ' throws, and the Catch below turns that into False.
                    exportType = dsImport.Tables(i).Rows(0)("ExportType")
                    If exportType = "B2HQ" Then
                        If importType = ProgramFor.HeadQuarter Then
                            Return True
                        Else
                            WriteImportErrorToLogFile("Invalid Import Mismatch.", _
                                                 "This import file is not for Branch program. Program can not allow to import this file.", _
                                                 threadNo)
                            Return False
                        End If
                    ElseIf exportType = "HQ2B" Then
                        If importType = ProgramFor.Branch Then
                            Return True
                        Else
                            WriteImportErrorToLogFile("Invalid Import Mismatch.", _
                                                 "This import file is not for HQ program. Program can not allow to import this file.", _
                                                 threadNo)
                            Return False
                        End If
                    ElseIf exportType = "T2B" Then
                        If importType = ProgramFor.Branch Then
                            Return True
                        Else
                            WriteImportErrorToLogFile("Invalid Import Mismatch. (Terminal To Branch)", _
                                                 "This import file is not for HQ program. Program can not allow to import this file.", _
                                                 threadNo)
                            Return False
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure while reading the direction is reported as a probable old-format
                    ' file and rejects the import.
                    WriteImportErrorToLogFile("Invalid Import Mismatch.", _
                                                 "Can not find 'ExportType' field in TransferLogDetailForExport. This import file maybe old version.", _
                                                  threadNo)
                    Return False
                End Try
            End If
        Next i
        ' Reached when no TransferLogDetailForExport table exists or its ExportType is none of the
        ' three known codes.
        Return False

    End Function

#End Region

#Region "Setting"

    ''' <summary>
    ''' Marks the originating log entry as imported successfully, keyed by the LogID, DataType and
    ''' FromShopID taken from the first row of TransferLogDetailForExport. The stamp is the
    ''' centralize server's current time with result code LOG_RESULTCODE_IMPORTSUCCESS.
    ''' </summary>
    Friend Function UpdateSuccessImportTransferLogForCentralize(ByVal centralizeConn As MySqlConnection, _
                                                                ByVal dsImport As DataSet) As Boolean
        Dim fromShopID As Integer
        Dim logID As Integer
        Dim importTime As String
        Dim dataType As Integer

        ' The time comes from the centralize server, not the local clock, so all shops' import
        ' times stay comparable.
        importTime = FormatDateTimeForMySQL(ImportDataMySQL.GetServerCurrentDateTime(GlobalVariable.manageDBUtil, centralizeConn))

        For i As Integer = 0 To dsImport.Tables.Count - 1
            ' Unlike CheckValidImportDataExportForType, this name match ignores case.
            Select Case UCase(dsImport.Tables(i).TableName)
                Case "TRANSFERLOGDETAILFOREXPORT"
                    fromShopID = CInt(dsImport.Tables(i).Rows(0)("FromShopID"))
                    dataType = CInt(dsImport.Tables(i).Rows(0)("DataType"))
                    logID = CInt(dsImport.Tables(i).Rows(0)("LogID"))
                    ManageTransferLogMySQL.UpdateImportTimeTransferLogForCentralize(GlobalVariable.manageDBUtil, centralizeConn, _
                                                             logID, dataType, fromShopID, importTime, LOG_RESULTCODE_IMPORTSUCCESS)
                    ' Only the first matching table is used.
                    Exit For
            End Select
        Next i

        ' Returns True even when the dataset has no TransferLogDetailForExport table and nothing
        ' was updated.
        Return True
    End Function

    ''' <summary>
    ''' Writes one ImportTransferUpdateDocumentLog row per document in the before-update Document
    ''' table. Each row records the document keys, its UpdateDate, its DocDetail row count before
    ''' and after the import, the import success flag, and whether the document exists after the
    ''' import. Rows are sent in multi-row INSERT batches on transConn, and resultText is always
    ''' cleared.
    ''' </summary>
    Friend Function SaveImportDocumentDataIntoLog(ByVal transConn As MySqlConnection, _
                                                  ByVal xmlFileName As String, _
                                                  ByVal dsBeforeUpdate As DataSet, _
                                                  ByVal dsAfterUpdate As DataSet, _
                                                  ByVal importSuccess As Boolean, _
                                                  ByRef resultText As String) As Boolean
        Dim isLast As Boolean
        Dim haveBeforeUpdateDocument As Boolean
        Dim haveBeforeUpdateDocDetail As Boolean

        Dim documentTableAfter As DataTable
        Dim docDetailTableAfter As DataTable
        Dim documentTableBefore As DataTable
        Dim docDetailTableBefore As DataTable
        Dim logQueryText As System.Text.StringBuilder
        Dim importTime As String
        Dim countRowOngoing As Integer
        Dim fromShopID As Integer, toShopID As Integer
        Dim importSuccessValue As Integer

        Dim rowCount As Integer
        Dim rowFilterResult() As DataRow
        Dim docDetailExistStatus As Integer
        Dim updateDate As String
        Dim insertText As String
        Dim docDetailRowsCount As Integer
        Dim docDetailAfterRowCount As Integer

        Dim importDate As Date

        ' Create Import Date For Exact Match data.
        importDate = ImportDataMySQL.GetServerCurrentDateTime(GlobalVariable.manageDBUtil, transConn)
        importTime = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(importDate)

        ' The success flag is stored numerically, 1 or 0, in each log row.
        If importSuccess Then
            importSuccessValue = 1
        Else
            importSuccessValue = 0
        End If

        ' Empty tables are created first, so a dataset lacking Document or DocDetail still gives
        ' zero rows and the Select calls below do not hit Nothing.
        documentTableAfter = New DataTable
        docDetailTableAfter = New DataTable
        documentTableBefore = New DataTable
        docDetailTableBefore = New DataTable

        haveBeforeUpdateDocument = False
        haveBeforeUpdateDocDetail = False

        ' Picks the Document and DocDetail tables, in any case, out of the before-update dataset.
        For rowCount = 0 To dsBeforeUpdate.Tables.Count - 1
            Select Case UCase(dsBeforeUpdate.Tables(rowCount).TableName)
                Case "DOCUMENT"
                    haveBeforeUpdateDocument = True
                    documentTableBefore = dsBeforeUpdate.Tables(rowCount)
                Case "DOCDETAIL"
                    haveBeforeUpdateDocDetail = True
                    docDetailTableBefore = dsBeforeUpdate.Tables(rowCount)
            End Select
        Next rowCount

        ' Become (FromShopID & DestinationShopID) as parameter for this sub.

        For rowCount = 0 To dsAfterUpdate.Tables.Count - 1
            ' The after-update dataset also carries TransferLogDetailForExport, which supplies the
            ' source and destination shop IDs written into every log row.
            Select Case UCase(dsAfterUpdate.Tables(rowCount).TableName)
                Case "TRANSFERLOGDETAILFOREXPORT"
                    ' For insert data transfer UPDATE_DocumentID log.
                    fromShopID = CInt(dsAfterUpdate.Tables(rowCount).Rows(0)("FromShopID"))
                    toShopID = CInt(dsAfterUpdate.Tables(rowCount).Rows(0)("DestinationShopID"))
                Case "DOCUMENT"
                    haveBeforeUpdateDocument = True
                    documentTableAfter = dsAfterUpdate.Tables(rowCount)
                Case "DOCDETAIL"
                    haveBeforeUpdateDocDetail = True
                    docDetailTableAfter = dsAfterUpdate.Tables(rowCount)
            End Select
        Next rowCount

        logQueryText = New System.Text.StringBuilder
        countRowOngoing = 0
        ' The loop runs one step past the last row (to Rows.Count) so the final partial batch is
        ' flushed on that extra step before Exit For. With zero rows, the rowCount = 0 branch
        ' wins, nothing is flushed and the loop exits at once.
        For rowCount = 0 To documentTableBefore.Rows.Count
            If rowCount = 0 Then
                isLast = False
            ElseIf rowCount = documentTableBefore.Rows.Count Then
                isLast = True
            ElseIf countRowOngoing > 100 Then
                isLast = True
            Else
                isLast = False
            End If

            If isLast Then
                insertText = logQueryText.ToString
                ' Each value group is appended with a trailing ", ", so the last two characters
                ' are cut off to leave a valid multi-row VALUES list.
                insertText = Mid(insertText, 1, Len(insertText) - 2)
                ImportDataMySQL.InsertDataToImportTransferUpdateDocumentLog(GlobalVariable.manageDBUtil, transConn, _
                                                                            insertText)
                logQueryText = New System.Text.StringBuilder
                countRowOngoing = 0
            End If

            ' The extra step only flushes; there is no row at this index to log.
            If rowCount = documentTableBefore.Rows.Count Then
                Exit For
            End If

            ' Counts this document's DocDetail rows before the import, matched on both DocumentID
            ' and ShopID because document IDs repeat across shops.
            If docDetailTableBefore.Rows.Count > 0 Then
                rowFilterResult = docDetailTableBefore.Select("DocumentID = " & documentTableBefore.Rows(rowCount)("DocumentID") & " AND " & _
                                                              "ShopID = " & documentTableBefore.Rows(rowCount)("ShopID"))
                docDetailRowsCount = rowFilterResult.Length
            Else
                docDetailRowsCount = 0
            End If

            ' Checks whether the same DocumentID/ShopID pair is present in the after-update
            ' Document table.
            rowFilterResult = documentTableAfter.Select("DocumentID = " & documentTableBefore.Rows(rowCount)("DocumentID") & " AND " & _
                                                        "ShopID = " & documentTableBefore.Rows(rowCount)("ShopID"))

            ' When the document is absent after the import, the status is 0 and the after count is
            ' set equal to the before count. When it is present, the status is 1 and the after
            ' count comes from the after-update DocDetail table.
            If rowFilterResult.Length = 0 Then
                docDetailExistStatus = 0
                docDetailAfterRowCount = docDetailRowsCount
            Else
                docDetailExistStatus = 1
                If docDetailTableAfter.Rows.Count > 0 Then
                    rowFilterResult = docDetailTableAfter.Select("DocumentID = " & documentTableBefore.Rows(rowCount)("DocumentID") & " AND " & _
                                                                 "ShopID = " & documentTableBefore.Rows(rowCount)("ShopID"))
                    docDetailAfterRowCount = rowFilterResult.Length
                Else
                    docDetailAfterRowCount = 0
                End If
            End If

            ' UpdateDate is taken from the before-update row and reformatted for MySQL.
            updateDate = FormatDateTimeForMySQL(CDate(documentTableBefore.Rows(rowCount)("UpdateDate")))
            logQueryText.Append(ImportDataMySQL.StringForImportTransferUpdateDocumentLog _
                                (importTime, fromShopID, toShopID, xmlFileName, _
                                 CInt(documentTableBefore.Rows(rowCount)("DocumentID")), CInt(documentTableBefore.Rows(rowCount)("ShopID")), _
                                 CInt(documentTableBefore.Rows(rowCount)("DocumentTypeID")), updateDate, docDetailRowsCount, _
                                 docDetailAfterRowCount, importSuccessValue, docDetailExistStatus) & ", ")

            ' Counts rows buffered since the last flush, which drives the batch-size check at the
            ' top of the loop.
            countRowOngoing += 1
        Next rowCount

        ' The result text is always empty and the function always returns True; insert failures
        ' are not caught here.
        resultText = ""

        Return True
    End Function

#Region "RewardPointSummary"

    ''' <summary>
    ''' Brings member reward point totals up to date after an import, all inside dbTrans. In most
    ''' modes, totals are recalculated or updated straight from dtRewardHistory. In AutoExportToHQ
    ''' mode, when the database asks for it, members are queued in RewardPointCalculateMember and
    ''' the whole queue is recalculated only when the timing, size or point-type rules below allow.
    ''' </summary>
    Friend Sub CalculateOrInsertRewardPointSummaryData(ByVal transConn As MySqlConnection, _
                                                       ByVal dbTrans As MySqlTransaction, _
                                                       ByVal threadNo As Integer, _
                                                       ByVal fromShopID As Integer, _
                                                       ByVal toShopID As Integer, _
                                                       ByVal dtRewardHistory As DataTable, _
                                                       ByVal importTime As String)

        Dim isCalculateRewardPointFromCalculateMember As Boolean
        Dim isCalculateForThisImportTime As Boolean

        Dim calculateTime As Date
        Dim serverDateTime As Date
        Dim timeDifference As TimeSpan

        Dim rewardPointCalculateMemberTable As DataTable
        Dim rewardPointCurrentAccessTable As DataTable

        Dim rowCount As Integer
        Dim minimumRowCount As Integer
        Dim serverDateTimeString As String
        Dim memberIDString As String

        ' Queue size above which a recalculation is triggered regardless of elapsed time, unless
        ' another run holds the flag.
        minimumRowCount = 20

        ' A per-shop setting can skip all reward point work for imports from fromShopID.
        If ImportDataMySQL.IsSkipCalculateRewardPointFromRewardPointHistory(GlobalVariable.manageDBUtil, _
                                                                            transConn, dbTrans, fromShopID) Then
            Exit Sub
        End If

        ' Deferred (queued) calculation is only possible in AutoExportToHQ mode, and even then
        ' only when the database flag asks for it.
        Select Case GlobalVariable.POSManageDataType
            Case ManageDataTypeMode.AutoExportToHQ
                isCalculateRewardPointFromCalculateMember = ImportDataMySQL.IsCalculateRewardPointFromRewardCalculateMember(GlobalVariable.manageDBUtil, transConn, dbTrans)
            Case Else
                isCalculateRewardPointFromCalculateMember = False
        End Select

        If Not isCalculateRewardPointFromCalculateMember Then
            ' With history rows, totals are recalculated from them. With none, the update routine
            ' runs instead, still receiving the empty table and the import time.
            If dtRewardHistory.Rows.Count > 0 Then
                WriteDataToLogFile("Update RewardPointHistory : Calculate Current Total Point", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
                ImportDataMySQL.CalculateCurrentTotalRedeemPoint(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                     dtRewardHistory, fromShopID, importTime)
            Else
                WriteDataToLogFile("Update RewardPointHistory : Update Current Total Point", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
                ImportDataMySQL.UpdateCurrentTotalRedeemPoint(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                              dtRewardHistory, importTime)
            End If
        Else
            WriteDataToLogFile("Update RewardPointHistory : Insert Member Into RewardPointCalculateMember", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
            ' The members touched by this import are queued first, so the queue read below already
            ' includes them.
            ImportDataMySQL.RewardPoint_InsertRewardPointCalculateMember(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                         dtRewardHistory)

            isCalculateForThisImportTime = False
            ' Server time, not local time, is compared with CalculateTime, so all importing
            ' threads measure against the same clock.
            serverDateTime = ImportDataMySQL.GetServerCurrentDateTime(GlobalVariable.manageDBUtil, transConn, dbTrans)
            serverDateTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(serverDateTime)
            rewardPointCalculateMemberTable = ImportDataMySQL.RewardPoint_GetRewardPointCalculateMember(GlobalVariable.manageDBUtil, transConn, dbTrans)
            rewardPointCurrentAccessTable = ImportDataMySQL.RewardPoint_GetRewardPointCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans)

            WriteDataToLogFile("Update RewardPointHistory : Check For Calculate RewardPointSummary", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
            ' With no access row yet, the time rules cannot fire; only the queue-size and
            ' point-type rules below can start a calculation.
            If rewardPointCurrentAccessTable.Rows.Count = 0 Then
                ' If this first time to calculate total point then must be calculate for this import time.
                isCalculateForThisImportTime = False
            Else
                calculateTime = CDate(rewardPointCurrentAccessTable.Rows(0)("CalculateTime"))
                timeDifference = serverDateTime.Subtract(calculateTime)

                ' More than 10 minutes since CalculateTime triggers a run even if IsCalculate is
                ' still 1. With IsCalculate 0, 3 minutes are enough. Example: CalculateTime 12:00,
                ' server 12:05, IsCalculate 0 gives 5 > 3, so calculate; with IsCalculate 1 it
                ' waits until after 12:10.
                If timeDifference.TotalMinutes > 10 Then
                    isCalculateForThisImportTime = True
                ElseIf rewardPointCurrentAccessTable.Rows(0)("IsCalculate") = 0 And _
                    timeDifference.TotalMinutes > 3 Then
                    isCalculateForThisImportTime = True
                Else
                    isCalculateForThisImportTime = False
                End If
            End If


            ' When the time rules say no, more than 20 queued members force a run unless
            ' IsCalculate is 1. A smaller queue runs only if this import contains a PointType 3 or
            ' 4 history row.
            If Not isCalculateForThisImportTime Then
                If rewardPointCalculateMemberTable.Rows.Count > minimumRowCount Then
                    isCalculateForThisImportTime = True
                    If rewardPointCurrentAccessTable.Rows.Count > 0 Then
                        If rewardPointCurrentAccessTable.Rows(0)("IsCalculate") = 1 Then
                            isCalculateForThisImportTime = False
                        End If
                    End If
                Else
                    isCalculateForThisImportTime = False
                    For rowCount = 0 To dtRewardHistory.Rows.Count - 1
                        Select Case dtRewardHistory.Rows(rowCount)("PointType")
                            Case 3, 4
                                isCalculateForThisImportTime = True
                                Exit For
                        End Select
                    Next rowCount
                End If
            End If

            ' An empty queue never runs, which also guarantees the member ID list built below is
            ' not empty before its trailing separator is cut.
            If rewardPointCalculateMemberTable.Rows.Count = 0 Then
                isCalculateForThisImportTime = False
            End If

            If isCalculateForThisImportTime Then
                WriteDataToLogFile("Update RewardPointHistory : Set Current Acces For Calculate Point", _
                                   "", _
                                   transConn.ServerThread, _
                                   threadNo)
                ' The access row is set to IsCalculate 1 with the current server time before the
                ' work starts, so concurrent imports see a run in progress.
                If rewardPointCurrentAccessTable.Rows.Count = 0 Then
                    ImportDataMySQL.RewardPoint_InsertRewardPointCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans, 1, serverDateTimeString)
                Else
                    ImportDataMySQL.RewardPoint_UpdateRewardPointCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans, 1, serverDateTimeString)
                End If

                ' Builds a comma-separated MemberID list from the queue. For example, members 5, 9
                ' and 12 give "5, 9, 12" after the final ", " is removed.
                memberIDString = ""
                For rowCount = 0 To rewardPointCalculateMemberTable.Rows.Count - 1
                    memberIDString = memberIDString & (rewardPointCalculateMemberTable.Rows(rowCount)("MemberID") & ", ")
                Next rowCount
                memberIDString = Mid(memberIDString, 1, Len(memberIDString) - 2)

                ' Queued members are marked with the same ID list that is then recalculated and
                ' deleted, so members queued by other imports after the read above stay in the
                ' queue for a later run.
                ImportDataMySQL.RewardPoint_SetCalculateForRewardPointCalculateMember(GlobalVariable.manageDBUtil, transConn, dbTrans, memberIDString)

                WriteDataToLogFile("Update RewardPointHistory : Calculate Current Total Point", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)

                ImportDataMySQL.CalculateCurrentTotalRedeemPoint(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                     memberIDString, serverDateTimeString)

                WriteDataToLogFile("Update RewardPointHistory : Delete And Update RewardPointCalculateMember", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)

                ' Only the processed members are removed, and then the flag returns to 0, with the
                ' same server time as the new CalculateTime.
                ImportDataMySQL.RewardPoint_DeleteAlreadyCalculateMember(GlobalVariable.manageDBUtil, transConn, dbTrans, memberIDString)
                ImportDataMySQL.RewardPoint_UpdateRewardPointCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans, 0, serverDateTimeString)
            Else
                ' When skipping, an access row is still created if none exists, so later imports
                ' have a CalculateTime to measure elapsed minutes from.
                If rewardPointCurrentAccessTable.Rows.Count = 0 Then
                    ImportDataMySQL.RewardPoint_InsertRewardPointCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans, 0, serverDateTimeString)
                End If

                WriteDataToLogFile("Update RewardPointHistory : Skip Calculate RewardPointSummary", _
                                   "", _
                                   transConn.ServerThread, _
                                   threadNo)
            End If

        End If

    End Sub

#End Region

#Region "PrepaidCardSummary"

    ''' <summary>
    ''' Brings prepaid card balances up to date after an import, inside dbTrans, using the same
    ''' queued pattern as reward points. Cards are either calculated straight from dtPrepaidInfo and
    ''' dtPrepaidHistory, or queued in PrepaidCardCalculateCard and processed as a batch when the
    ''' timing or queue-size rules allow.
    ''' </summary>
    Friend Sub CalculateOrInsertPrepaidCardSummaryData(ByVal transConn As MySqlConnection, _
                                                       ByVal dbTrans As MySqlTransaction, _
                                                       ByVal threadNo As Integer, _
                                                       ByVal fromShopID As Integer, _
                                                       ByVal toShopID As Integer, _
                                                       ByVal dtPrepaidInfo As DataTable, _
                                                       ByVal dtPrepaidHistory As DataTable, _
                                                       ByVal importTime As String)

        Dim isCalculatePrepaidFromCalculateMember As Boolean
        Dim isCalculateForThisImportTime As Boolean

        Dim calculateTime As Date
        Dim serverDateTime As Date
        Dim timeDifference As TimeSpan

        Dim prepaidCalculateCardTable As DataTable
        Dim prepaidCurrentAccessTable As DataTable

        Dim rowCount As Integer
        Dim minimumRowCount As Integer
        Dim serverDateTimeString As String
        Dim cardIDString As String

        ' The queue-size threshold here is 25 cards; unlike reward points, there is no shop-based
        ' skip and no point-type trigger.
        minimumRowCount = 25

        ' The decision to defer uses the same database flag as reward points, so both features
        ' switch to queued mode together.
        Select Case GlobalVariable.POSManageDataType
            Case ManageDataTypeMode.AutoExportToHQ
                isCalculatePrepaidFromCalculateMember = ImportDataMySQL.IsCalculateRewardPointFromRewardCalculateMember(GlobalVariable.manageDBUtil, transConn, dbTrans)
            Case Else
                isCalculatePrepaidFromCalculateMember = False
        End Select

        If Not isCalculatePrepaidFromCalculateMember Then
            WriteDataToLogFile("Update PrepaidCardHistory : Calculate And Update Current Total Amount", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
            ' Direct mode updates balances from this import's card info and history rows, stamped
            ' with importTime.
            ImportDataMySQL.CalculateAndUpdateCurrentTotalPrepaidAmount(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                        dtPrepaidInfo, dtPrepaidHistory, fromShopID, importTime)
        Else
            WriteDataToLogFile("Update PrepaidCardHistory : Insert CardID/ ProductLevel Into PrepaidCardCalculateCard", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
            ' Cards from both the info and history tables are queued before the queue is read
            ' back.
            ImportDataMySQL.Prepaid_InsertPrepaidCardCalculateCard(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                   dtPrepaidInfo, dtPrepaidHistory)

            isCalculateForThisImportTime = False
            serverDateTime = ImportDataMySQL.GetServerCurrentDateTime(GlobalVariable.manageDBUtil, transConn, dbTrans)
            serverDateTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(serverDateTime)
            prepaidCalculateCardTable = ImportDataMySQL.Prepaid_GetPrepaidCardCalculateCard(GlobalVariable.manageDBUtil, transConn, dbTrans)
            prepaidCurrentAccessTable = ImportDataMySQL.Prepaid_GetPrepaidCardCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans)

            WriteDataToLogFile("Update PrepaidCardHistroy : Check For Calculate PrepaidAmount", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
            If prepaidCurrentAccessTable.Rows.Count = 0 Then
                ' If this first time to calculate total point then must be calculate for this import time.
                isCalculateForThisImportTime = False
            Else
                ' The timing rules match reward points: more than 10 minutes since CalculateTime,
                ' or more than 3 minutes when IsCalculate is 0.
                calculateTime = CDate(prepaidCurrentAccessTable.Rows(0)("CalculateTime"))
                timeDifference = serverDateTime.Subtract(calculateTime)

                If timeDifference.TotalMinutes > 10 Then
                    isCalculateForThisImportTime = True
                ElseIf prepaidCurrentAccessTable.Rows(0)("IsCalculate") = 0 And _
                    timeDifference.TotalMinutes > 3 Then
                    isCalculateForThisImportTime = True
                Else
                    isCalculateForThisImportTime = False
                End If
            End If


            If Not isCalculateForThisImportTime Then
                ' Only the queue size can start a run once the time rules say no; with 25 or fewer
                ' queued cards the import skips calculation.
                If prepaidCalculateCardTable.Rows.Count > minimumRowCount Then
                    isCalculateForThisImportTime = True
                    If prepaidCurrentAccessTable.Rows.Count > 0 Then
                        If prepaidCurrentAccessTable.Rows(0)("IsCalculate") = 1 Then
                            isCalculateForThisImportTime = False
                        End If
                    End If
                Else
                    isCalculateForThisImportTime = False
                End If
            End If

            ' An empty queue never runs, which keeps the ID-list trimming below from working on an
            ' empty string.
            If prepaidCalculateCardTable.Rows.Count = 0 Then
                isCalculateForThisImportTime = False
            End If

            If isCalculateForThisImportTime Then
                WriteDataToLogFile("Update PrepaidCardHistory : Set Current Acces For Calculate Amount", _
                                   "", _
                                   transConn.ServerThread, _
                                   threadNo)
                If prepaidCurrentAccessTable.Rows.Count = 0 Then
                    ImportDataMySQL.Prepaid_InsertPrepaidCardCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans, 1, serverDateTimeString)
                Else
                    ImportDataMySQL.Prepaid_UpdatePrepaidCardCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans, 1, serverDateTimeString)
                End If

                cardIDString = ""
                For rowCount = 0 To prepaidCalculateCardTable.Rows.Count - 1
                    ' The queue's ID column, not a card number column, forms the list passed to
                    ' the mark and delete calls.
                    cardIDString = cardIDString & (prepaidCalculateCardTable.Rows(rowCount)("ID") & ", ")
                Next rowCount
                cardIDString = Mid(cardIDString, 1, Len(cardIDString) - 2)

                ImportDataMySQL.Prepaid_SetCalculateForPrepaidCardCalculateCard(GlobalVariable.manageDBUtil, transConn, dbTrans, cardIDString)

                WriteDataToLogFile("Update PrepaidCardHistory : Calculate Current Total Amount", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)

                ' In batch mode, the queued card table is passed as the history input with an
                ' empty info table, and the server time replaces the import time.
                ImportDataMySQL.CalculateAndUpdateCurrentTotalPrepaidAmount(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                            New DataTable, prepaidCalculateCardTable, fromShopID, serverDateTimeString)

                WriteDataToLogFile("Update PrepaidCardHistory : Delete And Update PrepaidCardCalculateCard", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)

                ' The queue entries just processed are removed, and the access row goes back to
                ' IsCalculate 0.
                ImportDataMySQL.Prepaid_DeleteAlreadyCalculateCard(GlobalVariable.manageDBUtil, transConn, dbTrans, cardIDString)
                ImportDataMySQL.Prepaid_UpdatePrepaidCardCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans, 0, serverDateTimeString)
            Else
                If prepaidCurrentAccessTable.Rows.Count = 0 Then
                    ImportDataMySQL.Prepaid_InsertPrepaidCardCurrentAccess(GlobalVariable.manageDBUtil, transConn, dbTrans, 0, serverDateTimeString)
                End If

                WriteDataToLogFile("Update PrepaidCardtHistory : Skip Calculate PrepaidAmount", _
                                   "", _
                                   transConn.ServerThread, _
                                   threadNo)
            End If

        End If
    End Sub

#End Region

#Region "ImportOrderTransactionFromImportCopyTable"

    ''' <summary>
    ''' Moves imported order transactions into the real sale tables through a staging area, inside
    ''' dbTrans. This import's OrderTransaction rows are recorded in TransactionData_ForImport, and
    ''' the staged batch is applied only when enough time has passed or enough transactions have
    ''' piled up. Applying the batch means deleting the matching sale data, importing from the copy
    ''' table, clearing the copy table and staging rows, and resetting the log flag.
    ''' </summary>
    Friend Sub ImportOrderTransactionFromImportCopyTable(ByVal transConn As MySqlConnection, _
                                                         ByVal dbTrans As MySqlTransaction, _
                                                         ByVal threadNo As Integer, _
                                                         ByVal dsUpdate As DataSet, _
                                                         ByVal tableImportCopyName As String, _
                                                         ByVal dtAllTable As DataTable, _
                                                         ByVal isWriteSQLStatementLog As Boolean, _
                                                         ByVal fileName As String)
        ' Without a copy table name there is nothing to stage or import, so the whole step is
        ' skipped.
        If tableImportCopyName = "" Then
            Exit Sub
        End If

        Dim isCalculateForThisImportTime As Boolean
        Dim lastImportTransactionTime As Date ' last time did calculate for import data.
        Dim serverDateTime As Date
        Dim timeDifference As TimeSpan ' used last import transaction/order time for check need to calculate.
        Dim serverDateTimeString As String

        Dim transactionDataLogTable As DataTable
        Dim totalTransactionIDInTable As Integer
        Dim minimumTransaction As Integer

        Dim exportDataSet As DataSet
        Dim exportTableName As String()
        Dim additionalErrorText As String

        ' More than 3000 staged transactions force an import run even within the 30-minute window.
        minimumTransaction = 3000

        isCalculateForThisImportTime = False
        serverDateTime = ImportDataMySQL.GetServerCurrentDateTime(GlobalVariable.manageDBUtil, transConn, dbTrans)
        serverDateTimeString = FormatDateTimeForMySQL(serverDateTime)

        ' Step 1 Save order transaction data into transaction data for import.
        If dsUpdate.Tables.Contains("OrderTransaction") Then
            WriteDataToLogFile("Import Order Transaction From Copy Table : Insert Transaction into TransactionData_ForImport", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
            ' Step 1: the incoming OrderTransaction rows are staged with the current server time.
            ' Files without that table skip staging but still go through the batch check.
            ImportDataMySQL.ImportCopyTransaction_InsertTransactionDataForImport(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                                 dsUpdate.Tables("OrderTransaction"), serverDateTimeString)
        End If

        ' Step 4 calculate for insert transaction from table TransactionData_ForImport into OrderTransaction/ Sale tables
        WriteDataToLogFile("Import Order Transaction From Copy Table : Get Last Import Transaction Time", _
                           "", _
                           transConn.ServerThread, _
                           threadNo)
        ' The log row holds LastImportTime and IsCalculate for the staged batch; the count is
        ' taken with the same server time used for staging.
        transactionDataLogTable = ImportDataMySQL.ImportCopyTransaction_GetTransactionDataLog(GlobalVariable.manageDBUtil, transConn, dbTrans)

        totalTransactionIDInTable = ImportDataMySQL.ImportCopyTransaction_TotalAllTransactionData(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                                                  serverDateTimeString)

        WriteDataToLogFile("Import Order Transaction From Copy Table : Check For Import Transaction Data", _
                           "", _
                           transConn.ServerThread, _
                           threadNo)

        ' With no log row there is no last import time, so only the count rule can start a run.
        If transactionDataLogTable.Rows.Count = 0 Then
            isCalculateForThisImportTime = False
        Else
            lastImportTransactionTime = CDate(transactionDataLogTable.Rows(0)("LastImportTime"))
            timeDifference = serverDateTime.Subtract(lastImportTransactionTime)

            ' The time rule here is 30 minutes and, unlike the reward and prepaid rules, ignores
            ' IsCalculate. Example: last import 09:00 and server 09:31 gives 31 > 30, so import.
            If timeDifference.TotalMinutes > 30 Then
                isCalculateForThisImportTime = True
            Else
                isCalculateForThisImportTime = False
            End If
        End If

        ' Example: 3200 staged transactions within the window start a run unless the log shows
        ' IsCalculate 1.
        If Not isCalculateForThisImportTime Then
            If totalTransactionIDInTable > minimumTransaction Then
                isCalculateForThisImportTime = True
                If transactionDataLogTable.Rows.Count > 0 Then
                    If transactionDataLogTable.Rows(0)("IsCalculate") = 1 Then
                        isCalculateForThisImportTime = False
                    End If
                End If
            End If
        End If

        ' The flag is set to 1 before any deletes or inserts, so other imports checking the log
        ' see the run in progress.
        If isCalculateForThisImportTime Then
            If transactionDataLogTable.Rows.Count = 0 Then
                ImportDataMySQL.ImportCopyTransaction_InsertTransactionDataLog(GlobalVariable.manageDBUtil, transConn, dbTrans, 1, serverDateTimeString)
            Else
                ImportDataMySQL.ImportCopyTransaction_UpdateTransactionDataLog(GlobalVariable.manageDBUtil, transConn, dbTrans, 1, serverDateTimeString)
            End If

            WriteDataToLogFile("Import Order Transaction From Copy Table : Get Transaction/ Order To DataSet And Array", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)

            ' The table-name array starts empty before the export call, which uses the staged
            ' transactions up to serverDateTimeString.
            ReDim exportTableName(-1)
            exportDataSet = ImportDataMySQL.ImportCopyTransaction_ExportTransactionAndCreateExportTableName(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                                                            serverDateTimeString, tableImportCopyName, dtAllTable, exportTableName)

            additionalErrorText = ""

            WriteDataToLogFile("Import Order Transaction From Copy Table : Delete Sale Data In Real Table", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
            ' Existing sale data for the exported transactions is removed from the real tables
            ' first, so the following import does not duplicate rows. Errors accumulate in
            ' additionalErrorText across the delete, import and cleanup calls.
            ImportDataMySQL.DeleteSaleDataInAllTableAndCheckCopyTable(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                      exportDataSet.Tables(0), dsUpdate, "", "OrderTransaction", dtAllTable, additionalErrorText)

            WriteDataToLogFile("Import Order Transaction From Copy Table : Import Transaction/ Order To Real Table", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
            ' input import server datetime.
            ImportDataMySQL.ImportCopyTransaction_ImportTransactionAndOrderFromCopyTable(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                                         serverDateTimeString, exportTableName, tableImportCopyName, additionalErrorText)
            ' if cannot import table not deleted.
            WriteDataToLogFile("Import Order Transaction From Copy Table : Delete Transaction/ Order From Import Copy Table", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)

            ' The copy table is cleared for this file's OrderTransaction rows; the empty string in
            ' the earlier call targets the real tables instead.
            ImportDataMySQL.DeleteSaleDataInAllTableAndCheckCopyTable(GlobalVariable.manageDBUtil, transConn, dbTrans, _
                                                                      dsUpdate.Tables("OrderTransaction"), dsUpdate, tableImportCopyName, "OrderTransaction", dtAllTable, additionalErrorText)

            ' Staged rows covered by this server time are removed, and then the log flag returns
            ' to 0 with the new LastImportTime.
            ImportDataMySQL.ImportCopyTransaction_DeleteAlreadyImportTransactionData(GlobalVariable.manageDBUtil, transConn, dbTrans, serverDateTimeString)

            ImportDataMySQL.ImportCopyTransaction_UpdateTransactionDataLog(GlobalVariable.manageDBUtil, transConn, dbTrans, 0, serverDateTimeString)
        Else
            ' When skipping, a log row with IsCalculate 0 is still created if missing, so the next
            ' import has a LastImportTime for the 30-minute rule.
            If transactionDataLogTable.Rows.Count = 0 Then
                ImportDataMySQL.ImportCopyTransaction_InsertTransactionDataLog(GlobalVariable.manageDBUtil, transConn, dbTrans, 0, serverDateTimeString)
            End If

            WriteDataToLogFile("Import Order Transaction From Copy Table : Skip Import To Real Table", _
                               "", _
                               transConn.ServerThread, _
                               threadNo)
        End If

    End Sub

#End Region

#End Region

End Module
