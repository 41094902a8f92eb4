''' <summary>
''' The date of the last successful transfer of a type and the transfer-log header of an export package.
''' </summary>
Public Class ExportTransferLogTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Shared database fixture; each test clears the log tables it reads, because earlier tests
    ''' leave rows in the same database.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    <Fact>
    Public Sub LastTransferDateIsTheLatestSuccessfulLogOfTheTypes()
        ' Empties all four log tables, so the lookups see only the rows inserted here.
        db.Exec("Delete From TransferDataLog; Delete From TransferDataLogForCentralize; Delete From TransferSyncDataLog; Delete From TransferSyncDataLogDetail")
        ' Log 2 failed (ResultCode 1), log 4 went to shop 3, log 5 is not marked as an export from the last update.
        db.Exec("Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, ResultCode, IsFromLastUpdate, LogDateTime) VALUES " &
                "(1, 1, 1, 1, 2, 2, 1, CURDATE() - INTERVAL 20 DAY + INTERVAL 10 HOUR), (2, 1, 1, 1, 2, 1, 1, CURDATE() - INTERVAL 2 DAY), " &
                "(3, 1, 5, 1, 2, 2, 1, CURDATE() - INTERVAL 5 DAY + INTERVAL 12 HOUR), (4, 1, 1, 1, 3, 2, 1, CURDATE() - INTERVAL 1 DAY), " &
                "(5, 1, 1, 1, 2, 2, 0, CURDATE() - INTERVAL 3 DAY)")
        ' Rebuilds, in .NET, the times of logs 1 and 3 from the SQL expressions above. This
        ' assumes the test machine and the database server agree on today's date.
        Dim d1 As Date = Now.Date.AddDays(-20).AddHours(10), d2 As Date = Now.Date.AddDays(-5).AddHours(12)
        Dim normal As ManageDataTypeMode = ManageDataTypeMode.NormalMode
        ' For data type 1 from shop 1 to shop 2, log 2 is excluded (it failed), log 4 (other
        ' destination) and log 5 (not from the last update) are also excluded, which leaves log 1
        ' at d1.
        Assert.Equal(d1, ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, 1, normal))
        ' The string overload takes a list of data types; across types 1 and 5, the latest
        ' qualifying log is log 3, at d2.
        Assert.Equal(d2, ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, "1, 5", normal, 0))
        ' The last argument moves the result back by that many days: d2 minus 3.
        Assert.Equal(d2.AddDays(-3), ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, "1, 5", normal, 3))
        ' Destination 9 has no log, so the lookup falls back to ten years before today.
        Assert.Equal(Now.Date.AddYears(-10), ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 9, 1, normal))   ' no log: default

        ' Marking log 5 as an export from the last update makes it count.
        Dim start As Date = Now.Date.AddDays(-30)
        ' Expects exactly one row to be affected, for log 5. Afterwards log 5 counts as an export
        ' from the last update (checked at 88) and holds the given start time (checked at 89).
        Assert.Equal(1, ExportDataMySQL.UpdateStartTimeFromLastUpdateDateInTransferLog(db.DBUtil, db.Conn, 5, 1, "1", 1, pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(start)))
        ' Log 5, three days back, now beats log 1, twenty days back.
        Assert.Equal(Now.Date.AddDays(-3), ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, 1, normal))
        Assert.Equal(start, CDate(db.Scalar("Select CriteriaStartTime From TransferDataLog Where LogID = 5")))

        ' Centralize and sync modes count only exports that were imported.
        db.Exec("Insert INTO TransferDataLogForCentralize(LogID, DataType, FromShopID, DestinationShopID, ExportDateTime, ImportDateTime) VALUES " &
                "(1, 1, 1, 2, '2024-03-01 08:00', '2024-03-01 09:00'), (2, 1, 1, 2, '2024-03-05 08:00', NULL)")
        ' Centralize log 2 has no ImportDateTime and is ignored. The result is log 1's
        ' ExportDateTime (08:00), not its import time (09:00).
        Assert.Equal(#3/1/2024 8:00:00 AM#, ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, 1, ManageDataTypeMode.CentralizeMode))
        db.Exec("Insert INTO TransferSyncDataLog(SyncID, FromShopID, DestinationShopID, ExportDateTime, ImportDateTime) VALUES " &
                "('S1', 1, 2, '2024-04-01 10:00', '2024-04-01 11:00'), ('S2', 1, 2, '2024-04-09 10:00', NULL), ('S3', 1, 2, '2024-04-20 10:00', NOW()); " &
                "Insert INTO TransferSyncDataLogDetail(SyncID, DataType) VALUES ('S1', 1), ('S2', 1), ('S3', 5)")
        ' S2 was never imported, and S3 was imported but its detail has only data type 5, so S1's
        ' export time is returned.
        Assert.Equal(#4/1/2024 10:00:00 AM#, ExportDataMySQL.GetLastestTransferDataDate(db.DBUtil, db.Conn, 1, 2, 1, ManageDataTypeMode.TransferSyncDataBetweenDBMode))
    End Sub

    <Fact>
    Public Sub TransferLogHeaderIsTaggedByProgramAndComputer()
        db.Exec("Delete From TransferDataLog; Delete From ProductLevel; Delete From TransferDataLogForAutoExportToHQ")
        ' ProductLevel rows 1 and 2 give each shop its DatabaseName, which the header picks up by
        ' joining on a shop.
        db.Exec("Insert INTO ProductLevel(ProductLevelID, DatabaseName) VALUES (1, 'hq_db'), (2, 'shop2_db'); " &
                "Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID) VALUES (7, 1, 1, 1, 2), (8, 1, 1, 1, 2)")
        ' Builds a fresh DataSet on each call and returns the TransferLogDetailForExport table
        ' that the export adds to it.
        Dim header = Function(logID As Integer, dataType As Integer, fromShop As Integer, comID As Integer, pf As ProgramFor, mode As ManageDataTypeMode) _
            ExportDataMySQL.ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, logID, dataType, fromShop, comID, pf, mode).Tables("TransferLogDetailForExport")

        Dim dt As DataTable = header(7, 1, 1, 0, ProgramFor.HeadQuarter, ManageDataTypeMode.NormalMode)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(7, CInt(dt.Rows(0)("LogID")))
        ' HeadQuarter with computer 0 tags the header "HQ2B".
        Assert.Equal("HQ2B", dt.Rows(0)("ExportType"))
        Assert.Equal("shop2_db", dt.Rows(0)("DatabaseName"))   ' joined on the destination shop
        Assert.Equal("B2HQ", header(7, 1, 1, 0, ProgramFor.Branch, ManageDataTypeMode.NormalMode).Rows(0)("ExportType"))
        dt = header(7, 1, 1, 5, ProgramFor.Branch, ManageDataTypeMode.NormalMode)   ' from a terminal: joined on the source shop
        ' Computer 5 under Branch tags "T2B", where computer 0 under Branch gives "B2HQ".
        Assert.Equal("T2B", dt.Rows(0)("ExportType"))
        Assert.Equal("hq_db", dt.Rows(0)("DatabaseName"))
        ' Data type 3 does not match log 7's data type 1, so the header table has no row.
        Assert.Equal(0, header(7, 3, 1, 0, ProgramFor.HeadQuarter, ManageDataTypeMode.NormalMode).Rows.Count)   ' other data type

        ' Auto export to HQ: a constant StaffID.
        db.Exec("Insert INTO TransferDataLogForAutoExportToHQ(LogID, FromShopID, DestinationShopID, ExportDateTime, DataType) VALUES (9, 2, 1, NOW(), 12)")
        ' In AutoExportToHQ mode, the header comes from TransferDataLogForAutoExportToHQ log 9,
        ' sent from shop 2 to shop 1.
        dt = header(9, 12, 2, 0, ProgramFor.Branch, ManageDataTypeMode.AutoExportToHQ)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(-1, CInt(dt.Rows(0)("StaffID")))
        ' The DatabaseName is that of shop 1, the destination in this mode.
        Assert.Equal("hq_db", dt.Rows(0)("DatabaseName"))
    End Sub
End Class
