' The sync-data round trip (queue, export, success log) and the e-voucher sync log (export, apply at HQ, acknowledge).
Public Class SyncDataTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    ' The caller's export key: the time as ddMMyyyyHHmmss.
    Private Const ExportKey As String = "15032024080000"

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub FillSyncQueue()
        ' Level 3 queues sync IDs 1, 2 and 5 unsynced, with types 1, 3 and 1. ID 3 is already
        ' synced, and ID 4 belongs to level 4. The SyncDataForExport row under the same key is a
        ' stale entry for ID 3.
        db.Exec("DELETE FROM SyncDataLogFront; DELETE FROM SyncDataLog; DELETE FROM SyncDataForExport;" &
                "INSERT INTO SyncDataLogFront (SyncID, ProductLevelID, SyncSuccess, SyncType, KeyID1) VALUES " &
                "('1',3,0,1,501), ('2',3,0,3,502), ('3',3,1,1,503), ('4',4,0,1,504), ('5',3,0,1,505);" &
                "INSERT INTO SyncDataForExport (ExportID, SyncID, ProductLevelID, SyncType) VALUES ('" & ExportKey & "', '3', 3, 2)")
    End Sub

    <Fact>
    Public Sub SyncData_ExportSyncData_MarksTheShopsQueuedRowsWithTheKey()
        FillSyncQueue()
        Dim syncTypes As New DataTable
        ' Shop 3 selects level 3's queue. syncTypes comes back holding the distinct types of the
        ' exported rows, so types 1, 3, 1 collapse to two rows.
        Dim ds As DataSet = ExportDataMySQL.SyncData_ExportSyncData(db.DBUtil, db.Conn, ExportKey, New DataSet, 3, syncTypes)

        ' Sorting the view and copying it with ToTable makes the assertion independent of the
        ' order the export returns rows in.
        ds.Tables("SyncDataLogFront").DefaultView.Sort = "SyncID"
        Assert.Equal("1-501,2-502,5-505", Keys(ds.Tables("SyncDataLogFront").DefaultView.ToTable(), "SyncID", "KeyID1"))
        syncTypes.DefaultView.Sort = "SyncType"
        Assert.Equal("1,3", Keys(syncTypes.DefaultView.ToTable(), "SyncType"))
        ' The key's earlier rows were cleared first.
        Assert.Equal("1,2,5", Keys(db.List("SELECT SyncID FROM SyncDataForExport WHERE ExportID = '" & ExportKey & "' ORDER BY SyncID"), "SyncID"))

        ' A shop with nothing queued exports an empty table.
        ds = ExportDataMySQL.SyncData_ExportSyncData(db.DBUtil, db.Conn, "15032024080001", New DataSet, 6, syncTypes)
        Assert.Equal(0, ds.Tables("SyncDataLogFront").Rows.Count)
        Assert.Equal(0, syncTypes.Rows.Count)
    End Sub

    <Fact>
    Public Sub QueuedPrepaidHistory_SyncType5_IsExported()
        ' The single queued row has type 5, KeyID1 31 and KeyText H7, naming one of card 1's two
        ' history rows. Cards 1 and 2 both exist for level 3.
        db.Exec("DELETE FROM SyncDataLogFront; DELETE FROM SyncDataForExport; DELETE FROM PrepaidCardHistory; DELETE FROM PrepaidCardInfo;" &
                "INSERT INTO SyncDataLogFront (SyncID, ProductLevelID, SyncSuccess, SyncType, KeyID1, KeyText) VALUES ('1',3,0,5,31,'H7');" &
                "INSERT INTO PrepaidCardHistory (HistoryComputerID, HistoryID, CardID, ProductLevelID) VALUES (31,'H7',1,3), (31,'H8',1,3);" &
                "INSERT INTO PrepaidCardInfo (ProductLevelID, CardID) VALUES (3,1), (3,2)")
        Dim r As String = ""
        Dim ds As DataSet = GenerateDataSetForSyncData(db.Conn, 3, 1, r)
        ' Only H7 is exported, since KeyID1 and KeyText pick the history row by HistoryComputerID
        ' and HistoryID.
        Assert.Equal("31-H7", Keys(ds.Tables("PrepaidCardHistory"), "HistoryComputerID", "HistoryID"))
        ' Only card 1, the card of the exported history, comes along. Card 2 stays behind.
        Assert.Equal("3-1", Keys(ds.Tables("PrepaidCardInfo"), "ProductLevelID", "CardID"))
    End Sub

    <Fact>
    Public Sub SyncData_SetSuccessSyncDataLog_MovesTheRowsToSyncDataLog()
        FillSyncQueue()
        ' A SyncDataLog row for ID 1 already exists, and the expected log afterwards holds ID 1
        ' once.
        db.Exec("INSERT INTO SyncDataLog (SyncID, ProductLevelID) VALUES ('1', 3)")
        ' The acknowledged rows are level 3's unsynced IDs 1, 2 and 5.
        Dim acknowledged As DataTable = db.List("SELECT * FROM SyncDataLogFront WHERE ProductLevelID = 3 AND SyncSuccess = 0")

        Using tran As MySqlTransaction = db.Conn.BeginTransaction()
            ' The sync time goes in as a quoted SQL literal. DAY(SyncTime) = 10 afterwards shows
            ' this time was stored, not the later call's day 11.
            ImportDataMySQL.SyncData_SetSuccessSyncDataLog(db.DBUtil, db.Conn, tran, acknowledged, "'2024-03-10 08:00:00'")
            ' An empty table changes nothing.
            Assert.Equal(0, ImportDataMySQL.SyncData_SetSuccessSyncDataLog(db.DBUtil, db.Conn, tran, acknowledged.Clone(), "'2024-03-11 08:00:00'"))
            tran.Commit()
        End Using

        ' ID 3 (already synced) and ID 4 (level 4) were not acknowledged, so they stay in the
        ' front table.
        Assert.Equal("3,4", Keys(db.List("SELECT SyncID FROM SyncDataLogFront ORDER BY SyncID"), "SyncID"))
        Assert.Equal("1-501-1-10,2-502-1-10,5-505-1-10",
                     Keys(db.List("SELECT SyncID, KeyID1, SyncSuccess, DAY(SyncTime) AS D FROM SyncDataLog ORDER BY SyncID"), "SyncID", "KeyID1", "SyncSuccess", "D"))
    End Sub

    ''' <summary>Branch shop 3 logs five voucher events (L1..L5); L6 is already synced, L7 belongs to shop 4.</summary>
    Private Sub FillVoucherLog()
        ' The doubled quote escapes the brand name for SQL, so it is stored as Brand 'A'. Only L1
        ' has VoucherID and VShopID 1, only L5 has a NULL MemberID, SN3 is updated after every log
        ' time, and SN9 matches no voucher row.
        db.Exec("DELETE FROM Property; DELETE FROM Voucher_SyncLogFront; DELETE FROM Voucher_SyncLog; DELETE FROM Voucher_VoucherNo;" &
                "INSERT INTO Property (BrandID, BrandName) VALUES (7, 'Brand ''A''');" &
                "INSERT INTO Voucher_VoucherNo (VoucherSN, VoucherID, VShopID, VoucherStatus, UpdateDate, ShopID) VALUES " &
                "('SN1',1,1,1,'2024-01-01',0), ('SN2',2,1,1,'2024-01-01',0), ('SN3',3,1,1,'2024-04-01',0);" &
                "INSERT INTO Voucher_SyncLogFront (LogUDID, ShopID, SyncStatus, InsertDateTime, LogType, VoucherSN, TransactionID, CustomerName) VALUES " &
                "('L1',3,0,'2024-03-05 10:00',1,'SN1',100,'Ann'), ('L2',3,0,'2024-03-05 09:00',5,'SN2',101,NULL), ('L3',3,0,'2024-03-05 11:00',1,'SN3',102,'Cy')," &
                "('L4',3,0,'2024-03-05 12:00',0,'SN2',103,NULL), ('L5',3,0,'2024-03-05 13:00',1,'SN9',104,'Di'), ('L6',3,1,'2024-03-05 08:00',1,'SN1',105,'Ed')," &
                "('L7',4,0,'2024-03-05 08:00',1,'SN1',106,'Fe');" &
                "UPDATE Voucher_SyncLogFront SET VoucherID = 0, VShopID = 0, ComputerID = 11, NoSync = 0, ProcessStatus = 0, ShopCode = 'S3', MemberID = 0, CardID = 0, " &
                "ReceiptAmount = 10, UseAmount = 10; UPDATE Voucher_SyncLogFront SET VoucherID = 1, VShopID = 1 WHERE LogUDID = 'L1';" &
                "UPDATE Voucher_SyncLogFront SET MemberID = NULL WHERE LogUDID = 'L5'")
    End Sub

    ''' <summary>
    ''' SHOW TABLE STATUS serves as the table list and 3 as the shop. Only the result's
    ''' Voucher_SyncLog table is used.
    ''' </summary>
    Private Function ExportLog() As DataTable
        Return ExportDataMySQL.ExportEVoucherSyncLogSet(db.DBUtil, db.Conn, db.List("SHOW TABLE STATUS"), New DataSet, 3).Tables("Voucher_SyncLog")
    End Function

    <Fact>
    Public Sub ExportEVoucherSyncLogSet_GivesTheShopsUnsyncedLogWithTheBrand()
        FillVoucherLog()
        ' Rows come in InsertDateTime order, so L2 at 09:00 leads. L6 (synced) and L7 (shop 4) are
        ' absent, and every row carries the Property brand.
        Assert.Equal("L2-7-Brand 'A',L1-7-Brand 'A',L3-7-Brand 'A',L4-7-Brand 'A',L5-7-Brand 'A'", Keys(ExportLog(), "LogUDID", "BrandID", "BrandName"))

        ' Without a Property row the brand is 0 and ''.
        db.Exec("DELETE FROM Property")
        Assert.Equal("0-", Keys(ExportLog(), "BrandID", "BrandName").Split(","c)(0))
    End Sub

    <Fact>
    Public Sub EVoucher_SyncAndSetStatusForEVoucher_SetsVoucherStatusesFromTheLog()
        FillVoucherLog()
        ' received is both the input and, after the call, the holder of each row's sync result,
        ' which is checked below.
        Dim received As DataTable = ExportLog()
        ' L1 is already in the HQ log, and it appears there once afterwards.
        db.Exec("INSERT INTO Voucher_SyncLog (LogUDID) VALUES ('L1')")

        Using tran As MySqlTransaction = db.Conn.BeginTransaction()
            ' The expected SN1 values put shop 3 and transaction 100 into brand 7's range as 7 ×
            ' 10,000,000 + 3 = 70000003 and 70000100. SN1 goes to status 2 and SN2 to status 3.
            ImportDataMySQL.EVoucher_SyncAndSetStatusForEVoucher(db.DBUtil, db.Conn, tran, New Date(2024, 3, 10, 8, 0, 0), received)
            tran.Commit()
        End Using

        ' Activate (L1) and reserve (L2) are applied, with shop and transaction moved into the brand's range;
        ' SN3 is newer than its log row and stays.
        Assert.Equal("SN1-2-Ann-70000003-70000100-7,SN2-3--0-0-0,SN3-1--0-0-0",
                     Keys(db.List("SELECT VoucherSN, VoucherStatus, IFNULL(CustomerName, '') AS C, ShopID, IFNULL(TransactionID, 0) AS T, IFNULL(UseBrandID, 0) AS B " &
                                  "FROM Voucher_VoucherNo ORDER BY VoucherSN"), "VoucherSN", "VoucherStatus", "C", "ShopID", "T", "B"))
        ' SN2's reservation records the log's ShopCode, S3.
        Assert.Equal("S3", CStr(db.Scalar("SELECT ReserveShopCode FROM Voucher_VoucherNo WHERE VoucherSN = 'SN2'")))
        ' An unknown log type (L4) and a failing row (L5, no member) stay unsynced; an unknown voucher number is no error.
        received.DefaultView.Sort = "LogUDID"
        Assert.Equal("L1-1-1,L2-1-1,L3-1-1,L4-0-1,L5-0-1", Keys(received.DefaultView.ToTable(), "LogUDID", "SyncStatus", "NoSync"))
        ' Head quarters keeps each log row as it came, with its sync result and the brand.
        Assert.Equal("L1-1-7,L2-1-7,L3-1-7,L4-0-7,L5-0-7", Keys(db.List("SELECT LogUDID, SyncStatus, BrandID FROM Voucher_SyncLog ORDER BY LogUDID"), "LogUDID", "SyncStatus", "BrandID"))
    End Sub

    <Fact>
    Public Sub UpdateSyncStatusInEVoucherSyncLog_StoresAcknowledgedRowsAndNotesTheOthers()
        FillVoucherLog()
        ' The acknowledgement is built from the exported rows. All get NoSync 1 and the sync time,
        ' all but L4 get SyncStatus 1, and ShopID is set to the brand-range value.
        Dim ack As DataTable = ExportLog()
        For Each r As DataRow In ack.Rows
            r("NoSync") = 1
            r("SyncDateTime") = New Date(2024, 3, 10, 8, 0, 0)
            r("SyncStatus") = If(CStr(r("LogUDID")) = "L4", 0, 1)
            r("ShopID") = 70000003
        Next

        Using tran As MySqlTransaction = db.Conn.BeginTransaction()
            ' An empty clone returns "" before the real call.
            Assert.Equal("", ImportDataMySQL.UpdateSyncStatusInEVoucherSyncLog(db.DBUtil, db.Conn, tran, ack.Clone(), 3))
            ImportDataMySQL.UpdateSyncStatusInEVoucherSyncLog(db.DBUtil, db.Conn, tran, ack, 3)
            tran.Commit()
        End Using

        ' Acknowledged rows are stored as synced with the branch's own shop; L4 only gets its sync time, count and note.
        Assert.Equal("L1-1-3-1,L2-1-3-1,L3-1-3-1,L4-0-3-1,L5-1-3-1,L6-1-3-0,L7-0-4-0",
                     Keys(db.List("SELECT * FROM Voucher_SyncLogFront ORDER BY LogUDID"), "LogUDID", "SyncStatus", "ShopID", "NoSync"))
        ' L4 gets the sync time and an empty SyncNote.
        Assert.Equal(1L, CLng(db.Scalar("SELECT COUNT(*) FROM Voucher_SyncLogFront WHERE LogUDID = 'L4' AND SyncDateTime = '2024-03-10 08:00:00' AND SyncNote = ''")))
        ' No DeleteVoucherSyncLog3 table, named after shop 3, is left behind.
        Assert.Equal(0, db.List("SHOW TABLES LIKE 'DeleteVoucherSyncLog3'").Rows.Count)
    End Sub


    <Fact>
    Public Sub EVoucher_Sync_LogWithoutInsertTimeTakesTheSyncTime_AmountsKeepTheirPoint()
        FillVoucherLog()
        ' L1 loses its insert time and gets a ReceiptAmount of 12.5.
        db.Exec("UPDATE Voucher_SyncLogFront SET InsertDateTime = NULL, ReceiptAmount = 12.5 WHERE LogUDID = 'L1'")
        Dim received As DataTable = ExportLog()
        InCommaCulture(Sub() ImportDataMySQL.EVoucher_SyncAndSetStatusForEVoucher(db.DBUtil, db.Conn, Nothing, New Date(2024, 3, 10, 8, 0, 0), received))
        ' UseDate takes the sync time passed in because L1 has no insert time, and under
        ' InCommaCulture 12.5 is stored with its decimal point.
        Assert.Equal("2 12.5000 2024-03-10 08:00:00", db.Scalar("SELECT CONCAT(VoucherStatus, ' ', ReceiptAmount, ' ', UseDate) FROM Voucher_VoucherNo WHERE VoucherSN = 'SN1'"))
    End Sub
End Class
