''' <summary>
''' Replace table contents from a data set (delete-then-add, keyed replace, shop-link replace).
''' </summary>
Public Class ReplaceTableTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' The TestDatabase fixture is shared by every test in this class, so rows one test leaves
    ''' behind are still there for the next. That is why each test reseeds the tables it checks.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>
    ''' Turns the whole ProductShopOverWrite table into one string of "level-product:branch" tokens
    ''' in key order, such as "5-1:1 5-2:1". One string compare then checks every row's value and
    ''' also that no extra rows exist.
    ''' </summary>
    Private Const OverWriteRows As String = "Select Group_Concat(Concat(ProductLevelID, '-', ProductID, ':', AddingFromBranch) " &
        "Order by ProductLevelID, ProductID Separator ' ') From ProductShopOverWrite"

    ''' <summary>
    ''' The Where 1 = 0 returns no rows but keeps the real column schema. Each integer array then
    ''' becomes one row in the order ProductLevelID, ProductID, AddingFromBranch. With no arguments
    ''' it gives an empty table that has the right columns.
    ''' </summary>
    Private Function OverWriteTable(ByVal ParamArray rows As Integer()()) As DataTable
        Dim dt As DataTable = db.List("Select ProductLevelID, ProductID, AddingFromBranch From ProductShopOverWrite Where 1 = 0")
        For Each r As Integer() In rows
            dt.Rows.Add(r(0), r(1), r(2))
        Next
        Return dt
    End Function

    Private Sub Reset()
        ' Every seed row has AddingFromBranch 0. Any 1 or 2 in a result can therefore only come
        ' from the received data.
        db.Exec("Delete From ProductShopOverWrite; Insert INTO ProductShopOverWrite(ProductLevelID, ProductID, AddingFromBranch) " &
                "VALUES (5, 1, 0), (5, 2, 0), (5, 3, 0), (6, 1, 0)")
    End Sub

    <Fact>
    Public Sub TwoKey_ReplacesReceivedKeysOnly()
        Reset()
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' The replace is keyed on the pair (ProductLevelID, ProductID). The received keys 5-1
            ' and 5-2 already exist and are overwritten, 6-2 is new and is added, and 5-3 and 6-1
            ' were not received and are left alone.
            ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(db.DBUtil, db.Conn, tr,
                OverWriteTable({5, 1, 1}, {5, 2, 1}, {6, 2, 1}), "ProductLevelID", "ProductID", "ProductShopOverWrite", False, "")
            ' An empty table returns 0 and deletes nothing.
            Assert.Equal(0, ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(db.DBUtil, db.Conn, tr,
                OverWriteTable(), "ProductLevelID", "ProductID", "ProductShopOverWrite", False, ""))
            tr.Commit()
        End Using
        ' Worked trace: the seed 5-1:0 5-2:0 5-3:0 6-1:0, merged with the received 5-1:1 5-2:1
        ' 6-2:1, gives five rows. Only the untouched keys keep 0.
        Assert.Equal("5-1:1 5-2:1 5-3:0 6-1:0 6-2:1", CStr(db.Scalar(OverWriteRows)))
    End Sub

    <Fact>
    Public Sub ThreeAndNKey_ReplaceReceivedKeysOnly()
        db.Exec("Delete From ProgramPropertyValue; Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) " &
                "VALUES (1, 1, 1, 0), (1, 1, 2, 0), (1, 2, 1, 0), (2, 1, 1, 0)")
        Dim dt As DataTable = db.List("Select ProgramTypeID, PropertyID, KeyID, PropertyValue From ProgramPropertyValue Where 1 = 0")
        dt.Rows.Add(1, 1, 1, 1)
        dt.Rows.Add(1, 2, 1, 1)
        dt.Rows.Add(1, 2, 3, 1)
        dt.Rows.Add(2, 1, 1, 1)
        ' Concat joins the three key columns with no separator, so the key (1,1,2) reads as "112".
        ' This stays unambiguous only while every key value is a single digit.
        Dim values As String = "Select Group_Concat(Concat(ProgramTypeID, PropertyID, KeyID, ':', PropertyValue) " &
            "Order by ProgramTypeID, PropertyID, KeyID Separator ' ') From ProgramPropertyValue"
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor3KeyDatabase(db.DBUtil, db.Conn, tr, dt,
                "ProgramTypeID", "PropertyID", "KeyID", "ProgramPropertyValue", False, "")
            ' Only (1,1,2) was not received, so it keeps 0. (1,2,3) is inserted, and the other
            ' three received keys are overwritten with 1.
            Assert.Equal("111:1 112:0 121:1 123:1 211:1", CStr(db.Scalar(values)))

            ' Every received value is set to 2, so the next assertion can tell rows written by the
            ' N-key call from those left by the 3-key call.
            For Each r As DataRow In dt.Rows
                r("PropertyValue") = 2
            Next
            ' The N-key variant takes its key columns as an array and is expected to give the same
            ' keyed replace as the 3-key one.
            ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseForNKeyDatabase(db.DBUtil, db.Conn, tr, dt,
                {"ProgramTypeID", "PropertyID", "KeyID"}, "ProgramPropertyValue", False, "")
            Assert.Equal("111:2 112:0 121:2 123:2 211:2", CStr(db.Scalar(values)))

            ' dt.Clone() copies the columns but no rows. So both variants must return 0 for an
            ' empty table and leave the five rows alone.
            Assert.Equal(0, ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor3KeyDatabase(db.DBUtil, db.Conn, tr, dt.Clone(),
                "ProgramTypeID", "PropertyID", "KeyID", "ProgramPropertyValue", False, ""))
            Assert.Equal(0, ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseForNKeyDatabase(db.DBUtil, db.Conn, tr, dt.Clone(),
                {"ProgramTypeID", "PropertyID", "KeyID"}, "ProgramPropertyValue", False, ""))
            tr.Commit()
        End Using
        Assert.Equal(5L, db.Scalar("Select Count(*) From ProgramPropertyValue"))
    End Sub

    <Fact>
    Public Sub DeleteAll_ReplacesWholeTableOrOneShop()
        Reset()
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' The shop-link variant clears only the rows of the given ProductLevelID and returns
            ' the delete statement it ran. Here shop 5 loses 5-1, 5-2 and 5-3 and gains 5-4 and
            ' 5-5, while 6-1 survives.
            Assert.Equal("Delete From ProductShopOverWrite Where ProductLevelID = 5",
                ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabaseForShopLink(db.DBUtil, db.Conn, tr, 5,
                    OverWriteTable({5, 4, 1}, {5, 5, 1}), "ProductShopOverWrite", "ProductLevelID", False, ""))
            Assert.Equal("5-4:1 5-5:1 6-1:0", CStr(db.Scalar(OverWriteRows)))

            ' A shop with no received rows ends up with none.
            ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabaseForShopLink(db.DBUtil, db.Conn, tr, 6,
                OverWriteTable(), "ProductShopOverWrite", "ProductLevelID", False, "")
            Assert.Equal("5-4:1 5-5:1", CStr(db.Scalar(OverWriteRows)))

            ' The whole-table variant returns a delete with no Where clause, so the final state
            ' holds only its two received rows, 7-1 and 8-1.
            Assert.Equal("Delete From ProductShopOverWrite",
                ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(db.DBUtil, db.Conn, tr,
                    OverWriteTable({7, 1, 2}, {8, 1, 2}), "ProductShopOverWrite", False, ""))
            tr.Commit()
        End Using
        Assert.Equal("7-1:2 8-1:2", CStr(db.Scalar(OverWriteRows)))
    End Sub

End Class
