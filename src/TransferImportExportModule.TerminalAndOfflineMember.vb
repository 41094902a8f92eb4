' Applies imported transfer data to the local MySQL database. It applies offline member reward
' results and tells whether an auto-export dataset carries any rows. It writes transfer-log rows,
' then runs and deletes a config patch dump inside one serializable transaction on the caller's
' open connection. Dump file names pass through GetBackupDumpFilePath, which refuses paths that
' resolve outside the backup folder. Two plain classes carry transfer data type groups and data
' types, built through shared factory methods.
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports System.IO
Imports pRoMiSe_ManageData_Class.ManagePasswordModule
Imports pRoMiSeProgramProperty
Imports pRoMiSe_AdditionalManageData_Class.BrowseAdditionalModule
Imports MySqlBackupRestore
Partial Module TransferImportExportModule
     
    ''' <summary>
    ''' Runs inside the caller's transaction. Only rows with CalculateRewardStatus 2 are applied;
    ''' status 99 and any other value are skipped. At the import side, the current total points of
    ''' all applied members are recalculated once, together, after the loop.
    ''' </summary>
    Friend Sub OfflineMember_UpdateMemberDataAndUpdateRewardPoint(ByVal transConn As MySqlConnection, ByVal dbTrans As MySqlTransaction, ByVal threadNo As Integer, _
                                                ByVal dtOfflineMemberData As DataTable, ByVal dtAllTable As DataTable, ByVal importTime As String, ByVal isUpdateDataAtExportSide As Boolean)
        Dim i As Integer
        Dim calculateRewardStatus As Object
        Dim strMemberID As String = ""
        Dim recalculatePointOnce As Boolean
        ' recalculatePointOnce simply mirrors isUpdateDataAtExportSide and is handed to every
        ' per-row update call.
        If isUpdateDataAtExportSide = True Then
            recalculatePointOnce = True
        Else
            recalculatePointOnce = False
        End If
        For i = 0 To dtOfflineMemberData.Rows.Count - 1
            calculateRewardStatus = dtOfflineMemberData.Rows(i).Item("CalculateRewardStatus")
            ' calculateRewardStatus is an Object, so this comparison is resolved at run time
            ' against the column's actual type.
            If calculateRewardStatus = 2 Then
                'Calculate completed
                ImportDataMySQL.OfflineMember_UpdateMemberIDInRewardHistoryAndOrderTransaction(GlobalVariable.manageDBUtil, transConn, dbTrans, dtOfflineMemberData.Rows(i).Item("TransactionID"), _
                    dtOfflineMemberData.Rows(i).Item("ComputerID"), dtOfflineMemberData.Rows(i).Item("ForMemberID"), recalculatePointOnce, dtAllTable)
                ' Builds a comma list with a trailing separator, e.g. members 5 and 7 give "5, 7,
                ' ". A member appearing in several rows is listed once per row.
                strMemberID = strMemberID & dtOfflineMemberData.Rows(i).Item("ForMemberID") & ", "
            ElseIf calculateRewardStatus = 99 Then
                'Not calculate yet
            End If
        Next
        ' At the export side no total recalculation is done here.
        If isUpdateDataAtExportSide = False Then
            If strMemberID <> "" Then
                ' Drops the trailing ", ": "5, 7, " has length 6, so Mid(…, 1, 4) gives "5, 7".
                strMemberID = Mid(strMemberID, 1, Len(strMemberID) - 2)
                ImportDataMySQL.CalculateCurrentTotalRedeemPoint(GlobalVariable.manageDBUtil, transConn, dbTrans, strMemberID, importTime)
            End If
        End If
    End Sub
        ''' <summary>
        ''' True as soon as any table other than the transfer-log detail table holds a row. An empty
        ''' dataset, or one where only that log table has rows, gives False. Matching is
        ''' case-insensitive through UCase.
        ''' </summary>
        Friend Function HasDataInDataSetForAutoExportData(ByVal dsData As DataSet) As Boolean
        Dim hasData As Boolean = False
        For i As Integer = 0 To dsData.Tables.Count - 1
            Select Case UCase(dsData.Tables.Item(i).TableName)
                Case "TRANSFERLOGDETAILFOREXPORT"
                    Continue For
                Case Else
                    If dsData.Tables.Item(i).Rows.Count > 0 Then
                        hasData = True
                        Exit For
                    End If
            End Select

        Next
        Return hasData
    End Function

 
    Friend Function UpdateEachTerminalDataInToDatabase(ByVal transConn As MySqlConnection, ByVal fileName As String, ByVal dsUpdate As DataSet, ByVal toComputerID As Integer, _
                                        ByVal threadNo As Integer, ByRef resultText As String) As Boolean
        ' recalculatePointOnce, canRollbackExportedDataAfterImport, firstTimeUpdateData,
        ' forMemberID and strMemberID are set here but not read later in this function.
        Dim recalculatePointOnce As Boolean = False
        Dim canRollbackExportedDataAfterImport As Boolean = False
        Dim dbTrans As MySqlTransaction
        Dim fromShopID, i, transferLogID As Integer
        Dim currentDateTime As Date
        Dim exportDateTime, dumpConfigFileName, tableName, forMemberID As String, sql As String
        Dim mysqlNowDateTime As String
        Dim strMemberID As String = ""
        Dim firstTimeUpdateData As Boolean = False

        forMemberID = ""
        tableName = ""
        firstTimeUpdateData = False
        ' Server time, not local time, is taken once and used for both time columns of the new log
        ' row. This keeps them consistent with the database clock.
        currentDateTime = ImportDataMySQL.GetServerCurrentDateTime(GlobalVariable.manageDBUtil, transConn)
        mysqlNowDateTime = FormatDateTimeForMySQL(currentDateTime)

        ' Log rows and patch script run inside one Serializable transaction. Any exception below,
        ' including from the patch script, rolls it back and returns False.
        dbTrans = transConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            For i = 0 To dsUpdate.Tables.Count - 1
                tableName = dsUpdate.Tables.Item(i).TableName

                ' Only the TRANSFERDATATOCOMPUTER_LOG table is acted on; other tables in dsUpdate
                ' pass through untouched.
                Select Case UCase(tableName)
                    Case "TRANSFERDATATOCOMPUTER_LOG"
                        ' Only the first row of the log table is read. An empty table throws here,
                        ' which lands in the Catch and rolls back.
                        fromShopID = dsUpdate.Tables.Item(i).Rows(0).Item("FromShopID")
                        exportDateTime = FormatDateTimeForMySQL(dsUpdate.Tables.Item(i).Rows(0).Item("ExportDateTime"))
                        transferLogID = dsUpdate.Tables.Item(i).Rows(0).Item("LogID")
                        dumpConfigFileName = dsUpdate.Tables.Item(i).Rows(0).Item("DumpConfigDataFileName")
                        '---- Delete Data 
                        ManageTransferLogMySQL.DeleteTransferToComputerLog(GlobalVariable.manageDBUtil, transConn, dbTrans, transferLogID, _
                                                        fromShopID, toComputerID)
                        '---- Insert Data history to transfer to BranchLog (MableName : Log_ImportConfigFromHQ_AtBranch)
                        ManageTransferLogMySQL.InsertNewTransferToComputerLog(GlobalVariable.manageDBUtil, transConn, dbTrans, transferLogID, _
                                            fromShopID, toComputerID, fileName, exportDateTime, mysqlNowDateTime, mysqlNowDateTime)

                        '--- Add 15/01/2016 : Patch SQL Config Script after import config
                        sql = GetBackupDumpFilePath(dumpConfigFileName)
                        ' The path is checked by GetBackupDumpFilePath first. A name escaping the
                        ' backup folder throws, so neither the script runs nor the log rows are
                        ' committed.
                        RunningSQLScriptModule.RunPatchSQLScript(sql, threadNo)
                        sql = "Running SQL Script. (" & dumpConfigFileName & ")"
                        ManageDataFileAndFolderModule.WriteDataToLogFile(sql, "", 0, threadNo)
                        '--- Delete Dump file
                        sql = GetBackupDumpFilePath(dumpConfigFileName)
                        ' The dump is removed only after the script ran and was logged. If the
                        ' script throws, the file stays in the backup folder.
                        If File.Exists(sql) Then File.Delete(sql)

                End Select
            Next
            ' Commit happens only after every table was processed, so log rows and patch results
            ' are kept or discarded together.
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            ManageDataFileAndFolderModule.WriteImportErrorToLogFile("Update Each Terminal Data into database fail At Function UpdateEachTerminalDataInToDatabase.", _
                        resultText, threadNo)
            Try
                ' A failing rollback is swallowed so the original error text in resultText is what
                ' the caller sees.
                dbTrans.Rollback()
            Catch exRoll As Exception
            End Try
            ' dsUpdate is disposed only on this failure path; after a False result the caller
            ' should not reuse it.
            dsUpdate.Dispose()
            Return False
        End Try
        ' On success resultText is cleared, so callers can treat an empty text as no error.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' For a branch, the logged-in computer's ID is returned only when the export targets the
    ''' database at that terminal, otherwise 0. HeadQuarter and any other enum value give 0.
    ''' </summary>
    Friend Function GetExportFromComputerIDForDatabaseAtEachTerminal(ByVal transConn As MySqlConnection, ByVal exportFor As ProgramFor, ByVal fromShopID As Integer) As Integer
        Dim fromComputerID As Integer
        Select Case exportFor
            Case ProgramFor.Branch
                If ExportDataMySQL.IsExportDataForDatabaseAtTerminal(GlobalVariable.manageDBUtil, transConn, fromShopID, GlobalVariable.LoginComputerID) = True Then
                    fromComputerID = GlobalVariable.LoginComputerID
                Else
                    fromComputerID = 0
                End If
            Case ProgramFor.HeadQuarter
                fromComputerID = 0
        End Select
        Return fromComputerID
    End Function
 
    ''' <summary>
    ''' Builds the full path of a dump file in the backup folder and throws InvalidDataException if
    ''' the name resolves outside it. For example, "..\x.sql" normalizes to the parent folder and
    ''' fails the prefix check.
    ''' </summary>
    Private Function GetBackupDumpFilePath(ByVal dumpFileName As String) As String
        Dim backupDir As String = GlobalVariable.strManageDataDirectory & FOLDER_BACKUP & Path.DirectorySeparatorChar
        Dim fullBackupDir As String = Path.GetFullPath(backupDir)
        Dim fullFilePath As String = Path.GetFullPath(Path.Combine(fullBackupDir, dumpFileName))
        ' backupDir ends with a separator, so a sibling folder whose name merely starts with the
        ' same text does not pass the prefix test.
        If Not fullFilePath.StartsWith(fullBackupDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Dump config file name is not inside the backup folder. (" & dumpFileName & ")")
        End If
        ' The returned path is the plain concatenation, not the normalized one; both point to the
        ' same file once the check passed.
        Return backupDir & dumpFileName
    End Function

    ''' <summary>
    ''' Removes every row whose MemberID is below zero. The For bound is read once, so after a
    ''' removal i can reach the shrunken row count; the guard at the top of the loop stops there. Decrementing i
    ''' re-checks the row that moved into the removed slot, e.g. rows (-1, 3): remove index 0,
    ''' recheck index 0 (3), then i = 1 = Count and the sub exits.
    ''' </summary>
    Private Sub RemoveMinusMemberIDInDataTable(ByRef dtMemberData As DataTable)
        For i As Integer = 0 To dtMemberData.Rows.Count - 1
            If i = dtMemberData.Rows.Count Then Exit Sub
            If dtMemberData.Rows(i).Item("MemberID") < 0 Then
                dtMemberData.Rows.RemoveAt(i)
                i -= 1
            End If
        Next
    End Sub

End Module

    ''' <summary>
    ''' Holds one transfer data type group: its ID, the target it is for, and its name, all filled
    ''' by NewDataTypeGroup.
    ''' </summary>
    Public Class TransferDataTypeGroup_Data
        Public DataTypeGroupID As Integer
        Public DataTypeGroupFor As Integer
        Public DataTypeGroupName As String
        Public Shared Function NewDataTypeGroup(ByVal dataTypeGroupID As Integer, ByVal dataTypeGroupFor As Integer, ByVal dataTypeGroupName As String) As TransferDataTypeGroup_Data
            Dim dataTypeGroup As New TransferDataTypeGroup_Data
            dataTypeGroup.DataTypeGroupID = dataTypeGroupID
            dataTypeGroup.DataTypeGroupFor = dataTypeGroupFor
            dataTypeGroup.DataTypeGroupName = dataTypeGroupName
            Return dataTypeGroup
        End Function
    End Class
    ''' <summary>
    ''' Holds one transfer data type's ID, code, name and description, and whether applying it needs
    ''' a program restart.
    ''' </summary>
    Public Class TransferDataType_Data
        Public DataTypeID As Integer
        Public DataTypeCode As String
        Public DataTypeName As String
        Public Description As String
        Public IsRestartProgram As Boolean
        Public Shared Function NewDataType(ByVal dataType As Integer, ByVal dataTypeCode As String, ByVal dataTypeName As String, ByVal description As String, ByVal restartProgram As Integer) As TransferDataType_Data
            Dim datatypeData As New TransferDataType_Data
            datatypeData.DataTypeID = dataType
            datatypeData.DataTypeCode = dataTypeCode
            datatypeData.DataTypeName = dataTypeName
            datatypeData.Description = description
            ' Only the value 1 means restart; 0, negative or any other number gives False.
            If restartProgram = 1 Then
                datatypeData.IsRestartProgram = True
            Else
                datatypeData.IsRestartProgram = False
            End If

            Return datatypeData
        End Function
    End Class
