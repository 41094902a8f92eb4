Imports pRoMiSe_ManageData_Class

''' <summary>
''' Head quarters' centralize import: imports the region zip files of &lt;manage-data folder&gt;/Send into
''' the database, then moves each file to Backup, or to Reject with the reason in the Log folder.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("Usage: CentralizeImport.exe <server> <database> <manage-data folder>")
            Return 2
        End If
        ' Sets the values the import threads read, and makes the manage-data folders.
        Dim headQuarters As New pRoMiSeExportImportDataProcess(args(0), args(1), 0, 0, args(2), Environment.CurrentDirectory, 30, ProgramFor.HeadQuarter)
        ' Starts one thread per four regions found in Send. They are foreground threads, so the program
        ' ends when the last one has finished.
        Call New pRoMiSeImportDataFromCentralizeProcess().CentralizeImportDataFromSendFolderByThread()
        Return 0
    End Function

End Module
