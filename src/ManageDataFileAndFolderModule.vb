' Handles the file side of data exchange. It writes default settings profiles and builds the
' exchange folder tree. It packs DataSets into AES-256, password-protected zip archives and
' unpacks them again, moves processed files between Send, Backup and Reject, prunes old backups
' and appends to daily text logs. On export, WriteDataToXMLZipFile writes the XML and schema into
' a per-shop scratch folder, zips them through AddToZipFile and removes the scratch copies;
' WriteAllExportZipDataToOneZipFile can then wrap several such archives and a batch XML into one
' archive. On import, UnzipDataFile extracts into Backup (or a per-thread or per-shop-pair
' subfolder), the XML is read back into a DataSet and then deleted. The methods share module-level
' paths, file names and the zip password, and a positive threadNo gives each thread its own
' subfolder and log-file suffix.
Imports AMS.Profile
Imports ComponentAce.Compression.Archiver
Imports ComponentAce.Compression.Libs.zlib
Imports ComponentAce.Compression.ZipForge
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports POSMySQLCommand

Module ManageDataFileAndFolderModule

    ''' <summary>
    ''' Seeds a database profile with default connection values under the XML_DATABASENODENAME
    ''' section of the file named by profileXMLFile; no separate save call follows the SetValue
    ''' calls.
    ''' </summary>
    Sub CreateDatabaseSettingXMLFile(ByVal profileXMLFile As String)
        Dim newProfile As New Xml
        newProfile.Name = profileXMLFile

        newProfile.SetValue(XML_DATABASENODENAME, "IPAddress", "localhost")
        newProfile.SetValue(XML_DATABASENODENAME, "DBName", "promise")
        newProfile.SetValue(XML_DATABASENODENAME, "ComputerID", "1")

    End Sub

    ''' <summary>
    ''' Seeds the manage-data section with default region, exchange directory, export mode, backup
    ''' retention, dump path and centralize flag; the two data-type entries start empty.
    ''' </summary>
    Sub CreateManageDataSettingXMLFile(ByVal profileXMLFile As String)
        Dim newProfile As New Xml
        newProfile.Name = profileXMLFile

        newProfile.SetValue(XML_MANAGEDATANODENAME, "RegionID", "1")
        newProfile.SetValue(XML_MANAGEDATANODENAME, "ExchangeDirectory", "C:\pRoMiSeData\")
        newProfile.SetValue(XML_MANAGEDATANODENAME, "ExportDataMode", "2")
        newProfile.SetValue(XML_MANAGEDATANODENAME, "ExportDataType", "")
        newProfile.SetValue(XML_MANAGEDATANODENAME, "TransferToBranchDataType", "")
        newProfile.SetValue(XML_MANAGEDATANODENAME, "MaxFileDayInBackup", 30) 'no day
        newProfile.SetValue(XML_MANAGEDATANODENAME, "MySQLDumpPath", "D:\mysql\bin\mysqldump\")
        newProfile.SetValue(XML_MANAGEDATANODENAME, "CentralizeMode", 0)


    End Sub


    ''' <summary>
    ''' The subfolder names are the FOLDER_ constants that the rest of the code joins to
    ''' strManageDataDirectory. Existing folders are left alone, so this can run repeatedly.
    ''' </summary>
    Friend Sub CreateManageDataFolder(ByVal strPathName As String)
        ' Each folder is created only when missing, so running this on an existing tree changes
        ' nothing.
        If (Not Directory.Exists(strPathName)) Then

            ' Create the folder.
            Directory.CreateDirectory(strPathName)
        End If

        'Create SendFolder
        Dim subFolderPath As String = strPathName + Path.DirectorySeparatorChar + FOLDER_SEND
        If (Not Directory.Exists(subFolderPath)) Then
            Directory.CreateDirectory(subFolderPath)
        End If

        'Create RecvFolder
        subFolderPath = strPathName + Path.DirectorySeparatorChar + FOLDER_RECEIVE
        If (Not Directory.Exists(subFolderPath)) Then
            Directory.CreateDirectory(subFolderPath)
        End If


        'Create BackupFolder
        subFolderPath = strPathName + Path.DirectorySeparatorChar + FOLDER_BACKUP
        If (Not Directory.Exists(subFolderPath)) Then
            Directory.CreateDirectory(subFolderPath)
        End If

        'Create LogFolder
        subFolderPath = strPathName + Path.DirectorySeparatorChar + FOLDER_LOG
        If (Not Directory.Exists(subFolderPath)) Then
            Directory.CreateDirectory(subFolderPath)
        End If

        'Create ErrorFolder
        subFolderPath = strPathName + Path.DirectorySeparatorChar + FOLDER_ERROR
        If (Not Directory.Exists(subFolderPath)) Then
            Directory.CreateDirectory(subFolderPath)
        End If

        'Create RejectFolder
        subFolderPath = strPathName + Path.DirectorySeparatorChar + FOLDER_REJECT
        If (Not Directory.Exists(subFolderPath)) Then
            Directory.CreateDirectory(subFolderPath)
        End If

        'Create ExportFileEachTerminal
        subFolderPath = strPathName + Path.DirectorySeparatorChar + FOLDER_TOEACHTERMINAL
        If (Not Directory.Exists(subFolderPath)) Then
            Directory.CreateDirectory(subFolderPath)
        End If

    End Sub


    ''' <summary>
    ''' Builds a new AES-256 archive named zipFile plus ".zip" holding the export XML, its schema
    ''' and, when given, a SQL file. For example, zipFile "C:\x\Send\abc" produces
    ''' "C:\x\Send\abc.zip". It returns False after logging when any step throws, otherwise True.
    ''' </summary>
    Private Function AddToZipFile(ByVal zipFile As String, ByVal xmlDirectory As String, ByVal xmlFileName As String, ByVal xmlSchemaFileName As String, ByVal sqlFileName As String, ByVal threadNo As Integer) As Boolean

        Dim FileZip As New ZipForge
        Try

            ' This deletes the path without the ".zip" suffix, not the archive that is about to be
            ' created.
            File.Delete(zipFile)

            'The archive file name
            FileZip.FileName = zipFile & ".zip"
            'Set encryption algorithm
            FileZip.EncryptionAlgorithm = EncryptionAlgorithm.AES_256
            FileZip.Password = strZipPWD

            'Specifies, whether the subdirectories should be stored when directory contents are being added
            FileZip.Options.Recurse = False
            FileZip.OpenArchive(FileMode.Create)

            'Sets the base directory for adding to the zip file
            FileZip.BaseDir = xmlDirectory

            'Adding the XML 
            FileZip.AddFiles(xmlFileName)
            ' Both names are bare file names and resolve against BaseDir, so xmlDirectory must be
            ' the folder that holds them.
            FileZip.AddFiles(xmlSchemaFileName)

            'Adding the SQL file to the same Zip file 
            If Not sqlFileName = "" Then
                If File.Exists(sqlFileName) Then
                    ' BaseDir is switched to the SQL file's own folder, including its trailing
                    ' separator, because AddFiles is given only the bare name. When sqlFileName is
                    ' empty or the file is missing, the archive holds just the XML and the schema.
                    FileZip.BaseDir = GetDirectoryOfFile(sqlFileName)
                    FileZip.AddFiles(ExtractFileName(sqlFileName, True))
                End If
            End If

            'Close the archive to write information
            FileZip.CloseArchive()

            Return True

        Catch ex As Exception
            WriteImportErrorToLogFile("Error durring compress file.", ex.ToString, threadNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens an existing archive with the same password and algorithm used when writing and
    ''' extracts every entry into unzipToFolder. It returns True on success; on any exception it
    ''' logs, attempts to close the archive and returns False.
    ''' </summary>
    Private Function UnzipDataFile(ByVal zipFile As String, ByVal unzipToFolder As String, ByVal threadNo As Integer) As Boolean
        Dim FileZip As New ZipForge
        Try

            FileZip.FileName = zipFile

            FileZip.Password = strZipPWD
            FileZip.EncryptionAlgorithm = EncryptionAlgorithm.AES_256
            FileZip.BaseDir = unzipToFolder

            'Open the archive and read the table of contents
            FileZip.OpenArchive(FileMode.Open)

            ' The "*.*" mask selects every entry, so extra files in the archive are extracted
            ' alongside the XML pair.
            FileZip.ExtractFiles("*.*")



            FileZip.CloseArchive()

            Return True


        Catch ex As Exception
            WriteImportErrorToLogFile("Error durring unzip file.", ex.ToString, threadNo)

            ' The close is wrapped separately because it can throw when the archive never opened;
            ' that second error is ignored so the method still returns False.
            Try
                'Close the archive to prevent any possible resource leaks
                FileZip.CloseArchive()
            Catch ex2 As Exception

            End Try

            Return False


        End Try


    End Function

    Friend Sub WriteDataToXMLZipFile(ByVal dsData As DataSet, ByVal zipFileName As String, ByVal sqlFileName As String, ByVal threadNo As Integer, ByVal toShopID As Integer)
        ' The scratch folder is keyed by destination shop, so toShopID 5 gives
        ' strWriteDataDirectory followed by "5" and a separator. Exports for different shops
        ' therefore write into different folders.
        Dim strFolderName As String = strWriteDataDirectory & toShopID & Path.DirectorySeparatorChar

        'Delete all file in write folder
        If (System.IO.Directory.Exists(strFolderName) = True) Then
            ' Leftover XML or schema files from an earlier run are removed so the archive holds
            ' only this DataSet.
            If File.Exists(strFolderName & strExportXMLFileName) Then
                File.Delete(strFolderName & strExportXMLFileName)
            End If
            If File.Exists(strFolderName & strExportXMLSchemaFileName) Then
                File.Delete(strFolderName & strExportXMLSchemaFileName)
            End If
        Else
            System.IO.Directory.CreateDirectory(strFolderName)
        End If

        'Write data into Write folder
        dsData.WriteXml(strFolderName & strExportXMLFileName)
        ' The schema is written next to the data so the import side can load column types with
        ' ReadXmlSchema before ReadXml.
        dsData.WriteXmlSchema(strFolderName & strExportXMLSchemaFileName)

        'Free dataset
        dsData.Dispose()

        'Zip 2 files (.xml and .xsl) that in write folder to destination folder
        AddToZipFile(zipFileName, strFolderName, strExportXMLFileName, strExportXMLSchemaFileName, sqlFileName, threadNo)

        'Delete Write Folder
        Try
            ' Cleanup errors are swallowed so that a file still locked here does not abort the
            ' export.
            File.Delete(strFolderName & strExportXMLFileName)
            File.Delete(strFolderName & strExportXMLSchemaFileName)
        Catch ex As Exception
        End Try

        Try
            ' Directory.Delete without the recursive flag only succeeds on an empty folder; if
            ' anything is left, the exception is swallowed and the folder stays.
            System.IO.Directory.Delete(strFolderName)
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Packs the separate export archives and a batch XML describing them into one archive named
    ''' resultZipFileName plus ".zip". It then moves the separate archives into Backup. Each
    ''' zipFileName entry is a path without ".zip", and the array is changed in place so that the
    ''' caller sees the suffixed names afterwards.
    ''' </summary>
    Friend Sub WriteAllExportZipDataToOneZipFile(ByVal dsBatchDetail As DataSet, ByVal zipFileName() As String, ByVal resultZipFileName As String, ByVal threadNo As Integer, ByVal toShopID As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim backupFilePath As String

        Dim strFolderName As String = strWriteDataDirectory & toShopID & Path.DirectorySeparatorChar
        If (System.IO.Directory.Exists(strFolderName) = False) Then
            System.IO.Directory.CreateDirectory(strFolderName)
        End If

        'Delete BatchXML in write folder
        If File.Exists(strFolderName & strExportBatchXMLFileName) Then
            File.Delete(strFolderName & strExportBatchXMLFileName)
        End If
        If File.Exists(strFolderName & strExportBatchXMLSchemaFileName) Then
            File.Delete(strFolderName & strExportBatchXMLSchemaFileName)
        End If

        'Write BatchXml To Write folder
        dsBatchDetail.WriteXml(strFolderName & strExportBatchXMLFileName)
        dsBatchDetail.WriteXmlSchema(strFolderName & strExportBatchXMLSchemaFileName)

        Dim FileZip As New ZipForge

        'Add BatchXML and all exportFile  
        Try

            ' As in AddToZipFile, the delete targets the name without ".zip".
            File.Delete(resultZipFileName)

            'The archive file name
            FileZip.FileName = resultZipFileName & ".zip"
            'Set encryption algorithm
            FileZip.EncryptionAlgorithm = EncryptionAlgorithm.AES_256
            FileZip.Password = strZipPWD

            'Specifies, whether the subdirectories should be stored when directory contents are being added
            FileZip.Options.Recurse = False
            FileZip.OpenArchive(FileMode.Create)

            'Sets the base directory for adding to the zip file
            FileZip.BaseDir = strFolderName

            'Adding the export file
            For i = 0 To zipFileName.Length - 1
                If Not zipFileName(i) = "" Then
                    ' The suffix is appended to the array element itself, so the move loop below
                    ' works on the full archive paths.
                    zipFileName(i) &= ".zip"
                    If File.Exists(zipFileName(i)) Then
                        ' AddFiles resolves a bare file name against BaseDir, so BaseDir is the
                        ' archive's own folder (e.g. Send) while it is added.
                        FileZip.BaseDir = GetDirectoryOfFile(zipFileName(i))
                        FileZip.AddFiles(ExtractFileName(zipFileName(i), True))
                    End If
                End If
            Next
            
            'Add a batchXml
            FileZip.BaseDir = strFolderName
            FileZip.AddFiles(strExportBatchXMLFileName)
            FileZip.AddFiles(strExportBatchXMLSchemaFileName)

            'Close the archive to write information
            FileZip.CloseArchive()

        Catch ex As Exception
            WriteImportErrorToLogFile("Error durring compress file.", ex.ToString, threadNo)
            ' Without the batch archive the export archives stay in Send.
            Exit Sub
        End Try

        Try
            'Move Export File to backup folder
            For i = 0 To zipFileName.Length - 1
                ' InStrRev gives the position of the last separator. For "C:\d\Send\a.zip" that is
                ' 10, so Mid from 11 yields "a.zip", which is then placed under the Backup folder.
                j = InStrRev(zipFileName(i), Path.DirectorySeparatorChar)
                If j > 0 Then
                    backupFilePath = Mid(zipFileName(i), j + 1)
                Else
                    backupFilePath = zipFileName(i)
                End If

                ' strManageDataDirectory is joined straight to FOLDER_BACKUP with no separator in
                ' between, as everywhere in this module.
                backupFilePath = strManageDataDirectory & FOLDER_BACKUP & Path.DirectorySeparatorChar & backupFilePath
                ' Skips a file that already sits in the Backup folder. Copying it onto itself and
                ' then deleting the source would destroy the only copy. An empty or missing entry
                ' is skipped too, so the remaining archives are still moved.
                If Not (backupFilePath = zipFileName(i)) AndAlso File.Exists(zipFileName(i)) Then
                    ' The copy overwrites any same-named file already in Backup; the source is
                    ' deleted only after the copy succeeds.
                    File.Copy(zipFileName(i), backupFilePath, True)
                    File.Delete(zipFileName(i))
                End If
            Next


            'Delete BatchXML in write folder
            File.Delete(strFolderName & strExportBatchXMLFileName)
            File.Delete(strFolderName & strExportBatchXMLSchemaFileName)
        Catch ex As Exception
        End Try


        'Delete Write Folder
        Try
            System.IO.Directory.Delete(strFolderName)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Unzips one export archive and loads its XML and schema into a new DataSet, deleting the
    ''' extracted pair afterwards. On every failure path it logs and returns the DataSet as it
    ''' stands, which is empty unless reading had already started, so callers must check for empty
    ''' tables.
    ''' </summary>
    Friend Function ExtractExportFileIntoDataSet(ByVal zipFileName As String, ByVal regionID As Integer, ByVal threadNo As Integer) As DataSet
        Dim dsReadData As New DataSet
        Dim readDataFolder As String

        'Get folder to extract data (In backup folder)
        If threadNo > 0 Then
            ' A positive threadNo extracts into a subfolder named by regionID so threads working
            ' on different regions do not overwrite each other's identically named XML files. For
            ' example, region 3 gives Backup\3\, while threadNo 0 extracts straight into Backup.
            readDataFolder = strManageDataDirectory & FOLDER_BACKUP & Path.DirectorySeparatorChar & regionID & Path.DirectorySeparatorChar     'In Backup Folder
            If Not Directory.Exists(readDataFolder) Then
                Directory.CreateDirectory(readDataFolder)
            End If
        Else
            readDataFolder = strManageDataDirectory & FOLDER_BACKUP & Path.DirectorySeparatorChar    'In Backup Folder
        End If


        Try
            'Delete file if exist
            If File.Exists(readDataFolder & strExportXMLFileName) Then
                File.Delete(readDataFolder & strExportXMLFileName)
            End If
            If File.Exists(readDataFolder & strExportXMLSchemaFileName) Then
                File.Delete(readDataFolder & strExportXMLSchemaFileName)
            End If

            If Not (UnzipDataFile(zipFileName, readDataFolder, threadNo)) Then
                WriteImportErrorToLogFile("Extract data from zip file failed", "", threadNo)
                Return dsReadData
            End If
        Catch ex As Exception
            File.Delete(readDataFolder & strExportXMLFileName)
            File.Delete(readDataFolder & strExportXMLSchemaFileName)
            If threadNo > 0 Then
                Directory.Delete(readDataFolder)
            End If
            WriteImportErrorToLogFile("Extract data from zip file failed", ex.ToString, threadNo)
            Return dsReadData
        End Try

        Try
            ' And (not AndAlso) evaluates both checks; the import proceeds only when the archive
            ' held both the data file and the schema file.
            If Not (File.Exists(readDataFolder & strExportXMLFileName) And File.Exists(readDataFolder & strExportXMLSchemaFileName)) Then
                WriteImportErrorToLogFile("Invalid data file. Program can not import this file because files in zip are not proper file.", "", threadNo)
                File.Delete(readDataFolder & strExportXMLFileName)
                File.Delete(readDataFolder & strExportXMLSchemaFileName)
                If threadNo > 0 Then
                    Directory.Delete(readDataFolder)
                End If
                Return dsReadData
            End If
        Catch ex As Exception
            WriteImportErrorToLogFile("Delete File Failed.", ex.ToString, threadNo)
            Return dsReadData
        End Try

        Try
            ' The schema is loaded first so ReadXml fills typed columns instead of inferring
            ' string columns.
            dsReadData.ReadXmlSchema(readDataFolder & strExportXMLSchemaFileName)
            dsReadData.ReadXml(readDataFolder & strExportXMLFileName)

            'Delete XML file and XML schema file
            File.Delete(readDataFolder & strExportXMLFileName)
            File.Delete(readDataFolder & strExportXMLSchemaFileName)
            ' The per-thread folder is removed without the recursive flag. If the archive held
            ' extra files this throws and is logged, but the DataSet already loaded is still
            ' returned.
            If threadNo > 0 Then
                Directory.Delete(readDataFolder)
            End If

        Catch ex As Exception
            WriteImportErrorToLogFile("Read Data From XML File In Zip File Failed.", ex.ToString, threadNo)
            Return dsReadData
        End Try

        Return dsReadData

    End Function

    ''' <summary>
    ''' Loads a batch XML file into a DataSet. An empty schema name skips ReadXmlSchema, so ReadXml
    ''' then infers the table structure from the data. Read errors are logged and whatever was
    ''' loaded is returned.
    ''' </summary>
    Friend Function ExtractExportBatchXMLFileIntoDataSet(ByVal batchXMLFileName As String, ByVal batchXMLSchemaFileName As String, ByVal threadNo As Integer) As DataSet
        Dim dsReadData As New DataSet

        Try
            If Not batchXMLSchemaFileName = "" Then
                dsReadData.ReadXmlSchema(batchXMLSchemaFileName)
            End If
            dsReadData.ReadXml(batchXMLFileName)

        Catch ex As Exception
            WriteImportErrorToLogFile("Read Data From Batch XML File Failed.", ex.ToString, threadNo)
            Return dsReadData
        End Try

        Return dsReadData

    End Function

    ''' <summary>
    ''' Builds the Backup subfolder used for one batch: fromShopID 2, toShopID 7 and threadNo 3 give
    ''' "Backup\2_7_3\", and threadNo 0 gives "Backup\2_7\". The result always ends with a
    ''' separator.
    ''' </summary>
    Private Function CreateFolderNameForFileInBatch(ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal threadNo As Integer) As String
        Dim strFolderName As String
        If threadNo > 0 Then
            strFolderName = fromShopID & "_" & toShopID & "_" & threadNo
        Else
            strFolderName = fromShopID & "_" & toShopID
        End If

        Return strManageDataDirectory & FOLDER_BACKUP & Path.DirectorySeparatorChar & strFolderName & Path.DirectorySeparatorChar      'In Backup Folder

    End Function

    ''' <summary>
    ''' Extracts one batch archive into that shop-pair folder and returns the extracted files as a
    ''' list from ExportImportFile_Data.RetrieveListOfImportFileInDateTimeOrder, with no table IDs
    ''' excluded. Any failure is logged and yields an empty list. The folder and its files stay on
    ''' disk for the caller to process.
    ''' </summary>
    Friend Function UnzipOneZipFileToExportDataFile(ByVal oneZipFileNameFullPath As String, ByVal oneZipFileName As String, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal threadNo As Integer) As List(Of ExportImportFile_Data)
        Dim dsReadData As New DataSet
        Dim readDataFolder As String

        Dim returnExportImportFile_DataList As New List(Of ExportImportFile_Data)

        'Get folder to extract data (In backup folder)
        readDataFolder = CreateFolderNameForFileInBatch(fromShopID, toShopID, threadNo)

        If Not Directory.Exists(readDataFolder) Then
            Directory.CreateDirectory(readDataFolder)
        End If

        Try
            If Not (UnzipDataFile(oneZipFileNameFullPath, readDataFolder, threadNo)) Then
                WriteImportErrorToLogFile("Extract data from zip file failed", "", threadNo)
                Return returnExportImportFile_DataList
            End If

            'Sort file record on each table in date order
            Dim ExcludeTableIDArray() As Integer = {}
            returnExportImportFile_DataList = ExportImportFile_Data.RetrieveListOfImportFileInDateTimeOrder(readDataFolder, ExcludeTableIDArray, True)

        Catch ex As Exception
            WriteImportErrorToLogFile("Extract data from zip file (" & oneZipFileName & ") failed ", ex.ToString, threadNo)
            Return New List(Of ExportImportFile_Data)

        End Try

        Return returnExportImportFile_DataList

    End Function

    ''' <summary>
    ''' Removes the shop-pair batch folder only once it holds no files, which
    ''' MoveImportFileToDestinationFolder achieves by deleting each batch file. A folder that still
    ''' holds files is kept for a later pass.
    ''' </summary>
    Friend Sub DeleteFileInBatchFolder(ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal threadNo As Integer)
        'Delete Write Folder
        Dim readDataFolder As String = CreateFolderNameForFileInBatch(fromShopID, toShopID, threadNo)

        If (System.IO.Directory.Exists(readDataFolder) = True) Then
            ' GetFiles counts only files directly inside the folder, not subfolders.
            If System.IO.Directory.GetFiles(readDataFolder).Length = 0 Then  'not have any file in folder
                System.IO.Directory.Delete(readDataFolder)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores an auto-import DataSet as a zip archive in Reject or in Backup, named xmlFileName
    ''' plus ".zip". Because fromShopID is passed as the toShopID argument, the scratch folder is
    ''' named after the source shop. The result is always True, whether or not zipping succeeded.
    ''' </summary>
    Friend Function WriteDataSetToXMLFromAutoImportData(ByVal fromShopID As Integer, ByVal dsData As DataSet, ByVal xmlFileName As String, ByVal isRejectFolder As Boolean) As Boolean

        WriteDataToLogFile("Write Data To Zip File : " & xmlFileName & ".", " ", 0, 0)
        Dim zipFileFullName As String

        If isRejectFolder Then
            zipFileFullName = strManageDataDirectory & FOLDER_REJECT & Path.DirectorySeparatorChar & xmlFileName
        Else
            zipFileFullName = strManageDataDirectory & FOLDER_BACKUP & Path.DirectorySeparatorChar & xmlFileName
        End If


        WriteDataToXMLZipFile(dsData, zipFileFullName, "", 0, fromShopID)

        Return True

    End Function


    ''' <summary>
    ''' Derives an archive name from the control table found in dsData and reports the shops through
    ''' the ByRef parameters. fromShopID is reset to -1, and it stays -1 when no matching table
    ''' applies, which makes the result an empty string. Tables are scanned in order, and the mode
    ''' decides which control table counts.
    ''' </summary>
    Friend Function CreateXMLFileNameFromAutoImportData(ByVal dsData As DataSet, ByRef fromShopID As Integer, ByRef toShopID As Integer, ByVal managedataType As ManageDataTypeMode) As String

        Dim dataType As Integer
        Dim exportDateTime As DateTime

        fromShopID = -1

        Dim tableName As String
        For i = 0 To dsData.Tables.Count - 1
            tableName = dsData.Tables(i).TableName

            ' UCase makes the table-name match case-insensitive.
            Select Case UCase(tableName)
                Case "TRANSFERLOGDETAILFOREXPORT"
                    Select Case managedataType
                        Case ManageDataTypeMode.SyncData, ManageDataTypeMode.TransferSyncDataBetweenDBMode
                            Continue For
                        Case Else
                            ' Only the first row is read; this branch assumes the table has at
                            ' least one row and ends the scan with Exit For.
                            fromShopID = dsData.Tables(i).Rows(0)("FromShopID")
                            toShopID = dsData.Tables(i).Rows(0)("DestinationShopID")
                            dataType = dsData.Tables(i).Rows(0)("DataType")
                            If Not (IsDBNull(dsData.Tables(i).Rows(0)("ExportDateTime"))) Then
                                exportDateTime = dsData.Tables(i).Rows(0)("ExportDateTime")
                            Else
                                exportDateTime = Now
                            End If
                            Exit For
                    End Select

                Case "SYNCDATALOGFRONT"
                    Select Case managedataType
                        Case ManageDataTypeMode.SyncData
                            If dsData.Tables(i).Rows.Count = 0 Then
                                Return ""
                            End If

                            ' In SyncData mode the source comes from ProductLevelID, the
                            ' destination is fixed at 1 and the data type is fixed at -96. The
                            ' scan continues, so a later matching table can overwrite these
                            ' values.
                            fromShopID = dsData.Tables(i).Rows(0)("ProductLevelID")
                            toShopID = 1
                            dataType = -96
                            If Not (IsDBNull(dsData.Tables(i).Rows(0)("InsertDate"))) Then
                                exportDateTime = dsData.Tables(i).Rows(0)("InsertDate")
                            Else
                                exportDateTime = Now
                            End If

                        Case Else
                            Continue For
                    End Select

                Case "TRANSFERSYNCDATALOG"
                    Select Case managedataType
                        Case ManageDataTypeMode.SyncData
                            If dsData.Tables(i).Rows.Count = 0 Then
                                Return ""
                            End If

                            fromShopID = dsData.Tables(i).Rows(0)("FromShopID")
                            toShopID = dsData.Tables(i).Rows(0)("DestinationShopID")
                            ' This branch returns the SyncID value itself as the name, bypassing
                            ' GenerateExportFileName; dataType and exportDateTime are not used.
                            Return dsData.Tables(i).Rows(0)("SyncID")

                        Case Else
                            Continue For
                    End Select


            End Select

        Next
        If fromShopID = -1 Then
            Return ""
        End If

        ' The name is built from the data type, both shop IDs and the export time, with Now
        ' standing in when the time column is DBNull.
        Return ExportImportFile_Data.GenerateExportFileName(0, dataType, fromShopID, toShopID, exportDateTime, 0, True)

    End Function

    ''' <summary>
    ''' Writes one "Start" line to the transfer log describing the first row of
    ''' TransferLogDetailForExport. It does nothing when that table is missing or has no rows.
    ''' </summary>
    Friend Sub WriteLogDetailWhenStartAutoImportData(ByVal transConn As MySqlConnection, ByVal dsData As DataSet)
        If Not dsData.Tables.Contains("TransferLogDetailForExport") Then
            Exit Sub
        End If

        Dim dt As DataTable
        dt = dsData.Tables("TransferLogDetailForExport")

        If dt.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim exportDateTime As DateTime

        If Not (IsDBNull(dt.Rows(0)("ExportDateTime"))) Then
            exportDateTime = dt.Rows(0)("ExportDateTime")
        Else
            exportDateTime = Now
        End If

        Dim strLog As String

        ' Format is given no culture, so the month name follows the current culture.
        strLog = "Auto ImportData : Start : LogID = " & dt.Rows(0)("LogID") & ", FromShopID = " & dt.Rows(0)("FromShopID") & ", ToShopID = " & dt.Rows(0)("DestinationShopID") &
            ", DataType = " & dt.Rows(0)("DataType") & ", ExportDateTime = " & Format(exportDateTime, "dd MMMM yyyy HH:mm:ss")

        WriteDataToLogFile(strLog, "", 0, 0)

    End Sub

    ''' <summary>
    ''' ExportImportErrorLog and RunSQLErrorLog below share one writer and differ only in the
    ''' log-file base name.
    ''' </summary>
    Friend Function WriteImportErrorToLogFile(ByVal errorFrom As String, ByVal errorString As String, ByVal threadNo As Integer) As Boolean
        Return WriteErrorLogFile(errorFrom, errorString, "ExportImportErrorLog", threadNo)
    End Function

    Friend Function WriteSQLErrorToLogFile(ByVal errorFrom As String, ByVal errorString As String, ByVal threadNo As Integer) As Boolean
        Return WriteErrorLogFile(errorFrom, errorString, "RunSQLErrorLog", threadNo)
    End Function

    ''' <summary>
    ''' Appends a timestamped error block to Error\&lt;logFileName&gt;_&lt;yyyyMMdd&gt;.txt, or to
    ''' &lt;logFileName&gt;_&lt;yyyyMMdd&gt;_&lt;threadNo&gt;.txt for a positive threadNo, so each
    ''' thread has its own daily file. It returns False instead of throwing when the file cannot be
    ''' written.
    ''' </summary>
    Private Function WriteErrorLogFile(ByVal errorFrom As String, ByVal errorString As String, ByVal logFileName As String, ByVal threadNo As Integer) As Boolean

        ' In TransferSyncDataBetweenDBMode no error file is written, and success is still
        ' reported.
        If POSManageDataType = ManageDataTypeMode.TransferSyncDataBetweenDBMode Then
            Return True
        End If
        ' Invariant culture keeps the date part in Gregorian digits whatever the machine locale.
        Dim logFilePath As String = strManageDataDirectory & FOLDER_ERROR & Path.DirectorySeparatorChar & logFileName & "_" & Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        If threadNo > 0 Then
            logFilePath &= "_" & threadNo
        End If
        logFilePath &= ".txt"
        Try
            ' FileMode.Append creates the file on first use and otherwise adds to its end;
            ' FileShare.Write lets another writer hold the file open at the same time.
            Dim fs As New FileStream(logFilePath, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim sw As New StreamWriter(fs)
            sw.WriteLine("Error Message At " & Now.ToString("dd-MM-yyyy HH:mm:ss:fff", CultureInfo.InvariantCulture))
            sw.WriteLine(errorFrom & ": ")
            sw.WriteLine(errorString)
            sw.WriteLine("")
            sw.WriteLine("--------------------------------------------------------------------------------")
            sw.Close()
            fs.Close()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Appends one timestamped line to Log\TransferDataLog_&lt;ddMMyyyy&gt;.txt, with a thread
    ''' suffix when threadNo is positive. The date order differs from the yyyyMMdd used for the
    ''' error log. It is skipped in TransferSyncDataBetweenDBMode and returns False instead of
    ''' throwing.
    ''' </summary>
    Friend Function WriteDataToLogFile(ByVal logHeader As String, ByVal logDetail As String, ByVal connectionID As Integer, ByVal threadNo As Integer) As Boolean
        If POSManageDataType = ManageDataTypeMode.TransferSyncDataBetweenDBMode Then
            Return True
        End If

        Dim separator As String = Path.DirectorySeparatorChar
        Dim culture As CultureInfo = CultureInfo.InvariantCulture
        Dim FileName As String = "TransferDataLog_" & Now.ToString("ddMMyyyy", culture)
        If threadNo > 0 Then
            FileName &= "_" & threadNo
        End If
        FileName &= ".txt"
        FileName = strManageDataDirectory & FOLDER_LOG & separator & FileName

        Try
            Dim fs As New FileStream(FileName, FileMode.Append, FileAccess.Write, FileShare.Write)

            Dim sw As New StreamWriter(fs)

            If Not connectionID = 0 Then
                ' FileName is reused here to hold the line text; a nonzero connectionID is
                ' prefixed, for example "12 : header".
                FileName = connectionID & " : " & logHeader
            Else
                FileName = logHeader
            End If

            sw.WriteLine(Now.ToString("dd-MM-yyyy HH:mm:ss:fff", culture) & " : " & FileName)

            ' A whitespace-only detail such as "  " writes no detail line but still writes the
            ' separator, which is how callers get a header followed by a rule; an empty detail
            ' writes neither.
            If Not logDetail = "" Then
                If Not Trim(logDetail) = "" Then
                    sw.WriteLine(logDetail)
                End If
                sw.WriteLine("--------------------------------------------------------------------------------")

            End If
            sw.Close()
            fs.Close()

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Returns the folder part including its trailing separator, so "C:\a\b.zip" gives "C:\a\". A
    ''' string with no separator is returned unchanged rather than as an empty string.
    ''' </summary>
    Friend Function GetDirectoryOfFile(ByVal filePath As String) As String
        Dim i As Integer = InStrRev(filePath, Path.DirectorySeparatorChar)
        If i = 0 Then
            Return filePath
        End If
        Return Mid(filePath, 1, i)
    End Function

    ''' <summary>
    ''' Strips the folder part and, when includeExtension is False, everything from the last dot on.
    ''' For example, "C:\a\b.tar.zip" gives "b.tar.zip" or "b.tar", and a name with no dot is
    ''' returned whole.
    ''' </summary>
    Friend Function ExtractFileName(ByVal filePath As String, ByVal includeExtension As Boolean) As String
        Dim i As Integer = InStrRev(filePath, Path.DirectorySeparatorChar)
        Dim fileName As String
        If i = 0 Then
            fileName = filePath
        Else
            fileName = Mid(filePath, i + 1)
        End If
        If includeExtension Then
            Return fileName
        Else
            i = InStrRev(fileName, ".")
            If i = 0 Then
                Return fileName
            Else
                Return Mid(fileName, 1, i - 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the text after the last dot, so "a.zip" gives "zip" and a string with no dot gives
    ''' an empty string.
    ''' </summary>
    Friend Function ExtractFileExtension(ByVal fileName As String) As String
        Dim i As Integer = InStrRev(fileName, ".")
        If i = 0 Then
            Return ""
        Else
            Return Mid(fileName, i + 1)
        End If
    End Function

    ''' <summary>
    ''' Copies each export archive in Send into a folder per region under
    ''' regionFolderPath\FOLDER_COPYTOREGION, then moves the original to Backup. Only files for
    ''' which ExtractRegionIDFromImportFile finds a region ID are collected, and files whose region
    ''' is not in the list returned for selGroupOfRegionID stay in Send.
    ''' </summary>
    Friend Sub CopyExportFileToEachRegionFolder(ByVal transConn As MySqlConnection, ByVal regionFolderPath As String, ByVal selGroupOfRegionID As String)

        Dim listRegionMySQL As New ListRegionMySQL
        Dim dtFileName As New DataTable
        Dim dtRegion As DataTable
        Dim dtr As DataRow

        Dim strFolder As String = strManageDataDirectory & FOLDER_SEND & Path.DirectorySeparatorChar
        dtFileName.Columns.Add("FileFullName", Type.GetType("System.String"))
        dtFileName.Columns.Add("FileName", Type.GetType("System.String"))
        dtFileName.Columns.Add("RegionID", Type.GetType("System.Int32"))

        Dim j As Integer
        Dim regionID As Integer
        For Each filePath As String In Directory.GetFiles(strFolder)
            j = InStrRev(filePath, Path.DirectorySeparatorChar)
            If j > 0 Then
                ' strFolder is reused to hold the bare file name, and it is reassigned to a region
                ' folder before it is used as a path again.
                strFolder = Mid(filePath, j + 1)
                If ExportImportFile_Data.ExtractRegionIDFromImportFile(strFolder, regionID) Then
                    dtr = dtFileName.NewRow
                    dtr.Item("FileFullName") = filePath
                    dtr.Item("FileName") = strFolder
                    dtr.Item("RegionID") = regionID
                    dtFileName.Rows.Add(dtr)
                End If
            End If
        Next


        'Get All Region Name
        dtRegion = listRegionMySQL.ListRegionName(transConn, selGroupOfRegionID)

        ' Mid starting at the string's length returns the last character, so a trailing separator
        ' is added only when it is absent.
        If Not Mid(regionFolderPath, Len(regionFolderPath)) = Path.DirectorySeparatorChar Then
            regionFolderPath = regionFolderPath & Path.DirectorySeparatorChar
        End If
        regionFolderPath = regionFolderPath & FOLDER_COPYTOREGION & Path.DirectorySeparatorChar
        If Not (Directory.Exists(regionFolderPath)) Then
            Directory.CreateDirectory(regionFolderPath)
        End If

        Dim drResult() As DataRow
        Dim newFilepath As String
        For i = 0 To dtRegion.Rows.Count - 1
            ' Region names are sanitised before use, so a name like "North/East" becomes the
            ' folder "North_East".
            strFolder = regionFolderPath & ReturnValidTextForCreateFolder(dtRegion.Rows(i).Item("RegionName"))
            If Not (Directory.Exists(strFolder)) Then
                Directory.CreateDirectory(strFolder)
            End If

            'Copy and delete Export File in Send Folder
            strFolder &= Path.DirectorySeparatorChar
            ' The filter becomes, for example, "RegionID = 4" and selects only the files collected
            ' for that region.
            drResult = dtFileName.Select("RegionID = " & dtRegion.Rows(i).Item("RegionID") & "")
            For j = 0 To drResult.Length - 1
                newFilepath = strFolder & drResult(j).Item("FileName")
                Try
                    ' File.Copy without the overwrite flag throws when the region folder already
                    ' has the file. The error is shown in a message box and the original is not
                    ' moved, so it stays in Send.
                    File.Copy(drResult(j).Item("FileFullName"), newFilepath)
                    WriteDataToLogFile("Copy File " & drResult(j).Item("FileName") & " To RegionFolder " & strFolder & ".", "  ", 0, 0)
                    MoveImportFileToDestinationFolder(drResult(j).Item("FileFullName"), drResult(j).Item("FileName"), MoveFileStatus.MoveToBackup, 0, False)
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                End Try

            Next
        Next

    End Sub
    ''' <summary>
    ''' Replaces each character that Windows forbids in folder names, apart from "*", with an
    ''' underscore.
    ''' </summary>
    Private Function ReturnValidTextForCreateFolder(ByVal folderName As String) As String
        Dim returnText As String = folderName
        returnText = Replace(returnText, "/", "_")
        returnText = Replace(returnText, "\", "_")
        returnText = Replace(returnText, ":", "_")
        returnText = Replace(returnText, "?", "_")
        returnText = Replace(returnText, """", "_")
        returnText = Replace(returnText, "<", "_")
        returnText = Replace(returnText, ">", "_")
        returnText = Replace(returnText, "|", "_")

        Return returnText
    End Function

    ''' <summary>
    ''' Moves every file with a "bak" extension, matched case-insensitively, from the top level of
    ''' dataFolderPath into backupFolderPath and gives it a ".zip" extension. For example,
    ''' "D:\data\x.bak" becomes backupFolderPath\x.zip. An existing file of that name is overwritten
    ''' before the source is deleted.
    ''' </summary>
    Friend Sub MoveBAKFileFromDataFolderToBackupFolder(ByVal dataFolderPath As String, ByVal backupFolderPath As String)
        Dim isBakFile As Boolean
        Dim i As Integer
        Dim strNewFileName As String = ""
        Dim strExtension As String
        Dim strOldFileName As String = ""
        For Each filePath As String In Directory.GetFiles(dataFolderPath)
            i = InStrRev(filePath, ".")
            If i > 0 Then 'มี นามสกุลไฟล์
                strExtension = Mid(filePath, i + 1)
                If UCase(strExtension) = "BAK" Then
                    isBakFile = True
                    strOldFileName = filePath
                    strNewFileName = Mid(filePath, 1, i - 1) & ".zip"
                    i = InStrRev(strNewFileName, Path.DirectorySeparatorChar)
                    If i > 0 Then
                        strNewFileName = Mid(strNewFileName, i + 1)
                    End If
                    strNewFileName = backupFolderPath & Path.DirectorySeparatorChar & strNewFileName
                Else
                    isBakFile = False
                End If
            Else
                isBakFile = False
            End If
            If isBakFile Then
                File.Copy(strOldFileName, strNewFileName, True)
                File.Delete(strOldFileName)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Prunes top-level .zip files in Backup by creation time under two rules. For example, with
    ''' maxNoDayInBackupFolder 30, any archive created before midnight 30 days ago is deleted, and
    ''' an archive whose name starts with "000" is deleted once it was created before midnight 3
    ''' days ago, even though it is within the 30 days. Nothing happens when the Backup folder is
    ''' missing.
    ''' </summary>
    Friend Sub DeleteBackupFileInBackupFolder(ByVal maxNoDayInBackupFolder As Integer, ByVal threadNo As Integer)
        Dim folderPath As String = strManageDataDirectory & FOLDER_BACKUP & Path.DirectorySeparatorChar
        If Directory.Exists(folderPath) = False Then
            Exit Sub
        End If

        Dim createDate As DateTime
        ' Taking .Date sets the cutoff at the start of that day, so the exact hour a file was
        ' created on the boundary day does not matter.
        Dim deleteDate As Date = Now.AddDays(-maxNoDayInBackupFolder).Date
        Dim deleteAutoPOSExportDate As Date = Now.AddDays(-3).Date
        Dim fileNamePrefix As String
        Dim i As Integer
        For Each filePath As String In Directory.GetFiles(folderPath, "*.zip")
            createDate = (File.GetCreationTime(filePath))
            If createDate < deleteDate Then
                File.Delete(filePath)
                WriteDataToLogFile("Delete File In Backup Folder. (" & filePath & ")", "", 0, threadNo)
            Else
                fileNamePrefix = Mid(ExtractFileName(filePath, True), 1, 3)
                If fileNamePrefix = "000" Then 'ตรวจสอบเฉพาะ file ที่เป็น Export File ที่จะเอาไป Import ที่อื่น
                    If createDate < deleteAutoPOSExportDate Then    'ลบเฉพาะที่มันเก่ากว่า 3 วัน
                        File.Delete(filePath)
                        WriteDataToLogFile("Delete AutoExport File In Backup Folder. (" & filePath & ")", "", 0, threadNo)
                    End If
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Moves a processed import file to Backup for MoveToBackup, or to Reject for every other
    ''' status except NotMove, which returns at once. A file from a batch is deleted from its batch
    ''' folder instead of moved, leaving DeleteFileInBatchFolder free to remove the emptied folder.
    ''' </summary>
    Friend Sub MoveImportFileToDestinationFolder(ByVal sourcePathfileName As String, ByVal moveFileName As String, ByVal moveToFolder As MoveFileStatus, ByVal threadNo As Integer, ByVal isFileInBatch As Boolean)
        If moveToFolder = MoveFileStatus.NotMove Then Exit Sub

        Dim destinationFileName As String
        Select Case moveToFolder
            Case MoveFileStatus.MoveToBackup
                destinationFileName = strManageDataDirectory & FOLDER_BACKUP & Path.DirectorySeparatorChar & moveFileName
            Case Else
                destinationFileName = strManageDataDirectory & FOLDER_REJECT & Path.DirectorySeparatorChar & moveFileName
        End Select

        'Delete file if already exist before move file
        If File.Exists(destinationFileName) Then
            ' File.Move throws when the destination exists, so any same-named file is removed
            ' first; this also happens for batch files that are then only deleted.
            File.Delete(destinationFileName)
        End If

        If Not isFileInBatch Then
            File.Move(sourcePathfileName, destinationFileName)
            Select Case moveToFolder
                Case MoveFileStatus.MoveToBackup
                    WriteDataToLogFile("Move File " & moveFileName & " To Backup Folder.", "  ", 0, threadNo)
                Case Else
                    WriteDataToLogFile("Move File " & moveFileName & " To Reject Folder.", "  ", 0, threadNo)
            End Select
        Else
            File.Delete(sourcePathfileName)
            WriteDataToLogFile("Delete File In Batch : " & moveFileName & ".", "  ", 0, threadNo)
        End If
    End Sub

    ''' <summary>
    ''' Appends a SQL statement and its context to Log\SQLStatementLog_&lt;yyyyMMdd&gt;.txt and
    ''' returns False instead of throwing on failure. Unlike the other logs, Format here uses the
    ''' current culture for both the file date and the timestamp.
    ''' </summary>
    Friend Function WriteSQLStatementLogFile(ByVal xmlFileName As String, ByVal sqlDetail As String, ByVal sqlStatement As String) As Boolean

        If POSManageDataType = ManageDataTypeMode.TransferSyncDataBetweenDBMode Then
            Return True
        End If

        Dim logFilePath As String = strManageDataDirectory & FOLDER_LOG & Path.DirectorySeparatorChar & "SQLStatementLog_" & Format(Now, "yyyyMMdd") & ".txt"
        Try
            Dim fs As New FileStream(logFilePath, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim sw As New StreamWriter(fs)
            sw.WriteLine(Format(Now, "dd-MM-yyyy HH:mm:ss:fff") & " : " & xmlFileName & " : " & sqlDetail)
            sw.WriteLine(sqlStatement)
            sw.WriteLine("--------------------------------------------------------------------------------")
            sw.Close()
            fs.Close()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Turns an import rejection status into a message and writes it to both the transfer log and
    ''' the ExportImportErrorLog file. additionalErrorText is used only for
    ''' ConnectionToDBNameFailed, after a line feed. Statuses not listed produce an empty message,
    ''' and the error entry still records the file name.
    ''' </summary>
    Friend Sub WriteInvalidStatusForImportFile(ByVal invalidStatus As ImportStatus, ByVal ipAddr As String, ByVal dbName As String, ByVal importFileName As String,
                                               ByVal additionalErrorText As String, ByVal exportImportThreadNo As Integer)
        Dim strResult As String
        Select Case invalidStatus
            Case ImportStatus.IncorrectDatabaseName
                strResult = "Invalid Destination Database (" & ipAddr & " : " & dbName & ")."
            Case ImportStatus.IncorrectDestinationShop
                strResult = "Invalid Destination Shop."
            Case ImportStatus.IncorrectDestinationComputer
                strResult = "Invalid Destination Computer."
            Case ImportStatus.IncorrectImportType
                strResult = "Invalid DataType."
            Case ImportStatus.UnZipFileFailed
                strResult = "Unzip File Failed or DataSet Is Empty."
            Case ImportStatus.TryToImportAutoImportFileWithNormalImport
                strResult = "Try To Import AutoImportToHQ File With Normal Import."
            Case ImportStatus.ConnectionToDBNameFailed
                strResult = "Can not Connection to Database (" & ipAddr & " : " & dbName & ")." & vbLf & additionalErrorText
            Case Else
                strResult = ""
        End Select

        WriteDataToLogFile(strResult, "", 0, exportImportThreadNo)
        WriteImportErrorToLogFile(strResult, "This file '" & importFileName & "' can not be import to this program.", exportImportThreadNo)

    End Sub

End Module
