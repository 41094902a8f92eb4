Imports System.Threading

''' <summary>
''' CentralizeImportDataFromSendFolderByThread imports the region zip files of the Send folder
''' on its own threads. Files are written by the library's own writer into a temp manage-data folder.
''' </summary>
Public Class CentralizeImportTests
    Implements IClassFixture(Of TestDatabase), IDisposable

    Private ReadOnly db As TestDatabase
    Private ReadOnly dir As String
    Private ReadOnly sendDir As String
    Private ReadOnly saved As Object()

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        saved = {GlobalVariable.IPAddress, GlobalVariable.DBName, GlobalVariable.LoginRegionID, GlobalVariable.LoginComputerID,
                 GlobalVariable.strManageDataDirectory, GlobalVariable.strCurrentDirectory, GlobalVariable.maxNoDayForBackupFile,
                 GlobalVariable.programType, GlobalVariable.strWriteDataDirectory}
        dir = Path.Combine(Path.GetTempPath(), "pmcentral_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        sendDir = dir & "Send" & Path.DirectorySeparatorChar
        ' As a caller starts it: the process object sets the module-wide values and makes the folders.
        Dim process As New pRoMiSeExportImportDataProcess(TestDatabase.Host, db.Name, 1, 0, dir, dir, 30, ProgramFor.HeadQuarter)
        GlobalVariable.strWriteDataDirectory = dir & "Write" & Path.DirectorySeparatorChar
        db.Exec("DELETE FROM ProductLevel; DELETE FROM Members; DELETE FROM TransferDataLogForCentralize; DELETE FROM MemberGroup")
        ' Data type 5 (members) ends by marking members of no known group deleted, so group 1 exists.
        db.Exec("INSERT INTO MemberGroup (MemberGroupID, Deleted) VALUES (1, 0)")
        ' Shop 1 is this head quarters database, shop 2 the branch that sends.
        db.Exec("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, DatabaseName, IPAddress, Deleted) VALUES " &
                "(1, 'HQ', '" & db.Name & "', '127.0.0.1', 0), (2, 'Branch', 'branchdb', '127.0.0.1', 0)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalVariable.IPAddress = saved(0) : GlobalVariable.DBName = saved(1) : GlobalVariable.LoginRegionID = saved(2)
        GlobalVariable.LoginComputerID = saved(3) : GlobalVariable.strManageDataDirectory = saved(4)
        GlobalVariable.strCurrentDirectory = saved(5) : GlobalVariable.maxNoDayForBackupFile = saved(6)
        GlobalVariable.programType = saved(7) : GlobalVariable.strWriteDataDirectory = saved(8)
        GlobalVariable.POSManageDataType = ManageDataTypeMode.NormalMode
        Try
            Directory.Delete(dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>A centralize log row of branch 2, as the branch stamped it when it exported.</summary>
    Private Sub AddLog(ByVal logID As Integer, ByVal destinationShopID As Integer)
        db.Exec("INSERT INTO TransferDataLogForCentralize (LogID, DataType, FromShopID, DestinationShopID, ExportDateTime, " &
                "GroupType, StaffID, LogResultCode) VALUES (" & logID & ", 5, 2, " & destinationShopID & ", NOW(), 1, 2, 1)")
    End Sub

    ''' <summary>
    ''' Writes a zip into Send with the library's writer: the log header of logID (B2HQ when exported as a
    ''' branch, HQ2B as head quarters) and the given members. Returns the zip's file name.
    ''' </summary>
    Private Function WriteFile(ByVal regionID As Integer, ByVal logID As Integer, ByVal exportAs As ProgramFor,
                               ByVal exportTime As Date, ByVal ParamArray members As String()) As String
        Dim ds As New DataSet
        ExportDataMySQL.ExportTransferLogDetail(db.DBUtil, db.Conn, ds, logID, 5, 2, 0, exportAs, ManageDataTypeMode.CentralizeMode)
        ' A new member group in each file, as a branch's member set carries its groups.
        Dim groups As DataTable = db.List("SELECT * FROM MemberGroup WHERE 1 = 0")
        groups.TableName = "MemberGroup"
        groups.Rows.Add(100 + logID, 0, 2)
        ds.Tables.Add(groups)
        Dim dt As DataTable = db.List("SELECT * FROM Members WHERE 1 = 0")
        dt.TableName = "Members"
        For Each m As String In members
            Dim part() As String = m.Split(":"c)
            ' One UpdateDate for every row, so a later file overwrites an earlier one.
            dt.Rows.Add(CInt(part(0)), 0, part(1), 1, Now.Date.AddDays(-1), 1, DBNull.Value)
        Next
        ds.Tables.Add(dt)
        Dim name As String = ExportImportFile_Data.GenerateExportFileName(regionID, 5, 2, 1, exportTime, 0, True)
        WriteDataToXMLZipFile(ds, sendDir & name, "", 0, 1)
        Assert.True(File.Exists(sendDir & name & ".zip"))
        Return name & ".zip"
    End Function

    Private Function LogText(ByVal folder As String) As String
        Dim text As String = ""
        For Each f As String In Directory.GetFiles(dir & folder)
            Using reader As New StreamReader(New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                text &= reader.ReadToEnd()
            End Using
        Next
        Return text
    End Function

    ''' <summary>Runs the job and waits (at most 30 s) until its threads logged a move for every file.</summary>
    Private Sub RunAndWait(ByVal fileCount As Integer)
        Call New pRoMiSeImportDataFromCentralizeProcess().CentralizeImportDataFromSendFolderByThread()
        Dim limit As Date = Now.AddSeconds(30)
        Do Until (Directory.GetFiles(sendDir, "*.zip").Length = 0 AndAlso
                  (LogText("Log").Length - LogText("Log").Replace("Move File ", "").Length) \ 10 >= fileCount) OrElse Now > limit
            Thread.Sleep(100)
        Loop
        Assert.Empty(Directory.GetFiles(sendDir, "*.zip"))
    End Sub

    <Fact>
    Public Sub ImportsRegionFilesOldestFirstAndRejectsWrongExportType()
        AddLog(1, 1) : AddLog(2, 1) : AddLog(3, 1)
        ' The newer file is written first: the import must still take the older one first, so the newer
        ' code of member 101 is the one that stays.
        Dim newer As String = WriteFile(7, 2, ProgramFor.Branch, Now.AddMinutes(-5), "101:M101-new", "103:M103")
        Dim older As String = WriteFile(7, 1, ProgramFor.Branch, Now.AddMinutes(-10), "101:M101-old", "102:M102")
        Dim hq2b As String = WriteFile(7, 3, ProgramFor.HeadQuarter, Now.AddMinutes(-7), "104:M104")

        RunAndWait(3)

        Assert.Equal("101=M101-new/0,102=M102/0,103=M103/0,",
                     db.Scalar("SELECT GROUP_CONCAT(MemberID, '=', MemberCode, '/', Deleted, ',' ORDER BY MemberID SEPARATOR '') FROM Members"))
        Assert.True(File.Exists(dir & "Backup" & Path.DirectorySeparatorChar & older))
        Assert.True(File.Exists(dir & "Backup" & Path.DirectorySeparatorChar & newer))
        Assert.True(File.Exists(dir & "Reject" & Path.DirectorySeparatorChar & hq2b))
        Assert.Contains("Invalid DataType.", LogText("Log"))
        Assert.Contains("Move File " & hq2b & " To Reject Folder.", LogText("Log"))
        Assert.Contains("This file '" & hq2b & "' can not be import", LogText("Error"))
        ' The two imported logs are stamped with the import time and result 2; the refused one is not.
        Dim logs As DataTable = db.List("SELECT LogID, LogResultCode, ImportDateTime FROM TransferDataLogForCentralize ORDER BY LogID")
        Assert.Equal(2, CInt(logs.Rows(0)("LogResultCode")))
        Assert.Equal(2, CInt(logs.Rows(1)("LogResultCode")))
        Assert.True(Math.Abs((CDate(logs.Rows(1)("ImportDateTime")) - Now).TotalMinutes) < 5)
        Assert.Equal(1, CInt(logs.Rows(2)("LogResultCode")))
        Assert.True(IsDBNull(logs.Rows(2)("ImportDateTime")))
        Assert.Equal(ManageDataTypeMode.CentralizeMode, GlobalVariable.POSManageDataType)
    End Sub

    <Fact>
    Public Sub TwoThreadsImportIntoTheSameTableWithoutLosingAFile()
        ' Five regions start two threads; every file adds new members.
        Dim names As New List(Of String)
        For n As Integer = 1 To 10
            AddLog(n, 1)
            names.Add(WriteFile((n - 1) Mod 5 + 1, n, ProgramFor.Branch, Now.AddMinutes(-n), (300 + n) & ":M" & n, (400 + n) & ":N" & n))
        Next

        RunAndWait(10)

        Assert.Equal(20L, CLng(db.Scalar("SELECT COUNT(*) FROM Members")))
        Assert.Equal(11L, CLng(db.Scalar("SELECT COUNT(*) FROM MemberGroup")))
        For Each name As String In names
            Assert.True(File.Exists(dir & "Backup" & Path.DirectorySeparatorChar & name))
        Next
    End Sub

    <Fact>
    Public Sub BatchArchiveTakesTheSendArchivesAndMovesThemToBackup()
        Dim name As String = WriteFile(7, 1, ProgramFor.Branch, Now, "101:M101")
        Dim batch As New DataSet
        batch.Tables.Add("TransferDataLogBatchDetail").Columns.Add("BatchID")
        ' An empty and a missing entry come first; the archive of Send is still packed and moved.
        WriteAllExportZipDataToOneZipFile(batch, {"", sendDir & "missing", sendDir & name.Replace(".zip", "")}, dir & "batch", 0, 1)
        Dim zip As New ComponentAce.Compression.ZipForge.ZipForge With {.FileName = dir & "batch.zip", .Password = GlobalVariable.strZipPWD, .BaseDir = dir & "Recv"}
        zip.OpenArchive(FileMode.Open) : zip.ExtractFiles("*.*") : zip.CloseArchive()
        Assert.True(File.Exists(dir & "Recv" & Path.DirectorySeparatorChar & name))
        Assert.True(File.Exists(dir & "Recv" & Path.DirectorySeparatorChar & GlobalVariable.strExportBatchXMLFileName))
        Assert.True(File.Exists(dir & "Backup" & Path.DirectorySeparatorChar & name))
        Assert.Empty(Directory.GetFiles(sendDir))
        Assert.False(Directory.Exists(GlobalVariable.strWriteDataDirectory & "1"))
    End Sub

    <Fact>
    Public Sub RejectsFileForOtherDatabaseUnknownShopOrBrokenZip()
        ' Log 1 goes to shop 3, whose database is another one; log 2 to shop 4, unknown here once the
        ' exported row is gone. Regions 8 and 9 share one thread.
        AddLog(1, 3) : AddLog(2, 4)
        db.Exec("INSERT INTO ProductLevel (ProductLevelID, DatabaseName, IPAddress) VALUES (3, 'otherdb', '10.0.0.3'), (4, '', '10.0.0.4')")
        Dim otherDB As String = WriteFile(8, 1, ProgramFor.Branch, Now.AddMinutes(-3), "201:M201")
        Dim unknownShop As String = WriteFile(9, 2, ProgramFor.Branch, Now.AddMinutes(-2), "202:M202")
        db.Exec("DELETE FROM ProductLevel WHERE ProductLevelID = 4")
        ' A file cut short in transfer: a proper name, but no zip inside.
        Dim broken As String = ExportImportFile_Data.GenerateExportFileName(8, 5, 2, 1, Now.AddMinutes(-1), 0, True) & ".zip"
        File.WriteAllText(sendDir & broken, "not a zip")

        RunAndWait(3)

        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM Members")))
        Assert.True(File.Exists(dir & "Reject" & Path.DirectorySeparatorChar & otherDB))
        Assert.True(File.Exists(dir & "Reject" & Path.DirectorySeparatorChar & unknownShop))
        Assert.Contains("Invalid Destination Database (" & TestDatabase.Host & " : " & db.Name & ").", LogText("Log"))
        Assert.Contains("Invalid Destination Shop.", LogText("Log"))
        Assert.True(File.Exists(dir & "Reject" & Path.DirectorySeparatorChar & broken))
        Assert.Contains("Unzip File Failed or DataSet Is Empty.", LogText("Log"))
        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM TransferDataLogForCentralize WHERE ImportDateTime IS NOT NULL")))

        ' A database that cannot be reached: the thread logs it and leaves the file in Send. Three regions
        ' take one thread, so only thread 1 logs.
        Dim stays As String = WriteFile(8, 1, ProgramFor.Branch, Now, "203:M203")
        WriteFile(9, 1, ProgramFor.Branch, Now, "204:M204") : WriteFile(10, 1, ProgramFor.Branch, Now, "205:M205")
        GlobalVariable.DBName = db.Name & "_missing"
        Call New pRoMiSeImportDataFromCentralizeProcess().CentralizeImportDataFromSendFolderByThread()
        Dim limit As Date = Now.AddSeconds(30)
        ' The error log is the thread's last write.
        Do Until LogText("Error").Contains("Can not Connection to Database") OrElse Now > limit
            Thread.Sleep(100)
        Loop
        Assert.Contains("Can not Connection to Database (" & TestDatabase.Host & " : " & db.Name & "_missing).", LogText("Log"))
        Assert.True(File.Exists(sendDir & stays))
        Thread.Sleep(500)
        Assert.Empty(Directory.GetFiles(dir & "Error", "*_2.txt"))
    End Sub

End Class
