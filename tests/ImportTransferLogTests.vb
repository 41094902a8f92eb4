''' <summary>
''' Record an import in the transfer logs (import-side bookkeeping).
''' </summary>
Public Class ImportTransferLogTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Shared database fixture; each test empties the log tables it compares.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>
    ''' Formats each log as slash-separated fields, ordered by GroupType then LogID. A NULL BatchID
    ''' or CriteriaEndTime shows as '-', and other NULLs, such as a missing DestinationShopID or
    ''' StaffID, show as empty fields. For example, "7/1/4/2///1/-/-".
    ''' </summary>
    Private Function LogRows() As String
        Dim dt As DataTable = db.List("Select LogID, GroupType, DataType, FromShopID, DestinationShopID, StaffID, ResultCode, " &
            "IfNull(BatchID, '-') BatchID, IfNull(CriteriaEndTime, '-') EndTime From TransferDataLog Order by GroupType, LogID, DataType, FromShopID")
        Dim parts As New List(Of String)
        For Each r As DataRow In dt.Rows
            parts.Add(String.Join("/", r("LogID"), r("GroupType"), r("DataType"), r("FromShopID"), r("DestinationShopID"), r("StaffID"), r("ResultCode"), r("BatchID"), r("EndTime")))
        Next
        Return String.Join(" ", parts)
    End Function

    <Fact>
    Public Sub UpdateImportLog_RewritesExportLogAndAddsImportLog()
        ' The temp table name carries the login computer ID; the test creates the table with
        ' ToShopID in place of DestinationShopID.
        Dim temp As String = "TransferLogTempForImport" & GlobalVariable.LoginComputerID
        db.Exec("Delete From TransferDataLog; Drop Table If Exists " & temp & "; Create Table " & temp &
                " (LogID int, GroupType int, DataType int, FromShopID int, ToShopID int, ResultCode int);" &
                "Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, ResultCode) VALUES (7, 1, 3, 2, 1), (4, 2, 3, 2, 2), (7, 1, 4, 2, 1)")
        Dim header As New DataTable("TransferLogDetailForExport")
        For Each c As String In {"LogID", "GroupType", "DataType", "FromShopID", "DestinationShopID", "StaffID", "IsFromLastUpdate", "ResultCode"}
            header.Columns.Add(c, GetType(Integer))
        Next
        header.Columns.Add("FileName", GetType(String))
        For Each c As String In {"LogDateTime", "CriteriaStartTime", "CriteriaEndTime"}
            header.Columns.Add(c, GetType(Date))
        Next
        Dim exported As Date = Now.AddDays(-1).Date
        ' The received export header is log 7, data type 3, from shop 2 to shop 5, staff 9, result
        ' 1, with an export time one day back, a start seven days earlier and no end time.
        header.Rows.Add(7, 1, 3, 2, 5, 9, 0, 1, "Export_2_5.zip", exported, exported.AddDays(-7), DBNull.Value)

        Dim importTime As Date
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' Reads the server time inside the transaction; the same value is written as the
            ' import time and checked at 299.
            importTime = ImportDataMySQL.GetServerCurrentDateTime(db.DBUtil, db.Conn, tr)
            Dim importTimeSQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(importTime)
            ImportDataMySQL.UpdateImportLogAndInsertExportLog(db.DBUtil, db.Conn, tr, header, 15, importTimeSQL)
            ' The cloned header has no rows, and the call returns 0.
            Assert.Equal(0, ImportDataMySQL.UpdateImportLogAndInsertExportLog(db.DBUtil, db.Conn, tr, header.Clone(), 15, importTimeSQL))
            tr.Commit()
        End Using

        ' The export row comes back as received with the import result; the import row gets the next LogID of the shop.
        Assert.Equal("7/1/3/2/5/9/2/-/- 7/1/4/2///1/-/- 4/2/3/2///2/-/- 8/2/3/2/5/15/2/-/-", LogRows())
        ' The export row keeps the LogDateTime that was received in the header.
        Assert.Equal(exported, CDate(db.Scalar("Select LogDateTime From TransferDataLog Where GroupType = 1 AND DataType = 3")))
        Assert.Equal(exported.AddDays(-7), CDate(db.Scalar("Select CriteriaStartTime From TransferDataLog Where LogID = 8")))
        Assert.Equal(importTime, CDate(db.Scalar("Select LogDateTime From TransferDataLog Where LogID = 8")))
        ' The temp table holds the header row as received, including its result 1, with the
        ' destination in ToShopID.
        Assert.Equal("7,1,3,2,5,1", CStr(db.Scalar("Select Concat_WS(',', LogID, GroupType, DataType, FromShopID, ToShopID, ResultCode) From " & temp)))

        ' A batch log keeps its BatchID and BatchShopID.
        header.Columns.Add("BatchID", GetType(Integer))
        header.Columns.Add("BatchShopID", GetType(Integer))
        header.Rows(0)("BatchID") = 3
        header.Rows(0)("BatchShopID") = 2
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' "Now()" goes in as SQL text where a formatted literal was passed before, so the time
            ' argument is placed into the statement as-is.
            ImportDataMySQL.UpdateImportLogAndInsertExportLog(db.DBUtil, db.Conn, tr, header, 15, "Now()")
            tr.Commit()
        End Using
        ' The rewritten export row 7 and the new import row 9, which follows 8, both carry BatchID
        ' 3.
        Assert.Equal("3,3", CStr(db.Scalar("Select Group_Concat(BatchID) From TransferDataLog Where LogID IN (7, 9) AND DataType = 3")))
        ' Drops the temp table so that a later run can recreate it.
        db.Exec("Drop Table " & temp)
    End Sub

    <Fact>
    Public Sub BatchDetailRowsAreReplacedPerBatch()
        db.Exec("Delete From TransferDataLogBatchDetail; Delete From TransferDataLogBatchFileDetail; Insert INTO TransferDataLogBatchDetail(BatchID, ShopID) " &
                "VALUES (3, 2), (3, 2), (5, 2); Insert INTO TransferDataLogBatchFileDetail(BatchID, BatchShopID) VALUES (3, 2), (5, 2)")
        Dim ds As New DataSet
        ' The DataSet tables are named after the database tables, and their rows give the received
        ' batch 3 twice (once per table) and batch 4 once.
        ds.Tables.Add("TransferDataLogBatchDetail").Merge(db.Shape("TransferDataLogBatchDetail", New Object() {"BatchID", 3, "ShopID", 2}, New Object() {"BatchID", 4, "ShopID", 2}))
        ds.Tables.Add("TransferDataLogBatchFileDetail").Merge(db.Shape("TransferDataLogBatchFileDetail", New Object() {"BatchID", 3, "BatchShopID", 2}))
        Assert.True(UpdateTransferBatchDetailDataSet(db.Conn, "", ds, 0, False, ""))
        ' Batch 3 is replaced by its received row, 4 is added, 5 is not touched.
        Assert.Equal("3-2,4-2,5-2", db.KeysOf("Select BatchID, ShopID From TransferDataLogBatchDetail Order by BatchID", "BatchID", "ShopID"))
        ' Batch 4 was received only for the detail table, so the file-detail table gets no row for
        ' it.
        Assert.Equal("3-2,5-2", db.KeysOf("Select BatchID, BatchShopID From TransferDataLogBatchFileDetail Order by BatchID", "BatchID", "BatchShopID"))
    End Sub

    <Fact>
    Public Sub UpdateImportLogStatus_SetsResultAndTimeOfEachLoggedExport()
        ' The two logs with LogID 2 differ only in FromShopID.
        db.Exec("Delete From TransferDataLog; Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, ResultCode) " &
                "VALUES (1, 1, 3, 2, 1), (2, 1, 3, 2, 1), (2, 1, 3, 8, 1)")
        Dim dtLog As New DataTable("TransferLogDetailForExport")
        For Each c As String In {"LogID", "GroupType", "DataType", "FromShopID", "ResultCode"}
            dtLog.Columns.Add(c, GetType(Integer))
        Next
        dtLog.Rows.Add(1, 1, 3, 2, 2)
        dtLog.Rows.Add(2, 1, 3, 2, 99)
        Dim updated As Date = Now.AddDays(-2).Date.AddHours(8)
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateImportLogStatus(db.DBUtil, db.Conn, tr, dtLog, pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(updated))
            tr.Commit()
        End Using
        ' The shop 8 row keeps result 1, so FromShopID is part of the match as well as LogID.
        Assert.Equal("1/1/3/2///2/-/- 2/1/3/2///99/-/- 2/1/3/8///1/-/-", LogRows())
        Dim dates As DataTable = db.List("Select UpdateDate From TransferDataLog Where UpdateDate Is Not Null")
        Assert.Equal(2, dates.Rows.Count)
        ' Exactly the two matched rows carry the given update time.
        Assert.All(dates.Select(), Sub(r) Assert.Equal(updated, CDate(r(0))))

        ' Both overloads of the server clock agree with the database.
        Dim serverNow As Date = CDate(db.Scalar("Select Now()"))
        ' This overload takes no transaction; it is allowed five seconds of drift from the
        ' server's Now().
        Assert.InRange(ImportDataMySQL.GetServerCurrentDateTime(db.DBUtil, db.Conn), serverNow.AddSeconds(-5), serverNow.AddSeconds(5))
    End Sub

End Class
