Imports System.Linq

''' <summary>
''' Prepaid card balances (current amount from history, queued cards, history and card-number checks).
''' </summary>
Public Class PrepaidTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
        ' xUnit builds the class anew for each test, so this constructor empties the five prepaid
        ' tables before every test, and each test adds only the rows it needs.
        db.Exec("Delete From PrepaidCardInfo; Delete From PrepaidCardHistory; Delete From PrepaidCardCalculateCard; " &
                "Delete From PrepaidCardCalculateCardCurrentAccess; Delete From ValueDesign_CardNoDetail")
    End Sub

    ''' <summary>"card/level:amount" of every PrepaidCardInfo row.</summary>
    Private Function Cards() As String
        Dim dt As DataTable = db.List("Select CardID, ProductLevelID, CurrentAmountMoney From PrepaidCardInfo Order By ProductLevelID, CardID")
        ' Amounts are written with the invariant culture and at most two decimals, so 70.00 reads
        ' 70 and 12.5 stays 12.5 whatever the thread culture is.
        Return String.Join(" ", dt.Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "/" & r(1) & ":" & CDec(r(2)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)))
    End Function

    Private Function UpdateTime(ByVal cardID As Integer) As Date
        ' CDate throws on DBNull, so this is used only for cards whose update time is set.
        Return CDate(db.Scalar("Select UpdateAmountDateTime From PrepaidCardInfo Where ProductLevelID = 1 AND CardID = " & cardID))
    End Function

    Private Sub AddHistory()
        ' At level 1, card 1 sums 100 - 30 = 70 with its latest HQ time 2024-01-03 11:00, card 2
        ' has 20 and no HQ time, card 3 has 50, and card 4 has 10. Computer 2 reuses HistoryID A1
        ' for card 1 at level 2 with 999, so sums must stay apart by level.
        db.Exec("Insert INTO PrepaidCardHistory(HistoryComputerID, HistoryID, CardID, ProductLevelID, PayTypeID, Amount, InsertAtHQDateTime) VALUES " &
                "(1, 'A1', 1, 1, 1, 100, '2024-01-02 10:00:00'), (1, 'A2', 1, 1, 1, -30, '2024-01-03 11:00:00'), " &
                "(1, 'B1', 2, 1, 1, 20, NULL), (1, 'C1', 3, 1, 1, 50, '2024-01-04 00:00:00'), " &
                "(1, 'D1', 4, 1, 1, 10, '2024-01-01 00:00:00'), (2, 'A1', 1, 2, 1, 999, '2024-01-01 00:00:00')")
    End Sub

    <Fact>
    Public Sub CalculateAndUpdateCurrentTotalPrepaidAmount_SetsHistorySumAndAddsMissingCards()
        AddHistory()
        db.Exec("Insert INTO PrepaidCardInfo(ProductLevelID, CardID, CurrentAmountMoney, UpdateAmountDateTime) VALUES " &
                "(1, 1, 0, NULL), (1, 2, 5, NULL), (1, 4, 10, '2024-01-01 00:00:00')")
        Dim info As DataTable = db.Shape("PrepaidCardInfo", {"CardID", 1, "ProductLevelID", 1}, {"CardID", 2, "ProductLevelID", 1}, {"CardID", 4, "ProductLevelID", 1})
        Dim history As DataTable = db.Shape("PrepaidCardHistory", {"CardID", 1, "ProductLevelID", 1}, {"CardID", 3, "ProductLevelID", 1})

        ' Info arrives for cards 1, 2 and 4 and history for 1 and 3, so cards 1 to 4 are
        ' calculated. The last argument is SQL text, quoted, and gives the time for cards whose
        ' history has no HQ insert time.
        Dim result As Integer = ImportDataMySQL.CalculateAndUpdateCurrentTotalPrepaidAmount(db.DBUtil, db.Conn, Nothing, info, history, 5, "'2024-05-01 00:00:00'")

        Assert.Equal(0, result)
        ' Card 1 is in both tables and counted once; card 4 already had its sum; card 3 had no info row.
        Assert.Equal("1/1:70 2/1:20 3/1:50 4/1:10", Cards())
        ' Card 1 takes its latest HQ insert time, from row A2. Card 2's only row has none, so it
        ' takes the passed date.
        Assert.Equal(New Date(2024, 1, 3, 11, 0, 0), UpdateTime(1))
        Assert.Equal(New Date(2024, 5, 1), UpdateTime(2))
        ' Card 3 had no info row, so one is added with UpdateDate 2000-01-01, OldCardNo 'Add From
        ' CalculateAndUpdate' and update time 2024-01-04, its history row's HQ time.
        Dim added As DataTable = db.List("Select UpdateDate, OldCardNo, UpdateAmountDateTime From PrepaidCardInfo Where CardID = 3")
        Assert.Equal(New Date(2000, 1, 1), CDate(added.Rows(0)("UpdateDate")))
        Assert.Equal("Add From CalculateAndUpdate", CStr(added.Rows(0)("OldCardNo")))
        Assert.Equal(New Date(2024, 1, 4), CDate(added.Rows(0)("UpdateAmountDateTime")))
        ' No table whose name starts with CalculatePrepaidAmount may be left afterwards.
        Assert.Equal(0L, CLng(db.Scalar("Select Count(*) From information_schema.tables Where table_schema = Database() AND table_name Like 'CalculatePrepaidAmount%'")))

        ' Nothing received: nothing is calculated.
        db.Exec("Update PrepaidCardInfo Set CurrentAmountMoney = 0")
        ' With both received tables empty the result is 0, and every amount keeps the 0 just
        ' written.
        Assert.Equal(0, ImportDataMySQL.CalculateAndUpdateCurrentTotalPrepaidAmount(db.DBUtil, db.Conn, Nothing, db.Shape("PrepaidCardInfo"), db.Shape("PrepaidCardHistory"), 5, "NULL"))
        Assert.Equal("1/1:0 2/1:0 3/1:0 4/1:0", Cards())

        ' The fallback date may be NULL: card 2's history has no HQ insert time.
        ImportDataMySQL.CalculateAndUpdateCurrentTotalPrepaidAmount(db.DBUtil, db.Conn, Nothing, db.Shape("PrepaidCardInfo", {"CardID", 2, "ProductLevelID", 1}), db.Shape("PrepaidCardHistory"), 5, "NULL")
        ' Only card 2 is received, so only it gets its 20 back. Its update time becomes NULL
        ' because the fallback passed is the SQL text NULL.
        Assert.Equal("1/1:0 2/1:20 3/1:0 4/1:0", Cards())
        Assert.True(IsDBNull(db.Scalar("Select UpdateAmountDateTime From PrepaidCardInfo Where CardID = 2")))
    End Sub

    <Fact>
    Public Sub QueueFunctions_QueuedCardsAreCalculatedAndRemoved()
        AddHistory()
        db.Exec("Insert INTO PrepaidCardInfo(ProductLevelID, CardID, CurrentAmountMoney) VALUES (1, 1, 0), (1, 2, 0)")
        ' One transaction carries the whole queue flow and is committed only at the end.
        Dim tran As MySqlTransaction = db.Conn.BeginTransaction()
        ' No history received: nothing is queued, even with info rows.
        Assert.Equal(0, ImportDataMySQL.Prepaid_InsertPrepaidCardCalculateCard(db.DBUtil, db.Conn, tran, db.Shape("PrepaidCardInfo", {"CardID", 2, "ProductLevelID", 1}), db.Shape("PrepaidCardHistory")))
        ' Card 2 from info and cards 1 and 3 from history give three queued rows, one per card.
        ImportDataMySQL.Prepaid_InsertPrepaidCardCalculateCard(db.DBUtil, db.Conn, tran,
            db.Shape("PrepaidCardInfo", {"CardID", 2, "ProductLevelID", 1}), db.Shape("PrepaidCardHistory", {"CardID", 1, "ProductLevelID", 1}, {"CardID", 3, "ProductLevelID", 1}))
        Dim queue As DataTable = ImportDataMySQL.Prepaid_GetPrepaidCardCalculateCard(db.DBUtil, db.Conn, tran)
        Assert.Equal(3, queue.Rows.Count)

        ' As the import does it: mark the access row, mark, calculate (queue as history) and delete the queued cards.
        Assert.Equal(0, ImportDataMySQL.Prepaid_GetPrepaidCardCurrentAccess(db.DBUtil, db.Conn, tran).Rows.Count)
        ' The access row is written with 1 at 10:00 and later updated to 0 at 10:05; those are the
        ' values the last assertions read.
        ImportDataMySQL.Prepaid_InsertPrepaidCardCurrentAccess(db.DBUtil, db.Conn, tran, 1, "'2024-03-01 10:00:00'")
        ' The queued rows' ID values, joined with commas, pick exactly these three rows for the
        ' mark and delete calls, each of which must touch 3 rows.
        Dim ids As String = String.Join(", ", queue.Rows.Cast(Of DataRow)().Select(Function(r) r("ID").ToString()))
        Assert.Equal(3, ImportDataMySQL.Prepaid_SetCalculateForPrepaidCardCalculateCard(db.DBUtil, db.Conn, tran, ids))
        ' Card 4 is queued after the IDs were taken, so it is neither calculated nor deleted and
        ' stays as the one row left in the queue.
        ImportDataMySQL.Prepaid_InsertPrepaidCardCalculateCard(db.DBUtil, db.Conn, tran, db.Shape("PrepaidCardInfo"), db.Shape("PrepaidCardHistory", {"CardID", 4, "ProductLevelID", 1}))
        ' The queue is passed as the history argument with an empty info table. Cards 1, 2 and 3
        ' end at their AddHistory sums 70, 20 and 50, card 3 getting a new info row.
        ImportDataMySQL.CalculateAndUpdateCurrentTotalPrepaidAmount(db.DBUtil, db.Conn, tran, New DataTable, queue, 5, "'2024-03-01 10:00:00'")
        Assert.Equal(3, ImportDataMySQL.Prepaid_DeleteAlreadyCalculateCard(db.DBUtil, db.Conn, tran, ids))
        ImportDataMySQL.Prepaid_UpdatePrepaidCardCurrentAccess(db.DBUtil, db.Conn, tran, 0, "'2024-03-01 10:05:00'")
        tran.Commit()

        Assert.Equal("1/1:70 2/1:20 3/1:50", Cards())
        queue = db.List("Select CardID, AlreadyCalculate From PrepaidCardCalculateCard")
        Assert.Equal(1, queue.Rows.Count)
        Assert.Equal(4, CInt(queue.Rows(0)("CardID")))
        Dim access As DataTable = db.List("Select IsCalculate, CalculateTime From PrepaidCardCalculateCardCurrentAccess")
        Assert.Equal(1, access.Rows.Count)
        Assert.Equal(0, CInt(access.Rows(0)("IsCalculate")))
        Assert.Equal(New Date(2024, 3, 1, 10, 5, 0), CDate(access.Rows(0)("CalculateTime")))
    End Sub

    <Fact>
    Public Sub ReCalculatePrepaidCurrentAmount_SetsEveryCardToItsHistorySum()
        ' Even with no info rows at all the call returns 1.
        Assert.Equal(1, ImportDataMySQL.ReCalculatePrepaidCurrentAmount(db.DBUtil, db.Conn, Nothing))
        AddHistory()
        db.Exec("Insert INTO PrepaidCardInfo(ProductLevelID, CardID, PayTypeID, CurrentAmountMoney) VALUES " &
                "(1, 1, 1, 0), (1, 2, 1, 0), (1, 9, 1, 5), (2, 1, 1, 0), (1, 4, 2, 0)")

        ' Card 4's info row has PayTypeID 2 but its history has 1, so it sums to 0. Card 9 has no
        ' history and keeps 5. Card 1 at level 2 gets 999. Card 3 has history but no info row and
        ' is not added.
        Assert.Equal(1, ImportDataMySQL.ReCalculatePrepaidCurrentAmount(db.DBUtil, db.Conn, Nothing))

        ' Card 9 has no history; card 4 has history of another pay type only. Cards without an info row stay without.
        Assert.Equal("1/1:70 2/1:20 4/1:0 9/1:5 1/2:999", Cards())
    End Sub

    <Fact>
    Public Sub CheckAndRemovePrepaidCardHistory_DropsRowsNotNewerThanDatabase()
        ' In the database, H1 and H2 of computer 1 and H1 of computer 2 are all dated 2024-01-10
        ' 10:00.
        db.Exec("Insert INTO PrepaidCardHistory(HistoryComputerID, HistoryID, CardID, HistoryDateTime) VALUES " &
                "(1, 'H1', 1, '2024-01-10 10:00:00'), (1, 'H2', 1, '2024-01-10 10:00:00'), (2, 'H1', 1, '2024-01-10 10:00:00')")
        Dim received As DataTable = db.Shape("PrepaidCardHistory",
            {"HistoryComputerID", 1, "HistoryID", "H1", "HistoryDateTime", New Date(2024, 1, 10, 10, 0, 0)},
            {"HistoryComputerID", 1, "HistoryID", "H2", "HistoryDateTime", New Date(2024, 1, 11)},
            {"HistoryComputerID", 2, "HistoryID", "H1", "HistoryDateTime", DBNull.Value},
            {"HistoryComputerID", 3, "HistoryID", "H1", "HistoryDateTime", New Date(2024, 1, 1)})

        ' Rows are removed from the received table itself. 1/H1 has the same time as the database
        ' and 2/H1 has none, so both go. 1/H2 is newer and computer 3 has no database row, so both
        ' stay.
        ImportDataMySQL.CheckAndRemovePrepaidCardHistoryDataThatNotToBeUpdate(db.DBUtil, db.Conn, Nothing, received, 5)

        Assert.Equal("1/H2 3/H1", String.Join(" ", received.Rows.Cast(Of DataRow)().Select(Function(r) r("HistoryComputerID") & "/" & r("HistoryID"))))
        ' No table whose name starts with UpdatePrepaidHistory may be left afterwards.
        Assert.Equal(0L, CLng(db.Scalar("Select Count(*) From information_schema.tables Where table_schema = Database() AND table_name Like 'UpdatePrepaidHistory%'")))
    End Sub

    <Fact>
    Public Sub CheckAndUpdateValueDesignCardNoDetail_KeepsOnlyNewerCardsAndTakesLocalMember()
        db.Exec("Insert INTO ValueDesign_CardNoDetail(CardNo, MemberID, UpdateDate) VALUES " &
                "('C1', 5, '2024-01-10 00:00:00'), ('C2', 7, '2024-01-01 00:00:00'), ('C3', 0, NULL), ('C5', 0, '2024-01-01 00:00:00')")
        Dim received As DataTable = db.Shape("ValueDesign_CardNoDetail",
            {"CardNo", "C1", "MemberID", 0, "UpdateDate", New Date(2024, 1, 5)},
            {"CardNo", "C2", "MemberID", 0, "UpdateDate", New Date(2024, 2, 1)},
            {"CardNo", "C3", "MemberID", 0, "UpdateDate", DBNull.Value},
            {"CardNo", "C4", "MemberID", 8, "UpdateDate", New Date(2024, 2, 1)},
            {"CardNo", "C5", "MemberID", 9, "UpdateDate", New Date(2024, 2, 1)})

        ' C1 (01-05) is older than the database (01-10), and C3 has no date on either side, so
        ' both are removed. C2 is newer and takes MemberID 7 from the database in place of the
        ' received 0. C4, with no database row, and C5, whose database MemberID is 0, keep the
        ' received member.
        ImportDataMySQL.CheckAndUpdateValueDesignCardNoDetail(db.DBUtil, db.Conn, Nothing, received, 5)

        Assert.Equal("C2:7 C4:8 C5:9", String.Join(" ", received.Rows.Cast(Of DataRow)().Select(Function(r) r("CardNo") & ":" & r("MemberID"))))
        Dim empty As DataTable = db.Shape("ValueDesign_CardNoDetail")
        ImportDataMySQL.CheckAndUpdateValueDesignCardNoDetail(db.DBUtil, db.Conn, Nothing, empty, 5)
        ' An empty table passes through without rows being added.
        Assert.Equal(0, empty.Rows.Count)
    End Sub


    <Fact>
    Public Sub PrepaidChecksKeepTheCallersTransaction_AmountsKeepTheirPoint()
        Dim history As DataTable = db.Shape("PrepaidCardHistory", {"HistoryComputerID", 1, "HistoryID", "H1", "CardID", 1, "ProductLevelID", 1, "HistoryDateTime", Now})
        ' Each call runs in the transaction that RolledBack hands it and must report True, which,
        ' judging by the test name, means it stayed on that caller's transaction.
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CheckAndUpdateValueDesignCardNoDetail(db.DBUtil, db.Conn, tr, db.Shape("ValueDesign_CardNoDetail", {"CardNo", "C9", "MemberID", 0, "UpdateDate", Now}), 5)))
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CheckAndRemovePrepaidCardHistoryDataThatNotToBeUpdate(db.DBUtil, db.Conn, tr, history.Copy(), 5)))
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CalculateAndUpdateCurrentTotalPrepaidAmount(db.DBUtil, db.Conn, tr, db.Shape("PrepaidCardInfo"), history, 5, "NULL")))
        ' 12.5 has a fraction, so how it is written depends on the decimal separator.
        db.Exec("Delete From PrepaidCardHistory; Delete From PrepaidCardInfo; Insert INTO PrepaidCardHistory(HistoryComputerID, HistoryID, CardID, ProductLevelID, Amount) VALUES (1, 'H1', 1, 1, 12.5)")
        ' InCommaCulture runs the calculation under a culture that uses a comma as decimal
        ' separator; the stored amount must still read 12.5.
        InCommaCulture(Sub() ImportDataMySQL.CalculateAndUpdateCurrentTotalPrepaidAmount(db.DBUtil, db.Conn, Nothing, db.Shape("PrepaidCardInfo"), history, 5, "NULL"))
        Assert.Equal(12.5D, CDec(db.Scalar("Select CurrentAmountMoney From PrepaidCardInfo Where CardID = 1")))
    End Sub
End Class
