''' <summary>
''' Job 10: card data export: smart cards, prepaid cards (CRM names for type -88) and ValueDesign card numbers.
''' </summary>
Public Class Job10Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    Private ReadOnly fromDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(-5))
    Private ReadOnly toDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(1))

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub Reset()
        For Each t As String In {"ProductLevel", "Property", "PrepaidCardInfo", "PrepaidCardHistory", "PrepaidCardTopupDetail", "PrepaidCardRefundDetail",
                                 "SmartcardInfo", "SmartcardHistory", "ValueDesign_CardNoDetail", "ValueDesign_LogInfo", "TransferDataLog"}
            db.Exec("Delete From " & t)
        Next
    End Sub

    Private Function AllTables(ByVal ParamArray absent() As String) As DataTable
        Dim dt As DataTable = db.List("Select TABLE_NAME as Name From information_schema.TABLES Where TABLE_SCHEMA = DATABASE()")
        For Each name As String In absent
            dt.Select("Name = '" & name & "'")(0).Delete()
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    Private Shared Function Ids(ByVal dt As DataTable, ByVal column As String) As String
        Dim values As New List(Of String)
        For Each r As DataRow In dt.Rows
            values.Add(CStr(r(column)))
        Next
        values.Sort(StringComparer.Ordinal)
        Return String.Join(",", values)
    End Function

    Private Sub AddPrepaidCards()
        db.Exec("Insert INTO ProductLevel(ProductLevelID, ProductLevelCode, ProductLevelName) VALUES (1, 'HQ', 'Head office'), (2, 'S2', 'Shop 2'), (3, 'S3', 'Shop 3');" &
                "Insert INTO Property(BrandID, BrandName) VALUES (7, 'O''Brand');" &
                "Insert INTO PrepaidCardInfo(ProductLevelID, CardID, UpdateDate) VALUES (2, 1, Now() - INTERVAL 30 DAY), (2, 2, Now() - INTERVAL 1 DAY), (2, 3, Now() - INTERVAL 30 DAY), (3, 5, Now() - INTERVAL 30 DAY);" &
                "Insert INTO PrepaidCardHistory(HistoryComputerID, HistoryID, CardID, ProductLevelID, InsertProductLevelID, HistoryDateTime, AlreadyExportToHQ) VALUES " &
                "(1, 'H1', 1, 2, 2, Now() - INTERVAL 1 DAY, 0), (1, 'H2', 3, 2, 2, Now() - INTERVAL 30 DAY, 0), (1, 'H3', 5, 3, 3, Now() - INTERVAL 1 DAY, 0), (1, 'H4', 1, 2, 2, Now() - INTERVAL 2 DAY, 1);" &
                "Insert INTO PrepaidCardTopupDetail(CardProductLevelID, CardID, ComputerID, TransactionID, ShopID, UpdateDate) VALUES " &
                "(2, 1, 1, 1, 2, Now() - INTERVAL 1 DAY), (2, 1, 1, 2, 3, Now() - INTERVAL 1 DAY), (2, 1, 1, 3, 2, Now() - INTERVAL 30 DAY);" &
                "Insert INTO PrepaidCardRefundDetail(RefundComputerID, RefundID, ShopID, UpdateDate) VALUES (1, 1, 2, Now() - INTERVAL 1 DAY), (1, 2, 2, Now() - INTERVAL 30 DAY);")
    End Sub

    <Fact>
    Public Sub ExportPrepaidCardInfoAndHistory_ExportsCardsAndHistoryOfTheShopInTheRange()
        Reset()
        AddPrepaidCards()

        Dim ds As DataSet = ExportDataMySQL.ExportPrepaidCardInfoAndHistory(db.DBUtil, db.Conn, fromDate, toDate, 2, 1, New DataSet, AllTables(), 7, ManageDataTypeMode.NormalMode, "", False)

        ' Card 1 has history in the range, card 2 itself changed in the range.
        Assert.Equal("1,2", Ids(ds.Tables("PrepaidCardInfo"), "CardID"))
        Assert.Equal("H1,H4", Ids(ds.Tables("PrepaidCardHistory"), "HistoryID"))
        Assert.Equal("1", Ids(ds.Tables("PrepaidCardTopupDetail"), "TransactionID"))
        Assert.Equal("1", Ids(ds.Tables("PrepaidCardRefundDetail"), "RefundID"))

        ' Without the optional top-up table neither top-up nor refund rows are exported.
        ds = ExportDataMySQL.ExportPrepaidCardInfoAndHistory(db.DBUtil, db.Conn, fromDate, toDate, 2, 1, New DataSet, AllTables("PrepaidCardTopupDetail"), 7, ManageDataTypeMode.NormalMode, "", False)
        Assert.Equal(2, ds.Tables.Count)
    End Sub

    <Fact>
    Public Sub ExportPrepaidCardInfoAndHistory_CrmTypeExportsUnsentRowsUnderCrmNamesWithShopAndBrand()
        Reset()
        AddPrepaidCards()

        ' At HQ (from shop 1) the shop to export is toShopID.
        Dim ds As DataSet = ExportDataMySQL.ExportPrepaidCardInfoAndHistory(db.DBUtil, db.Conn, "", "", 1, 2, New DataSet, AllTables(), ExportDataTypeForHq.BranchPrepaid, ManageDataTypeMode.NormalMode, "", False)

        Assert.Equal("CRMPrepaidCardHistory,CRMPrepaidCardInfo", String.Join(",", ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).OrderBy(Function(n) n)))
        Assert.Equal("1,3", Ids(ds.Tables("CRMPrepaidCardInfo"), "CardID"))
        Dim history As DataTable = ds.Tables("CRMPrepaidCardHistory")
        Assert.Equal("H1,H2", Ids(history, "HistoryID"))           ' H4 is already at HQ
        Assert.Equal("S2|Shop 2|7|O'Brand", history.Rows(0)("ShopCode") & "|" & history.Rows(0)("ShopName") & "|" & history.Rows(0)("BrandID") & "|" & history.Rows(0)("BrandName"))
    End Sub

    <Fact>
    Public Sub ExportSmartcardSet_ExportsCardsOfMembersChangedInTheRangeWithTheirHistory()
        Reset()
        db.Exec("Insert INTO SmartcardInfo(ProductLevelID, CardID, LastUpdate, MemberID) VALUES (2, 1, Now() - INTERVAL 1 DAY, 5), (2, 2, Now() - INTERVAL 30 DAY, 6), (2, 3, Now() - INTERVAL 1 DAY, -1);" &
                "Insert INTO SmartcardHistory(ProductLevelID, CardID, HistoryID, TransactionID, ComputerID) VALUES (2, 1, 1, 10, 1), (2, 1, 2, 11, 1), (2, 2, 1, 12, 1), (3, 1, 1, 13, 1);")

        Dim ds As DataSet = ExportDataMySQL.ExportSmartcardSet(db.DBUtil, db.Conn, New DataSet, 2, 1, fromDate, toDate, ManageDataTypeMode.NormalMode)
        Assert.Equal("1", Ids(ds.Tables("SmartcardInfo"), "CardID"))          ' card 3 has no member
        Assert.Equal("10,11", Ids(ds.Tables("SmartcardHistory"), "TransactionID"))

        ' With no transfer logged, everything of the last ten years.
        ds = ExportDataMySQL.ExportSmartcardSet(db.DBUtil, db.Conn, New DataSet, 2, 1, "", "", ManageDataTypeMode.NormalMode)
        Assert.Equal("1,2", Ids(ds.Tables("SmartcardInfo"), "CardID"))
        Assert.Equal("10,11,12", Ids(ds.Tables("SmartcardHistory"), "TransactionID"))
    End Sub

    <Fact>
    Public Sub ExportValueDesignCardNoDetail_ExportsCardNumbersAndLogsOfTheShopWhenTheTableExists()
        Reset()
        db.Exec("Insert INTO ValueDesign_CardNoDetail(CardNo, LastUseShopID, UpdateDate, AlreadyExportToHQ) VALUES " &
                "('A', 2, Now() - INTERVAL 1 DAY, 1), ('B', 3, Now() - INTERVAL 1 DAY, 0), ('C', 2, Now() - INTERVAL 30 DAY, 0);" &
                "Insert INTO ValueDesign_LogInfo(ShopID, LogID, UpdateDate) VALUES (2, 1, Now() - INTERVAL 1 DAY), (2, 2, Now() - INTERVAL 30 DAY), (3, 1, Now() - INTERVAL 1 DAY);")

        Dim ds As DataSet = ExportDataMySQL.ExportValueDesignCardNoDetail(db.DBUtil, db.Conn, fromDate, toDate, 2, 1, New DataSet, 7, ManageDataTypeMode.NormalMode, AllTables())
        Assert.Equal("A", Ids(ds.Tables("ValueDesign_CardNoDetail"), "CardNo"))
        Assert.Equal("2:1", String.Join(",", ds.Tables("ValueDesign_LogInfo").Rows.Cast(Of DataRow).Select(Function(r) r("ShopID") & ":" & r("LogID"))))

        ' Auto export to HQ: the rows not yet sent, no log table; HQ itself (shop 1) is not filtered by shop.
        ds = ExportDataMySQL.ExportValueDesignCardNoDetail(db.DBUtil, db.Conn, "", "", 2, 1, New DataSet, 7, ManageDataTypeMode.AutoExportToHQ, AllTables())
        Assert.Equal("C", Ids(ds.Tables("ValueDesign_CardNoDetail"), "CardNo"))
        Assert.False(ds.Tables.Contains("ValueDesign_LogInfo"))
        ds = ExportDataMySQL.ExportValueDesignCardNoDetail(db.DBUtil, db.Conn, "", "", 1, 2, New DataSet, 7, ManageDataTypeMode.AutoExportToHQ, AllTables())
        Assert.Equal("B,C", Ids(ds.Tables("ValueDesign_CardNoDetail"), "CardNo"))

        ' Without the table the data set comes back unchanged.
        Dim given As New DataSet
        Assert.Same(given, ExportDataMySQL.ExportValueDesignCardNoDetail(db.DBUtil, db.Conn, "", "", 2, 1, given, 7, ManageDataTypeMode.NormalMode, AllTables("ValueDesign_CardNoDetail")))
        Assert.Equal(0, given.Tables.Count)
    End Sub

End Class
