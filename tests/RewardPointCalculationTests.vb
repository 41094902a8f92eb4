Imports System.Linq

''' <summary>
''' Reward points of members (summary from history, queued recalculation, offline members).
''' </summary>
Public Class RewardPointCalculationTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        ' xUnit builds a new instance of the class for each test. This constructor therefore
        ' empties the reward, member, transaction and property tables before every test, even
        ' though the database fixture is shared.
        db.Exec("Delete From RewardPointHistory; Delete From RewardPointSummary; Delete From RewardPointHistoryBackupLog; " &
                "Delete From RewardPointCalculateMember; Delete From RewardPointCalculateMemberCurrentAccess; " &
                "Delete From Members; Delete From OrderTransaction; Delete From ProgramProperty; Delete From ProgramPropertyValue")
    End Sub

    Private Sub AddHistory()
        ' Member 1 has 10 and -3 (net 7), one row with a real InsertAtHQDateTime and one with a
        ' zero date. Member 2 has 7.5 with both dates NULL, and member 3 has 100. The tests below
        ' rely on these sums and date cases.
        db.Exec("Insert INTO RewardPointHistory(HistoryComputerID, HistoryID, MemberID, TotalPoint, PointType, PointDate, HistoryDateTime, InsertAtHQDateTime) VALUES " &
                "(1, 'A1', 1, 10, 1, '2024-01-05', '2024-01-05 10:00:00', '2024-01-06 08:00:00'), " &
                "(1, 'A2', 1, -3, 3, '2024-02-01', '2024-02-01 09:00:00', '0000-00-00 00:00:00'), " &
                "(2, 'B1', 2, 7.5, 1, '2024-01-10', NULL, NULL), " &
                "(2, 'C1', 3, 100, 1, '2024-01-10', '2024-01-10 00:00:00', '2024-01-10 00:00:00')")
    End Sub

    Private Function Summary(ByVal memberID As Integer, ByVal column As String) As Object
        ' The column name and member ID are concatenated straight into the SQL. When a member has
        ' no summary row the result is Nothing, which the tests check with Assert.Null.
        Return db.Scalar("Select " & column & " From RewardPointSummary Where MemberID = " & memberID)
    End Function

    <Fact>
    Public Sub CalculateCurrentTotalRedeemPoint_RebuildsSummaryOfReceivedMembersFromHistory()
        AddHistory()
        db.Exec("Insert INTO RewardPointSummary(MemberID, TotalPoint) VALUES (1, 999), (3, 1), (4, 50)")
        ' Only MemberID is filled in. Member 1 is listed twice, yet its summary is expected to be
        ' the plain history sum of 7.
        Dim received As DataTable = db.Shape("RewardPointHistory", {"MemberID", 1}, {"MemberID", 2}, {"MemberID", 1}, {"MemberID", 4})

        ' The update date is passed as a quoted SQL literal, so it goes into the statement text as
        ' given. Other tests pass the bare word NULL instead.
        Dim result As Integer = ImportDataMySQL.CalculateCurrentTotalRedeemPoint(db.DBUtil, db.Conn, Nothing, received, 5, "'2024-03-01 00:00:00'")

        Assert.Equal(0, result)
        ' The stored 999 is not added to: it is rebuilt from history as 10 + (-3) = 7.
        Assert.Equal(7D, CDec(Summary(1, "TotalPoint")))
        ' The zero InsertAtHQDateTime took the row's HistoryDateTime, which is then the latest one.
        Assert.Equal(New Date(2024, 2, 1, 9, 0, 0), CDate(Summary(1, "UpdateDate")))
        ' Besides the summary date, the zero InsertAtHQDateTime in history itself is overwritten
        ' with that row's HistoryDateTime.
        Assert.Equal(New Date(2024, 2, 1, 9, 0, 0), CDate(db.Scalar("Select InsertAtHQDateTime From RewardPointHistory Where HistoryID = 'A2'")))
        ' No InsertAtHQDateTime at all: the caller's update date is written.
        Assert.Equal(7.5D, CDec(Summary(2, "TotalPoint")))
        Assert.Equal(New Date(2024, 3, 1), CDate(Summary(2, "UpdateDate")))
        ' A member without history loses its summary; a member not received keeps its own.
        Assert.Null(Summary(4, "TotalPoint"))
        Assert.Equal(1D, CDec(Summary(3, "TotalPoint")))
        Assert.Equal(3L, CLng(db.Scalar("Select Count(*) From RewardPointSummary")))
    End Sub

    <Fact>
    Public Sub CalculateCurrentTotalRedeemPoint_SumsFromLastTransferPointDate_EmptyTableDoesNothing()
        AddHistory()
        db.Exec("Insert INTO RewardPointSummary(MemberID, TotalPoint) VALUES (2, 40)")

        ' An empty received table returns 0 and leaves member 2's stored 40 unchanged.
        Assert.Equal(0, ImportDataMySQL.CalculateCurrentTotalRedeemPoint(db.DBUtil, db.Conn, Nothing, db.Shape("RewardPointHistory"), 5, "NULL"))
        Assert.Equal(40D, CDec(Summary(2, "TotalPoint")))

        ' Two backup-log dates are inserted. The later one, 2024-01-31, is the cutoff the next
        ' call must use.
        db.Exec("Insert INTO RewardPointHistoryBackupLog(TransferPointDate) VALUES ('2023-12-01 00:00:00'), ('2024-01-31 00:00:00')")
        ' This overload takes the member IDs as a comma-separated string rather than as a table.
        ImportDataMySQL.CalculateCurrentTotalRedeemPoint(db.DBUtil, db.Conn, Nothing, "1, 2", "NULL")

        ' Only points dated on or after the latest transfer date count; member 2 has none left.
        Assert.Equal(-3D, CDec(Summary(1, "TotalPoint")))
        ' Member 1's A1 (2024-01-05) falls before the cutoff, leaving only -3. Member 2's only
        ' row, B1 (2024-01-10), also falls before it, so the summary row is removed rather than
        ' set to 0.
        Assert.Null(Summary(2, "TotalPoint"))
    End Sub

    <Fact>
    Public Sub QueueFunctions_QueuedMembersAreCalculatedOnceAndRemoved()
        AddHistory()
        ' One transaction covers the whole queue cycle and is committed only after the access row
        ' is closed.
        Dim tran As MySqlTransaction = db.Conn.BeginTransaction()
        ImportDataMySQL.RewardPoint_InsertRewardPointCalculateMember(db.DBUtil, db.Conn, tran, db.Shape("RewardPointHistory", {"MemberID", 1}, {"MemberID", 2}, {"MemberID", 1}))
        Assert.Equal(0, ImportDataMySQL.RewardPoint_InsertRewardPointCalculateMember(db.DBUtil, db.Conn, tran, db.Shape("RewardPointHistory")))
        ' The queue keeps one row per received row: members 1, 2 and 1 give three rows, not two.
        Dim queue As DataTable = ImportDataMySQL.RewardPoint_GetRewardPointCalculateMember(db.DBUtil, db.Conn, tran)
        Assert.Equal(3, queue.Rows.Count)
        Assert.All(queue.Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal(0, CInt(r("AlreadyCalculate"))))

        ' As the import does it: mark the access row, mark, calculate and delete the queued members.
        Assert.Equal(0, ImportDataMySQL.RewardPoint_GetRewardPointCurrentAccess(db.DBUtil, db.Conn, tran).Rows.Count)
        ImportDataMySQL.RewardPoint_InsertRewardPointCurrentAccess(db.DBUtil, db.Conn, tran, 1, "'2024-03-01 10:00:00'")
        ' The IDs come straight from the queue, here "1, 2, 1". The same string is then used to
        ' mark, calculate and delete, so all three steps act on the same members.
        Dim memberIDs As String = String.Join(", ", queue.Rows.Cast(Of DataRow)().Select(Function(r) r("MemberID").ToString()))
        Assert.Equal(3, ImportDataMySQL.RewardPoint_SetCalculateForRewardPointCalculateMember(db.DBUtil, db.Conn, tran, memberIDs))
        ' A member queued by another import meanwhile is not part of this run.
        ImportDataMySQL.RewardPoint_InsertRewardPointCalculateMember(db.DBUtil, db.Conn, tran, db.Shape("RewardPointHistory", {"MemberID", 3}))
        ImportDataMySQL.CalculateCurrentTotalRedeemPoint(db.DBUtil, db.Conn, tran, memberIDs, "'2024-03-01 10:00:00'")
        ' The delete removes the three rows marked above and leaves member 3's unmarked row.
        Assert.Equal(3, ImportDataMySQL.RewardPoint_DeleteAlreadyCalculateMember(db.DBUtil, db.Conn, tran, memberIDs))
        ' The access row inserted with 1 at 10:00 is set back to 0 with the finishing time of
        ' 10:05.
        ImportDataMySQL.RewardPoint_UpdateRewardPointCurrentAccess(db.DBUtil, db.Conn, tran, 0, "'2024-03-01 10:05:00'")
        tran.Commit()

        Assert.Equal(7D, CDec(Summary(1, "TotalPoint")))
        Assert.Equal(7.5D, CDec(Summary(2, "TotalPoint")))
        ' Member 3's history sums to 100, but it gets no summary because it was not in memberIDs.
        Assert.Null(Summary(3, "TotalPoint"))
        queue = db.List("Select MemberID, AlreadyCalculate From RewardPointCalculateMember")
        Assert.Equal(1, queue.Rows.Count)
        Assert.Equal(3, CInt(queue.Rows(0)("MemberID")))
        Dim access As DataTable = db.List("Select IsCalculate, CalculateTime From RewardPointCalculateMemberCurrentAccess")
        Assert.Equal(1, access.Rows.Count)
        Assert.Equal(0, CInt(access.Rows(0)("IsCalculate")))
        Assert.Equal(New Date(2024, 3, 1, 10, 5, 0), CDate(access.Rows(0)("CalculateTime")))
    End Sub

    <Fact>
    Public Sub UpdateCurrentTotalRedeemPoint_AddsPointsOrInsertsMember_EmptyTableDoesNothing()
        db.Exec("Insert INTO RewardPointSummary(MemberID, TotalPoint, UpdateDate) VALUES (1, 10, '2024-01-01 00:00:00')")
        ' An empty received table returns 0 and changes nothing.
        Assert.Equal(0, ImportDataMySQL.UpdateCurrentTotalRedeemPoint(db.DBUtil, db.Conn, Nothing, db.Shape("RewardPointHistory"), "'2024-04-01 00:00:00'"))
        Assert.Equal(10D, CDec(Summary(1, "TotalPoint")))

        ' Unlike the rebuild above, received points are added onto the stored total: 10 + 5.5 =
        ' 15.5, and the UpdateDate becomes the caller's date. Member 6 has no summary yet and gets
        ' a new row of 2.25.
        ImportDataMySQL.UpdateCurrentTotalRedeemPoint(db.DBUtil, db.Conn, Nothing,
            db.Shape("RewardPointHistory", {"MemberID", 1, "TotalPoint", 5.5D}, {"MemberID", 6, "TotalPoint", 2.25D}), "'2024-04-01 00:00:00'")

        Assert.Equal(15.5D, CDec(Summary(1, "TotalPoint")))
        Assert.Equal(New Date(2024, 4, 1), CDate(Summary(1, "UpdateDate")))
        Assert.Equal(2.25D, CDec(Summary(6, "TotalPoint")))
    End Sub

    <Fact>
    Public Sub CheckAndRemoveRewardPointHistory_DropsRowsNotNewerThanDatabase()
        db.Exec("Insert INTO RewardPointHistory(HistoryComputerID, HistoryID, MemberID, TotalPoint, HistoryDateTime) VALUES " &
                "(1, 'H1', 1, 1, '2024-01-10 10:00:00'), (1, 'H2', 1, 1, '2024-01-10 10:00:00'), (2, 'H1', 1, 1, '2024-01-10 10:00:00'), (1, 'O''1', 1, 1, '2024-01-10 10:00:00')")
        ' Trace against the stored 2024-01-10 10:00: 1/H1 is older and dropped, and 1/H2 is newer
        ' and kept. 2/H1 has no date and is dropped, and 1/O'1 is equal, so not newer, and
        ' dropped. 3/H1 has no stored row and is kept.
        Dim received As DataTable = db.Shape("RewardPointHistory",
            {"HistoryComputerID", 1, "HistoryID", "H1", "HistoryDateTime", New Date(2024, 1, 9)},
            {"HistoryComputerID", 1, "HistoryID", "H2", "HistoryDateTime", New Date(2024, 1, 11)},
            {"HistoryComputerID", 2, "HistoryID", "H1", "HistoryDateTime", DBNull.Value},
            {"HistoryComputerID", 1, "HistoryID", "O'1", "HistoryDateTime", New Date(2024, 1, 10, 10, 0, 0)},
            {"HistoryComputerID", 3, "HistoryID", "H1", "HistoryDateTime", New Date(2024, 1, 1)})

        ' The received table is changed in place. No new table is returned.
        ImportDataMySQL.CheckAndRemoveRewardPointHistoryDataThatNotToBeUpdate(db.DBUtil, db.Conn, Nothing, received, 5)

        Dim kept As String = String.Join(" ", received.Rows.Cast(Of DataRow)().Select(Function(r) r("HistoryComputerID") & "/" & r("HistoryID")))
        Assert.Equal("1/H2 3/H1", kept)
        ' No work table named UpdateRewardHistory... may be left in the schema afterwards.
        Assert.Equal(0L, CLng(db.Scalar("Select Count(*) From information_schema.tables Where table_schema = Database() AND table_name Like 'UpdateRewardHistory%'")))

        Dim empty As DataTable = db.Shape("RewardPointHistory")
        ImportDataMySQL.CheckAndRemoveRewardPointHistoryDataThatNotToBeUpdate(db.DBUtil, db.Conn, Nothing, empty, 5)
        Assert.Equal(0, empty.Rows.Count)
    End Sub

    <Fact>
    Public Sub OfflineMembers_AreMappedToMemberIDsAndWrittenToHistoryAndTransactions()
        ' M002 exists but is flagged Deleted, and MX does not exist at all.
        db.Exec("Insert INTO Members(MemberID, MemberCode, Deleted) VALUES (10, 'M001', 0), (11, 'M002', 1), (12, 'M003', 0)")
        db.Exec("Insert INTO OrderTransaction(TransactionID, ComputerID, MemberDiscountID) VALUES (100, 1, 0), (100, 2, 0), (102, 1, 0)")
        db.Exec("Insert INTO RewardPointHistory(HistoryComputerID, HistoryID, TransactionID, ComputerID, MemberID, PointType, AlreadyExportToHQ) VALUES " &
                "(1, 'P1', 100, 1, 0, 1, 1), (1, 'P2', 100, 1, 0, 3, 1), (1, 'P3', 102, 1, 0, 2, 1)")
        Dim offline As DataTable = db.Shape("RewardPointTransactionOfflineMember",
            {"TransactionID", 100, "ComputerID", 1, "MemberCode", "M001", "RewardPointHistoryID", "P1"},
            {"TransactionID", 101, "ComputerID", 1, "MemberCode", "MX", "RewardPointHistoryID", "P9"},
            {"TransactionID", 103, "ComputerID", 2, "MemberCode", "M002", "RewardPointHistoryID", "P8"},
            {"TransactionID", 102, "ComputerID", 1, "MemberCode", "M003", "RewardPointHistoryID", "P3"})
        Dim importTime As New Date(2024, 5, 1, 12, 0, 0)

        ImportDataMySQL.OfflineMember_CheckExistMemberForOfflineMemberDataTable(db.DBUtil, db.Conn, Nothing, offline, 5, importTime)

        ' Rows whose member code matches a live member (M001 and M003) get status 2 and that
        ' member's ID. The unknown MX and the deleted M002 get 99.
        Assert.Equal({2, 99, 99, 2}, offline.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("CalculateRewardStatus"))).ToArray())
        Assert.Equal(10, CInt(offline.Rows(0)("ForMemberID")))
        Assert.Equal(12, CInt(offline.Rows(3)("ForMemberID")))
        ' Every row, matched or not, is stamped with the given import time and AlreadyExportToHQ
        ' 1.
        Assert.All(offline.Rows.Cast(Of DataRow)(), Sub(r)
                                                          Assert.Equal(importTime, CDate(r("InsertAtHQDateTime")))
                                                          Assert.Equal(1, CInt(r("AlreadyExportToHQ")))
                                                      End Sub)
        Assert.Equal(0L, CLng(db.Scalar("Select Count(*) From information_schema.tables Where table_schema = Database() AND table_name Like 'OffLineMember_MemberData%'")))

        ' OrderTransaction is in the table list: its member is set too; PointType 3 stays as it is.
        ImportDataMySQL.OfflineMember_UpdateMemberIDInRewardHistoryAndOrderTransaction(db.DBUtil, db.Conn, Nothing, 100, 1, 10, True, db.List("Show Table Status"))
        ' No OrderTransaction in the table list: only the history is updated, AlreadyExportToHQ kept.
        ImportDataMySQL.OfflineMember_UpdateMemberIDInRewardHistoryAndOrderTransaction(db.DBUtil, db.Conn, Nothing, 102, 1, 12, False, New DataTable)

        Dim history As DataTable = db.List("Select HistoryID, MemberID, AlreadyExportToHQ From RewardPointHistory Order By HistoryID")
        ' P1 was updated with True and a table list that contains OrderTransaction, and its
        ' AlreadyExportToHQ drops to 0. P3 was updated with False and an empty list, and keeps 1.
        ' Transaction 102/1 also keeps member 0.
        Assert.Equal("P1:10:0 P2:0:1 P3:12:1", String.Join(" ", history.Rows.Cast(Of DataRow)().Select(Function(r) r(0) & ":" & r(1) & ":" & r(2))))
        Dim trans As DataTable = db.List("Select TransactionID, ComputerID, MemberDiscountID From OrderTransaction Order By TransactionID, ComputerID")
        Assert.Equal("100/1:10 100/2:0 102/1:0", String.Join(" ", trans.Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "/" & r(1) & ":" & r(2))))
    End Sub

    <Fact>
    Public Sub FeatureSwitches_ReadQueueAndSkipSettings()
        ' The queue switch is off until ProgramPropertyValue has the row (7, 3, 1) with value 1.
        Assert.False(ImportDataMySQL.IsCalculateRewardPointFromRewardCalculateMember(db.DBUtil, db.Conn, Nothing))
        db.Exec("Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (7, 3, 1, 1)")
        Assert.True(ImportDataMySQL.IsCalculateRewardPointFromRewardCalculateMember(db.DBUtil, db.Conn, Nothing))

        ' Property 137 must exist in ProgramProperty and not be deleted. Its KeyID rows are what
        ' the skip check reads.
        db.Exec("Insert INTO ProgramProperty(ProgramTypeID, PropertyID, Deleted) VALUES (1, 137, 0)")
        db.Exec("Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1, 137, 3, 2), (1, 137, 4, 1)")
        ' The argument is matched against KeyID. Key 3 holds 2 and skips, key 4 holds 1 and does
        ' not, and key 5 has no row and does not.
        Assert.True(ImportDataMySQL.IsSkipCalculateRewardPointFromRewardPointHistory(db.DBUtil, db.Conn, Nothing, 3))
        Assert.False(ImportDataMySQL.IsSkipCalculateRewardPointFromRewardPointHistory(db.DBUtil, db.Conn, Nothing, 4))
        Assert.False(ImportDataMySQL.IsSkipCalculateRewardPointFromRewardPointHistory(db.DBUtil, db.Conn, Nothing, 5))
    End Sub


    <Fact>
    Public Sub FractionalPointsUnderACommaCulture_AndWorkTablesKeepTheCallersTransaction()
        AddHistory()
        ' The 7.5 must still be stored as 7.5 when the calculation runs inside InCommaCulture.
        InCommaCulture(Sub() ImportDataMySQL.CalculateCurrentTotalRedeemPoint(db.DBUtil, db.Conn, Nothing, "2", "NULL"))
        Assert.Equal(7.5D, CDec(Summary(2, "TotalPoint")))
        Dim history As DataTable = db.Shape("RewardPointHistory", {"HistoryComputerID", 1, "HistoryID", "H9", "HistoryDateTime", Now})
        ' Both methods that build work tables are given the test's own transaction tr, and
        ' db.RolledBack must report True for each.
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CheckAndRemoveRewardPointHistoryDataThatNotToBeUpdate(db.DBUtil, db.Conn, tr, history, 5)))
        Dim offline As DataTable = db.Shape("RewardPointTransactionOfflineMember", {"TransactionID", 1, "ComputerID", 1, "MemberCode", "M", "RewardPointHistoryID", "P"})
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.OfflineMember_CheckExistMemberForOfflineMemberDataTable(db.DBUtil, db.Conn, tr, offline, 5, Now)))
    End Sub
End Class
