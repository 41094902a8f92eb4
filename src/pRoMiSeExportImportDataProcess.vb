Imports MySql.Data.MySqlClient
Imports System.IO

''' <summary>
''' Export/import process of one caller or one import thread. The constructor sets the module-wide values
''' of GlobalVariable that the import functions read, and makes the manage-data folders.
''' </summary>
Public Class pRoMiSeExportImportDataProcess

    Private _ExportImportThreadNo As Integer
    ' The import threads take turns for the database work of one file.
    Private Shared ReadOnly importLock As New Object

    Public Sub New(ByVal ipAddress As String, ByVal dbName As String, ByVal loginRegionID As Integer, ByVal loginComputerID As Integer,
                   ByVal manageDataDirectory As String, ByVal currentDirectory As String, ByVal maxNoDayForBackupFile As Integer,
                   ByVal programFor As ProgramFor)
        GlobalVariable.IPAddress = ipAddress
        GlobalVariable.DBName = dbName
        GlobalVariable.LoginRegionID = loginRegionID
        GlobalVariable.LoginComputerID = loginComputerID
        If Not manageDataDirectory.EndsWith(Path.DirectorySeparatorChar) Then
            manageDataDirectory &= Path.DirectorySeparatorChar
        End If
        GlobalVariable.strManageDataDirectory = manageDataDirectory
        GlobalVariable.strCurrentDirectory = currentDirectory
        GlobalVariable.maxNoDayForBackupFile = maxNoDayForBackupFile
        GlobalVariable.programType = programFor
        CreateManageDataFolder(manageDataDirectory)
    End Sub

    ''' <summary>
    ''' The mode that the import and the log writers read from GlobalVariable.POSManageDataType.
    ''' </summary>
    Public Property ManageDataType() As ManageDataTypeMode
        Get
            Return POSManageDataType
        End Get
        Set(ByVal value As ManageDataTypeMode)
            POSManageDataType = value
        End Set
    End Property

    Public Property ExportImportThreadNo() As Integer
        Get
            Return _ExportImportThreadNo
        End Get
        Set(ByVal value As Integer)
            _ExportImportThreadNo = value
        End Set
    End Property

    ''' <summary>
    ''' Imports the zip files of the Send folder that come from the given regions (-1 marks an unused
    ''' slot), oldest export first, into the database; each file then goes to Backup, or to Reject with
    ''' the reason written to the log.
    ''' </summary>
    Public Sub ImportDataFromSendFolderCentralizeMode(ByVal ipAddress As String, ByVal dbName As String, ByVal regionID() As Integer)
        Dim threadNo As Integer = _ExportImportThreadNo
        Dim conn As MySqlConnection
        Try
            conn = manageDBUtil.EstablishConnection(ipAddress, dbName)
        Catch ex As Exception
            WriteInvalidStatusForImportFile(ImportStatus.ConnectionToDBNameFailed, ipAddress, dbName, "", ex.ToString, threadNo)
            Exit Sub
        End Try

        Dim noExcludeDataType() As Integer = {}
        Dim sendFolder As String = strManageDataDirectory & FOLDER_SEND & Path.DirectorySeparatorChar
        Try
            For Each importFile As ExportImportFile_Data In ExportImportFile_Data.RetrieveListOfImportFileInDateTimeOrder(sendFolder, noExcludeDataType, True)
                If Array.IndexOf(regionID, importFile.RegionID) < 0 Then Continue For

                Dim moveStatus As MoveFileStatus = MoveFileStatus.MoveToReject
                Dim dsImport As DataSet = ExtractExportFileIntoDataSet(importFile.FileFullName, importFile.RegionID, threadNo)
                Dim importDatabaseName As String = GetImportDatabaseName(dsImport)
                If dsImport.Tables.Count = 0 Then
                    WriteInvalidStatusForImportFile(ImportStatus.UnZipFileFailed, ipAddress, dbName, importFile.FileName, "", threadNo)
                ElseIf Not CheckValidImportDataExportForType(dsImport, programType, threadNo) Then
                    WriteInvalidStatusForImportFile(ImportStatus.IncorrectImportType, ipAddress, dbName, importFile.FileName, "", threadNo)
                ElseIf importDatabaseName <> "" And importDatabaseName <> dbName Then
                    WriteInvalidStatusForImportFile(ImportStatus.IncorrectDatabaseName, ipAddress, dbName, importFile.FileName, "", threadNo)
                ElseIf Not CheckImportToProperBranch(conn, dsImport) Then
                    WriteInvalidStatusForImportFile(ImportStatus.IncorrectDestinationShop, ipAddress, dbName, importFile.FileName, "", threadNo)
                Else
                    ' A failed update disposes the DataSet, so the log header is copied first.
                    Dim dsLog As New DataSet
                    If dsImport.Tables.Contains("TransferLogDetailForExport") Then
                        dsLog.Tables.Add(dsImport.Tables("TransferLogDetailForExport").Copy())
                    End If
                    Dim isRestartProgram As Boolean
                    Dim resultText As String = ""
                    SyncLock importLock
                        If UpdateDataSetInToDatabase(conn, importFile.FileName, dsImport, programType, LoginStaffID, threadNo,
                                                     WriteSQLLogWhenImportData, isRestartProgram, resultText) Then
                            UpdateSuccessImportTransferLogForCentralize(conn, dsLog)
                            moveStatus = MoveFileStatus.MoveToBackup
                        End If
                    End SyncLock
                End If
                MoveImportFileToDestinationFolder(importFile.FileFullName, importFile.FileName, moveStatus, threadNo, False)
            Next
        Finally
            conn.Close()
        End Try
    End Sub

End Class
