' Imports zipped data from the Send folder in centralize mode, spread across several threads. The
' public entry point lists the folder, turns the zip file names into a set of distinct region IDs,
' and cuts that set into batches of four. It then starts one foreground thread per batch. Each
' thread gets its own copy of its batch and builds its own import process object from the global
' settings. That object imports only the listed regions. The entry point does not wait for the
' threads, so the imports keep running after it returns.
Imports System.IO
Imports System.IO.Directory
Imports System.IO.Path
Imports System.IO.File
Imports pRoMiSe_ManageData_Class.pRoMiSeExportImportDataProcess


Public Class pRoMiSeImportDataFromCentralizeProcess
    ''' <summary>
    ''' This array is replaced each time CentralizeImportDataFromSendFolderByThread runs.
    ''' </summary>
    Dim RegionIDInImportFolder() As Integer
    Private Const NUMBERREGION_PERTHREAD As Integer = 4

#Region "Import Data Centralize Process"

    ''' <summary>
    ''' list the file in import folder in centralize mode and find all the Region ID that sent data to the HQ. (the region ID will be extract from the file name)
    ''' </summary>
    ''' <param name="importFilePath">the folder that store the import files by this will store in send folder</param>
    ''' <returns>
    ''' return the all the regionID that found in the import file 
    ''' </returns>
    ''' <remarks></remarks>
    Private Function ListImportRegionIDFromFolder(ByVal importFilePath As String) As Integer()
        Dim aFileSearched As String()
        ' Declaring the upper bound as -1 creates an empty array, so a folder with no usable zip
        ' files returns Length 0.
        Dim aRegionID(-1) As Integer
        Dim aRegionAlreadyListed As Boolean
        Dim strImpFileName As String
        Dim RegionIDOfImportFile As Integer

        aFileSearched = Directory.GetFiles(importFilePath)

        For i As Integer = 0 To aFileSearched.Length - 1
            If UCase(ExtractFileExtension(aFileSearched(i))) = "ZIP" Then 'get only zip file
                ' Mid is 1-based, so starting at Len(importFilePath)+1 cuts the folder prefix and
                ' leaves the bare name. For example, a 10-character folder path followed by
                ' "a.zip" gives "a.zip".
                strImpFileName = Mid(aFileSearched(i), Len(importFilePath) + 1)
                ' When the name cannot be parsed, the file is marked -1 and skipped.
                If ExportImportFile_Data.ExtractRegionIDFromImportFile(strImpFileName, RegionIDOfImportFile) = False Then
                    RegionIDOfImportFile = -1
                End If

                If RegionIDOfImportFile <> -1 Then
                    ' aRegionAlreadyListed becomes True when the ID is already listed, so each
                    ' region appears once however many files it sent.
                    aRegionAlreadyListed = False
                    For u As Integer = 0 To aRegionID.Length - 1
                        If aRegionID(u) = RegionIDOfImportFile Then
                            aRegionAlreadyListed = True
                            Exit For
                        End If

                    Next
                    'เพิ่ม element ให้กับ array
                    If aRegionAlreadyListed = False Then
                        ' Using the current Length as the new upper bound grows the array by
                        ' exactly one slot, and the new ID goes into that last slot.
                        ReDim Preserve aRegionID(aRegionID.Length)
                        aRegionID(aRegionID.Length - 1) = RegionIDOfImportFile

                    End If
                End If
            End If

        Next
        Return aRegionID
    End Function

    Public Sub CentralizeImportDataFromSendFolderByThread()
        Dim strImportFilePath As String
        Dim aRegionIDOfBatch() As Integer
        Dim aRegionForThread As CentralizeImportDataUsingThread
        Dim aCurrentImportThread As System.Threading.Thread
        Dim aBatchCount As Integer
        strImportFilePath = strManageDataDirectory & FOLDER_SEND & DirectorySeparatorChar


        RegionIDInImportFolder = ListImportRegionIDFromFolder(strImportFilePath)
        ' This is ceiling division. For example, 9 regions give 9\4 = 2, and the remainder of 1
        ' adds a third batch. With 0 regions the count is 0 and no thread starts.
        aBatchCount = RegionIDInImportFolder.Length \ NUMBERREGION_PERTHREAD

        If RegionIDInImportFolder.Length Mod NUMBERREGION_PERTHREAD <> 0 Then
            aBatchCount += 1
        End If

        ' This one buffer is reused for every batch. That works only because the thread object's
        ' constructor copies it.
        ReDim aRegionIDOfBatch(NUMBERREGION_PERTHREAD - 1)

        For i As Integer = 0 To aBatchCount - 1
            Dim regionIndex As Integer = i * NUMBERREGION_PERTHREAD
            ' Unused slots are reset to -1, so the last partial batch is padded. For example, with
            ' 9 regions, batch 3 holds the ninth ID followed by three -1 entries.
            For n As Integer = 0 To NUMBERREGION_PERTHREAD - 1
                aRegionIDOfBatch(n) = -1
            Next

            For j As Integer = 0 To NUMBERREGION_PERTHREAD - 1
                If regionIndex >= RegionIDInImportFolder.Length Then
                    Exit For
                Else
                    aRegionIDOfBatch(j) = RegionIDInImportFolder(regionIndex)
                    regionIndex += 1
                End If

            Next
            'start thread here 
            aRegionForThread = New CentralizeImportDataUsingThread(i + 1, aRegionIDOfBatch)
            aCurrentImportThread = New System.Threading.Thread(AddressOf aRegionForThread.ThreadForCentralizeImportData)
            ' The thread name is 0-based, while the thread number given to the constructor is i +
            ' 1.
            aCurrentImportThread.Name = CStr(i) 'thread number
            ' A foreground thread keeps the process alive until its import finishes, even after
            ' the caller returns.
            aCurrentImportThread.IsBackground = False
            ' Start returns at once and nothing joins the threads, so all batches run in parallel.
            aCurrentImportThread.Start()
        Next


    End Sub


#End Region
End Class

''' <summary>
''' Carries one batch of region IDs and a thread number into a worker thread.
''' </summary>
Class CentralizeImportDataUsingThread
    Private _ThreadNumber As Integer
    Private _ImportOnlyRegionID() As Integer
    Sub New(ByVal threadNo As Integer, ByVal importRegionID() As Integer)
        _ThreadNumber = threadNo
        ' The caller overwrites its array for the next batch, so the IDs are copied element by
        ' element here to keep this thread's batch stable.
        ReDim _ImportOnlyRegionID(importRegionID.Length - 1)
        For i As Integer = 0 To importRegionID.Length - 1
            _ImportOnlyRegionID(i) = importRegionID(i)
        Next
    End Sub

    Public Sub ThreadForCentralizeImportData()
        ' Each thread builds its own process object with the HeadQuarter program type, reading the
        ' global connection and directory values as it starts.
        Dim aCentralizeImportData As New pRoMiSeExportImportDataProcess(IPAddress, DBName, LoginRegionID, LoginComputerID, strManageDataDirectory, strCurrentDirectory, maxNoDayForBackupFile, ProgramFor.HeadQuarter)

        ' Mode and thread number must be set before the import call, which runs with these values.
        aCentralizeImportData.ManageDataType = ManageDataTypeMode.CentralizeMode
        aCentralizeImportData.ExportImportThreadNo = _ThreadNumber

        aCentralizeImportData.ImportDataFromSendFolderCentralizeMode(IPAddress, DBName, _ImportOnlyRegionID)
    End Sub
End Class
