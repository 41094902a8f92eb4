''' <summary>
''' Card data export: smart cards, prepaid cards (CRM names for type -88) and ValueDesign card numbers.
''' </summary>
Public Class CardTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    <Fact>
    Public Sub ExportPrepaidCardInfoAndHistory_ExportsTheShopsCardsByRangeAndUnsentRowsUnderCrmNames()
        db.ClearAll()
        ' Shop 2 owns cards 1 to 3 and card 5 is shop 3's. The results below show that @d1 and @d2
        ' fall inside the five-day range and @d30 outside it. H4 is already marked as exported.
        db.Exec("Insert INTO ProductLevel(ProductLevelID, ProductLevelCode, ProductLevelName) VALUES (1, 'HQ', 'Head office'), (2, 'S2', 'Shop 2');" &
                "Insert INTO Property(BrandID, BrandName) VALUES (7, 'O''Brand');" &
                "Insert INTO PrepaidCardInfo(ProductLevelID, CardID, UpdateDate) VALUES (2, 1, @d30), (2, 2, @d1), (2, 3, @d30), (3, 5, @d30);" &
                "Insert INTO PrepaidCardHistory(HistoryComputerID, HistoryID, CardID, ProductLevelID, InsertProductLevelID, HistoryDateTime, AlreadyExportToHQ) VALUES " &
                "(1, 'H1', 1, 2, 2, @d1, 0), (1, 'H2', 3, 2, 2, @d30, 0), (1, 'H3', 5, 3, 3, @d1, 0), (1, 'H4', 1, 2, 2, @d2, 1);" &
                "Insert INTO PrepaidCardTopupDetail(CardProductLevelID, CardID, ComputerID, TransactionID, ShopID, UpdateDate) VALUES " &
                "(2, 1, 1, 1, 2, @d1), (2, 1, 1, 2, 3, @d1), (2, 1, 1, 3, 2, @d30);" &
                "Insert INTO PrepaidCardRefundDetail(RefundComputerID, RefundID, ShopID, UpdateDate) VALUES (1, 1, 2, @d1), (1, 2, 2, @d30);")

        ' The range runs from Ago(5) to Ago(-1), shop 2 exports towards shop 1, and the data type
        ' is 7 in normal mode.
        Dim ds As DataSet = ExportDataMySQL.ExportPrepaidCardInfoAndHistory(db.DBUtil, db.Conn, Ago(5), Ago(-1), 2, 1, New DataSet, db.AllTables(), 7, ManageDataTypeMode.NormalMode, "", False)

        ' Card 1 has history of shop 2 in the range, card 2 itself changed in the range.
        Assert.Equal("1,2", Sets(ds, "PrepaidCardInfo.CardID"))
        ' H2 is out of range and H3 is shop 3's. H4 still comes although it was already sent, so
        ' normal mode ignores that flag.
        Assert.Equal("H1,H4", Sets(ds, "PrepaidCardHistory.HistoryID"))
        ' Top-up 2 is from shop 3 and top-up 3 is out of range. Refund 2 is out of range. The "|"
        ' separates the two tables.
        Assert.Equal("1|1", Sets(ds, "PrepaidCardTopupDetail.TransactionID", "PrepaidCardRefundDetail.RefundID"))

        ' Without the optional top-up table neither top-up nor refund rows are exported.
        ds = ExportDataMySQL.ExportPrepaidCardInfoAndHistory(db.DBUtil, db.Conn, Ago(5), Ago(-1), 2, 1, New DataSet, db.AllTables("PrepaidCardTopupDetail"), 7, ManageDataTypeMode.NormalMode, "", False)
        ' Only the card info and history tables remain.
        Assert.Equal(2, ds.Tables.Count)

        ' CRM type at HQ (from shop 1, so toShopID's rows): the rows not yet sent, with shop code/name and brand.
        ds = ExportDataMySQL.ExportPrepaidCardInfoAndHistory(db.DBUtil, db.Conn, "", "", 1, 2, New DataSet, db.AllTables(), ExportDataTypeForHq.BranchPrepaid, ManageDataTypeMode.NormalMode, "", False)
        ' Two tables under CRM names, with no top-up or refund table.
        Assert.Equal(2, ds.Tables.Count)
        ' No range is given. Unsent history of shop 2 names cards 1 (H1) and 3 (H2); card 2 has no
        ' history and H3 belongs to shop 3.
        Assert.Equal("1,3", Sets(ds, "CRMPrepaidCardInfo.CardID"))
        ' Each history row carries shop 2's code and name and the single brand row. The doubled
        ' quote in the insert is stored as one.
        Assert.Equal("H1:S2:Shop 2:7:O'Brand,H2:S2:Shop 2:7:O'Brand", Sets(ds, "CRMPrepaidCardHistory.HistoryID.ShopCode.ShopName.BrandID.BrandName"))
    End Sub

    <Fact>
    Public Sub ExportSmartcardSet_ExportsCardsOfMembersChangedInTheRangeWithTheirHistory()
        db.ClearAll()
        ' Card 3's member is -1. The history row of shop 3's card 1 checks that history is matched
        ' by shop as well as card.
        db.Exec("Insert INTO SmartcardInfo(ProductLevelID, CardID, LastUpdate, MemberID) VALUES (2, 1, @d1, 5), (2, 2, @d30, 6), (2, 3, @d1, -1);" &
                "Insert INTO SmartcardHistory(ProductLevelID, CardID, HistoryID, TransactionID, ComputerID) VALUES (2, 1, 1, 10, 1), (2, 1, 2, 11, 1), (2, 2, 1, 12, 1), (3, 1, 1, 13, 1);")

        ' Here the shop IDs come before the range, unlike the other export calls.
        Dim ds As DataSet = ExportDataMySQL.ExportSmartcardSet(db.DBUtil, db.Conn, New DataSet, 2, 1, Ago(5), Ago(-1), ManageDataTypeMode.NormalMode)
        ' Card 2 changed at @d30, outside the range. Transaction 13 belongs to shop 3's card 1, so
        ' it is left out.
        Assert.Equal("1|10,11", Sets(ds, "SmartcardInfo.CardID", "SmartcardHistory.TransactionID"))   ' card 3 has no member
    End Sub

    <Fact>
    Public Sub ExportValueDesignCardNoDetail_ExportsCardNumbersAndLogsOfTheShopWhenTheTableExists()
        db.ClearAll()
        ' A is shop 2's, in range and already sent. B is shop 3's and unsent. C is shop 2's, out
        ' of range and unsent. Only shop 2's log 1 is in range.
        db.Exec("Insert INTO ValueDesign_CardNoDetail(CardNo, LastUseShopID, UpdateDate, AlreadyExportToHQ) VALUES " &
                "('A', 2, @d1, 1), ('B', 3, @d1, 0), ('C', 2, @d30, 0);" &
                "Insert INTO ValueDesign_LogInfo(ShopID, LogID, UpdateDate) VALUES (2, 1, @d1), (2, 2, @d30), (3, 1, @d1);")

        Dim ds As DataSet = ExportDataMySQL.ExportValueDesignCardNoDetail(db.DBUtil, db.Conn, Ago(5), Ago(-1), 2, 1, New DataSet, 7, ManageDataTypeMode.NormalMode, db.AllTables())
        ' Normal mode filters by shop and range but ignores the sent flag, so A comes although it
        ' was sent.
        Assert.Equal("A|2:1", Sets(ds, "ValueDesign_CardNoDetail.CardNo", "ValueDesign_LogInfo.ShopID.LogID"))

        ' Auto export to HQ: the rows not yet sent and no log; at HQ itself (shop 1) no shop filter.
        ds = ExportDataMySQL.ExportValueDesignCardNoDetail(db.DBUtil, db.Conn, "", "", 2, 1, New DataSet, 7, ManageDataTypeMode.AutoExportToHQ, db.AllTables())
        ' With no range, auto export takes shop 2's unsent rows: C, but not A (already sent) or B
        ' (shop 3).
        Assert.Equal("C", Sets(ds, "ValueDesign_CardNoDetail.CardNo"))
        Assert.False(ds.Tables.Contains("ValueDesign_LogInfo"))
        ' When the shop is 1, both unsent rows come whatever their shop.
        ds = ExportDataMySQL.ExportValueDesignCardNoDetail(db.DBUtil, db.Conn, "", "", 1, 2, New DataSet, 7, ManageDataTypeMode.AutoExportToHQ, db.AllTables())
        Assert.Equal("B,C", Sets(ds, "ValueDesign_CardNoDetail.CardNo"))

        ' Without the table the data set comes back unchanged.
        Dim given As New DataSet
        ' Assert.Same checks that the very same instance comes back.
        Assert.Same(given, ExportDataMySQL.ExportValueDesignCardNoDetail(db.DBUtil, db.Conn, "", "", 2, 1, given, 7, ManageDataTypeMode.NormalMode, db.AllTables("ValueDesign_CardNoDetail")))
        Assert.Equal(0, given.Tables.Count)
    End Sub

End Class
