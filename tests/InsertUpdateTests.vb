''' <summary>
''' Import a data set into a table with insert-or-update.
''' </summary>
Public Class InsertUpdateTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Shared database fixture; each test empties the tables it reads before it seeds them.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>
    ''' Parameterized insert, so the date may be DBNull.Value to leave UpdateDate NULL.
    ''' </summary>
    Private Sub AddProduct(ByVal id As Integer, ByVal code As String, ByVal outOfStock As Integer, ByVal updateDate As Object)
        Using cmd As New MySqlCommand("Insert INTO Products(ProductID, ProductCode, IsOutOfStock, UpdateDate) VALUES(@id, @code, @stock, @date)", db.Conn)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@code", code)
            cmd.Parameters.AddWithValue("@stock", outOfStock)
            cmd.Parameters.AddWithValue("@date", updateDate)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs one import in its own transaction and commits it. The arguments 1, False and "" are
    ''' fixed here for every test.
    ''' </summary>
    Private Function Upsert(ByVal tableName As String, ByVal dt As DataTable, ByVal keys() As String, ByVal dateColumn As String,
                            ByVal children() As String, ByVal isAddOnly As Boolean, ByVal ds As DataSet) As Integer
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            Dim result As Integer = ImportDataMySQL.UpdateInsertDataToDatabase(db.DBUtil, db.Conn, tr, tableName, dt, keys, dateColumn, children, isAddOnly, 1, ds, False, "")
            tr.Commit()
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Formats each product as "id=code/stock" by ProductID; a NULL stock leaves the part after the
    ''' slash empty.
    ''' </summary>
    Private Function Codes() As String
        Dim dt As DataTable = db.List("Select ProductID, ProductCode, IsOutOfStock From Products Order by ProductID")
        Dim parts As New List(Of String)
        For Each r As DataRow In dt.Rows
            parts.Add(r("ProductID") & "=" & r("ProductCode") & "/" & r("IsOutOfStock"))
        Next
        Return String.Join(" ", parts)
    End Function

    <Fact>
    Public Sub UpdateInsert_ReplacesOlderCopiesWithChildrenAndKeepsNewerOnes()
        db.Exec("Delete From Products; Delete From ProductPrice")
        ' Product 1 is older than the received rows, product 2 is five days newer, and product 3
        ' has no date; each has one price (11, 21 and 31).
        AddProduct(1, "old1", 1, Now.AddDays(-10))
        AddProduct(2, "db2", 0, Now.AddDays(5))
        AddProduct(3, "old3", 0, DBNull.Value)
        db.Exec("Insert INTO ProductPrice(ProductPriceID, ProductID) VALUES (11, 1), (21, 2), (31, 3)")

        Dim ds As New DataSet
        Dim products As DataTable = db.List("Select * From Products Where 1 = 0")
        products.TableName = "Products"
        ' Drops AddingFromBranch so that the positional values below line up with the remaining
        ' columns in the order the database reports them.
        products.Columns.Remove("AddingFromBranch")
        For Each r As Object() In {New Object() {1, 0, 0, "new1", 0, 5, 0, 0, Now.AddDays(-1)},
                                   New Object() {2, 0, 0, "new2", 0, 5, 0, 0, Now.AddDays(-1)},
                                   New Object() {3, 0, 0, "new3", 0, 5, 0, 0, Now.AddDays(-1)},
                                   New Object() {4, 0, 0, "new4", 0, 5, 0, 0, Now.AddDays(-1)}}
            products.Rows.Add(r)
        Next
        Dim prices As DataTable = db.List("Select * From ProductPrice Where 1 = 0")
        prices.TableName = "ProductPrice"
        prices.Rows.Add(12, 1, 5)
        prices.Rows.Add(22, 2, 5)
        prices.Rows.Add(42, 4, 5)
        ds.Tables.Add(products)
        ds.Tables.Add(prices)

        ' Four rows are received, and the call is expected to return 1.
        Assert.Equal(1, Upsert("Products", products, {"ProductID"}, "UpdateDate", {"ProductPrice"}, False, ds))

        ' 1 and 3 replaced (1 keeps its IsOutOfStock), 2 is newer in the database and stays, 4 is new.
        Assert.Equal("1=new1/1 2=db2/0 3=new3/0 4=new4/0", Codes())
        ' Product 2 lost to the newer copy in the database and is removed from the caller's table,
        ' so the import changes the DataTable it is given.
        Assert.Equal(3, products.Rows.Count)
        ' Children of replaced rows are deleted; the newer row keeps its children, and its received children are dropped.
        Assert.Equal("21", CStr(db.Scalar("Select Group_Concat(ProductPriceID Order by ProductPriceID) From ProductPrice")))
        Assert.Equal(0, prices.Select("ProductID = 2").Length)
        ' Prices 12 and 42 stay in the received table once product 2's price is removed.
        Assert.Equal(2, prices.Rows.Count)

        ' An empty table returns 0.
        Assert.Equal(0, Upsert("Products", products.Clone(), {"ProductID"}, "UpdateDate", {}, False, ds))
    End Sub

    <Fact>
    Public Sub UpdateInsert_NullDatesAddOnlyAndTwoKeys()
        db.Exec("Delete From Products; Delete From ProductShopOverWrite")
        AddProduct(1, "db1", 0, DBNull.Value)
        AddProduct(2, "db2", 0, Now.AddDays(-10))
        Dim products As DataTable = db.List("Select ProductID, ProductCode, UpdateDate From Products Where 1 = 0")
        products.Rows.Add(1, "new1", DBNull.Value)
        products.Rows.Add(2, "new2", DBNull.Value)
        products.Rows.Add(5, "new5", DBNull.Value)
        ' Every received date is NULL: product 1 has a NULL stored date and product 2 a dated one.
        Upsert("Products", products, {"ProductID"}, "UpdateDate", {}, False, New DataSet)
        ' A received row without a date never replaces a stored one.
        Assert.Equal("1=db1/0 2=db2/0 5=new5/", Codes())

        products.Rows.Clear()
        products.Rows.Add(1, "add1", Now)
        products.Rows.Add(6, "add6", Now)
        ' An empty date column together with add-only.
        Upsert("Products", products, {"ProductID"}, "", {}, True, New DataSet)
        ' Add-only leaves existing keys alone.
        Assert.Equal("1=db1/0 2=db2/0 5=new5/ 6=add6/", Codes())

        ' Two keys: each group of the first key gets its own delete before the rows are inserted again.
        db.Exec("Insert INTO ProductShopOverWrite(ProductLevelID, ProductID, AddingFromBranch, UpdateDate) VALUES " &
                "(5, 1, 0, Now() - Interval 9 Day), (5, 2, 0, Now() - Interval 9 Day), (6, 1, 0, Now() - Interval 9 Day), (6, 2, 0, Now() - Interval 9 Day)")
        ' The received rows are 5-1, 5-2, 6-1 and 7-1, all with AddingFromBranch 1; the stored 6-2
        ' is not among them.
        Dim overWrite As DataTable = db.List("Select ProductLevelID, ProductID, AddingFromBranch, UpdateDate From ProductShopOverWrite Where 1 = 0")
        overWrite.Rows.Add(5, 1, 1, Now)
        overWrite.Rows.Add(5, 2, 1, Now)
        overWrite.Rows.Add(6, 1, 1, Now)
        overWrite.Rows.Add(7, 1, 1, Now)
        Upsert("ProductShopOverWrite", overWrite, {"ProductLevelID", "ProductID"}, "UpdateDate", {}, False, New DataSet)
        ' Every received pair now reads 1, and 6-2 was not received, so it survives with its
        ' stored 0.
        Assert.Equal("5-1:1 5-2:1 6-1:1 6-2:0 7-1:1", CStr(db.Scalar(
            "Select Group_Concat(Concat(ProductLevelID, '-', ProductID, ':', AddingFromBranch) Order by ProductLevelID, ProductID Separator ' ') From ProductShopOverWrite")))
    End Sub

    <Fact>
    Public Sub UpdateInsert_MemberUserDefineValuesFollowTheirMember()
        ' UserDefineValue rows: UDD 1 belongs to member 1 (MemberOrStaff 1), UDD 2 to staff 1 (0),
        ' and UDD 3 to member 2.
        db.Exec("Delete From Members; Delete From UserDefineValue;" &
                "Insert INTO Members(MemberID, MemberCode, UpdateDate) VALUES (1, 'm1', Now() - Interval 9 Day), (2, 'm2', Now() + Interval 9 Day);" &
                "Insert INTO UserDefineValue(MemberStaffID, MemberOrStaff, UDDID) VALUES (1, 1, 1), (1, 0, 2), (2, 1, 3)")
        Dim members As DataTable = db.List("Select MemberID, MemberCode, UpdateDate From Members Where 1 = 0")
        members.TableName = "Members"
        members.Rows.Add(1, "m1-new", Now)
        members.Rows.Add(2, "m2-old", Now)
        Dim values As DataTable = db.List("Select MemberStaffID, MemberOrStaff, UDDID From UserDefineValue Where 1 = 0")
        ' Named MemberUserDefineValue in the DataSet, while the child table passed at 485 is
        ' UserDefineValue.
        values.TableName = "MemberUserDefineValue"
        values.Rows.Add(1, 1, 4)
        values.Rows.Add(2, 1, 5)
        Dim ds As New DataSet
        ds.Tables.Add(members)
        ds.Tables.Add(values)

        ' Member 1 is stored nine days back and is replaced; member 2 is stored nine days ahead
        ' and stays.
        Upsert("Members", members, {"MemberID"}, "UpdateDate", {"UserDefineValue"}, False, ds)

        Assert.Equal("m1-new,m2", CStr(db.Scalar("Select Group_Concat(MemberCode Order by MemberID) From Members")))
        ' Only the replaced member's values go; the staff with the same ID keeps its own.
        Assert.Equal("2,3", CStr(db.Scalar("Select Group_Concat(UDDID Order by UDDID) From UserDefineValue")))
        Assert.Equal("4", CStr(values.Rows(0)("UDDID")))
        ' Member 2's received value (UDD 5) is removed with its member; member 1's value 4 remains
        ' in the table and is not written by this call.
        Assert.Equal(1, values.Rows.Count)
    End Sub

    <Fact>
    Public Sub AddNewOrUpdate_ReplacesReceivedKeysAndAddsNewOnes()
        db.Exec("Delete From Members; Insert INTO Members(MemberID, MemberCode) VALUES (1, 'm1'), (2, 'm2')")
        Dim members As DataTable = db.List("Select MemberID, MemberCode From Members Where 1 = 0")
        members.Rows.Add(2, "m2-new")
        members.Rows.Add(3, "m3")
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' The call returns an empty string when it succeeds, and also for the empty clone at
            ' 502.
            Assert.Equal("", ImportDataMySQL.AddNewOrUpdateDataToDatabase(db.DBUtil, db.Conn, tr, members, "Members", "MemberID", False, ""))
            Assert.Equal("", ImportDataMySQL.AddNewOrUpdateDataToDatabase(db.DBUtil, db.Conn, tr, members.Clone(), "Members", "MemberID", False, ""))
            tr.Commit()
        End Using
        ' Member 1 was not received and is kept, member 2 is replaced and member 3 is added.
        Assert.Equal("m1,m2-new,m3", CStr(db.Scalar("Select Group_Concat(MemberCode Order by MemberID) From Members")))
    End Sub

    <Fact>
    Public Sub UpdateInsert_MenuCommentsOfProductsPastTheFlushAreDeletedByMenuCommentID()
        ' 10002 newer products: the first 10001 are flushed before the end. Comment rows are keyed by the product in MenuCommentID.
        db.Exec("Delete From Products; Delete From MenuComment; Insert INTO Products(ProductID, UpdateDate) Select seq, '2024-01-01' From seq_1_to_10002;" &
                "Insert INTO MenuComment(MenuCommentID, ProductID) Select seq, 0 From seq_1_to_10002")
        ' Every received product carries Now(), which is newer than the stored 2024-01-01, so each
        ' one replaces its stored copy.
        Dim received As DataTable = db.List("Select ProductID, IsOutOfStock, Now() AS UpdateDate From Products Order by ProductID")
        Upsert("Products", received, {"ProductID"}, "UpdateDate", {"MenuComment"}, False, New DataSet)
        ' Expects every one of the 10002 comments to be deleted, including those of products left
        ' after the 10001 that were flushed.
        Assert.Equal(0L, CLng(db.Scalar("Select Count(*) From MenuComment")))
    End Sub

End Class
