''' <summary>
''' Job 1: the date of the last successful transfer of a type and the transfer-log header of an export package.
''' </summary>
Public Class Job01Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub AddLog(ByVal logID As Integer, ByVal dataType As Integer, ByVal toShop As Integer, ByVal resultCode As Integer, ByVal fromLastUpdate As Integer, ByVal logTime As Date)
        Using cmd As New MySqlCommand("Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, ResultCode, IsFromLastUpdate, LogDateTime, StaffID) " &
                                      "VALUES (@id, 1, @type, 1, @to, @rc, @flag, @t, 4)", db.Conn)
            cmd.Parameters.AddWithValue("@id", logID)
            cmd.Parameters.AddWithValue("@type", dataType)
            cmd.Parameters.AddWithValue("@to", toShop)
            cmd.Parameters.AddWithValue("@rc", resultCode)
            cmd.Parameters.AddWithValue("@flag", fromLastUpdate)
            cmd.Parameters.AddWithValue("@t", logTime)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub LastTransferDateIsTheLatestSuccessfulLogOfTheTypes()
        db.Exec("Delete From TransferDataLog; Delete From TransferDataLogForCentralize")
        Dim d1 As Date = Now.Date.AddDays(-20).AddHours(10)
        Dim d2 As Date = Now.Date.AddDays(-5).AddHours(12)
        AddLog(1, 1, 2, 2, 1, d1)
        AddLog(2, 1, 2, 1, 1, Now.Date.AddDays(-2))   ' failed transfer (ResultCode 1)
        AddLog(3, 5, 2, 2, 1, d2)
        AddLog(4, 1, 3, 2, 1, Now.Date.AddDays(-1))   ' another destination shop
        AddLog(5, 1, 2, 2, 0, Now.Date.AddDays(-3))   ' not yet marked as a last-update export

        Dim normal As ManageDataTypeMode = ManageDataTypeMode.NormalMode
        Assert.Equal(d1, ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, 1, normal))
        Assert.Equal(d2, ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, "1, 5", normal, 0))
        Assert.Equal(d2.AddDays(-3), ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, "1, 5", normal, 3))
        ' No log for that shop: the default ten years back.
        Assert.Equal(Now.Date.AddYears(-10), ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 9, 1, normal))

        ' Marking log 5 as an export from the last update makes it count.
        Dim start As Date = Now.Date.AddDays(-30)
        Assert.Equal(1, ExportDataMySQL.UpdateStartTimeFromLastUpdateDateInTransferLog(db.DBUtil, db.Conn, 5, 1, "1", 1, pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(start)))
        Assert.Equal(Now.Date.AddDays(-3), ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, 1, normal))
        Assert.Equal(start, CDate(db.Scalar("Select CriteriaStartTime From TransferDataLog Where LogID = 5")))

        ' Centralize mode counts only exports that were imported.
        db.Exec("Insert INTO TransferDataLogForCentralize(LogID, DataType, FromShopID, DestinationShopID, ExportDateTime, ImportDateTime) VALUES " &
                "(1, 1, 1, 2, '2024-03-01 08:00:00', '2024-03-01 09:00:00'), (2, 1, 1, 2, '2024-03-05 08:00:00', NULL)")
        Assert.Equal(#3/1/2024 8:00:00 AM#, ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, 1, ManageDataTypeMode.CentralizeMode))

        ' Sync mode: the data types come from the sync log detail.
        db.Exec("Delete From TransferSyncDataLog; Delete From TransferSyncDataLogDetail")
        db.Exec("Insert INTO TransferSyncDataLog(SyncID, FromShopID, DestinationShopID, ExportDateTime, ImportDateTime) VALUES " &
                "('S1', 1, 2, '2024-04-01 10:00:00', '2024-04-01 11:00:00'), ('S2', 1, 2, '2024-04-09 10:00:00', NULL), ('S3', 1, 2, '2024-04-20 10:00:00', NOW())")
        db.Exec("Insert INTO TransferSyncDataLogDetail(SyncID, DataType) VALUES ('S1', 1), ('S2', 1), ('S3', 5)")
        Assert.Equal(#4/1/2024 10:00:00 AM#, ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, 1, ManageDataTypeMode.TransferSyncDataBetweenDBMode))
    End Sub

    <Fact>
    Public Sub TransferLogHeaderIsTaggedByProgramAndComputer()
        db.Exec("Delete From TransferDataLog; Delete From ProductLevel; Delete From TransferDataLogForAutoExportToHQ")
        db.Exec("Insert INTO ProductLevel(ProductLevelID, DatabaseName, IPAddress) VALUES (1, 'hq_db', '10.0.0.1'), (2, 'shop2_db', '10.0.0.2')")
        AddLog(7, 1, 2, 0, 0, Now.Date)
        AddLog(8, 1, 2, 0, 0, Now.Date)

        Dim ds As DataSet = ExportDataMySQL.ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, 7, 1, 1, 0, ProgramFor.HeadQuarter, ManageDataTypeMode.NormalMode)
        Dim dt As DataTable = ds.Tables("TransferLogDetailForExport")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("HQ2B", dt.Rows(0)("ExportType"))
        Assert.Equal("shop2_db", dt.Rows(0)("DatabaseName"))   ' joined on the destination shop
        Assert.Equal(7, CInt(dt.Rows(0)("LogID")))

        dt = ExportDataMySQL.ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, 7, 1, 1, 0, ProgramFor.Branch, ManageDataTypeMode.NormalMode).Tables("TransferLogDetailForExport")
        Assert.Equal("B2HQ", dt.Rows(0)("ExportType"))

        ' From a terminal: tagged T2B and joined on the source shop.
        dt = ExportDataMySQL.ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, 7, 1, 1, 5, ProgramFor.Branch, ManageDataTypeMode.NormalMode).Tables("TransferLogDetailForExport")
        Assert.Equal("T2B", dt.Rows(0)("ExportType"))
        Assert.Equal("hq_db", dt.Rows(0)("DatabaseName"))

        ' Another data type: an empty header table.
        Assert.Equal(0, ExportDataMySQL.ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, 7, 3, 1, 0, ProgramFor.HeadQuarter, ManageDataTypeMode.NormalMode).Tables("TransferLogDetailForExport").Rows.Count)

        ' Auto export to HQ: a constant StaffID; joined on the destination (HQ).
        db.Exec("Insert INTO TransferDataLogForAutoExportToHQ(LogID, FromShopID, DestinationShopID, ExportDateTime, DataType) VALUES (9, 2, 1, NOW(), 12)")
        dt = ExportDataMySQL.ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, 9, 12, 2, 0, ProgramFor.Branch, ManageDataTypeMode.AutoExportToHQ).Tables("TransferLogDetailForExport")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(12, CInt(dt.Rows(0)("DataType")))
        Assert.Equal(-1, CInt(dt.Rows(0)("StaffID")))
        Assert.Equal("hq_db", dt.Rows(0)("DatabaseName"))
    End Sub
End Class
