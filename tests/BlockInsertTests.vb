''' <summary>
''' Insert a data table into a database table (block insert and the SQL builders).
''' </summary>
Public Class BlockInsertTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' The xUnit class fixture is shared by every test of this class, so each test first clears the
    ''' tables it uses.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>
    ''' Runs the block insert in its own transaction and commits it, then returns the library's
    ''' result string. If the call throws, Using disposes the uncommitted transaction and the
    ''' exception reaches the test.
    ''' </summary>
    Private Function Insert(ByVal dt As DataTable, ByVal tableName As String) As String
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            Dim result As String = ImportDataMySQL.AddBlockOfDataInToDatabase(db.DBUtil, db.Conn, tr, dt, tableName, False, "")
            tr.Commit()
            Return result
        End Using
    End Function

    <Fact>
    Public Sub AddBlock_InsertsSharedColumnsOfEveryRow()
        db.Exec("Delete From Products")
        ' "Where 1 = 0" returns no rows but the table's full column schema, so the rows added
        ' below follow the table's own column order.
        Dim dt As DataTable = db.List("Select * From Products Where 1 = 0")
        ' Products has no such column, so the insert has to skip it and write only the columns
        ' both tables share.
        dt.Columns.Add("NotInTable", GetType(String))
        ' Three days back at 13:30 with no seconds, so the value can be compared exactly after the
        ' round trip.
        Dim updated As Date = Now.AddDays(-3).Date.AddHours(13.5)
        ' The values follow the Products column order, with the extra column last. The code holds
        ' a quote, a backslash and a trailing tab.
        dt.Rows.Add(1, DBNull.Value, 0, DBNull.Value, "O'Neil\1" & vbTab, 10, 5, 1, 0, updated, "x")
        dt.Rows.Add(2, DBNull.Value, 0, 1, "B", 10, 5, 2, 0, Date.MinValue, "y")
        dt.Rows.Add(3, DBNull.Value, 1, 0, "C", 11, 5, 3, 0, DBNull.Value, "z")

        ' Success comes back as an empty string.
        Assert.Equal("", Insert(dt, "Products"))

        Dim rows As DataTable = db.List("Select ProductID, ProductCode, IsOutOfStock, UpdateDate From Products Order by ProductID")
        Assert.Equal(3, rows.Rows.Count)
        Assert.Equal("O'Neil\1", CStr(rows.Rows(0)("ProductCode")))   ' quote and backslash kept, tab removed
        Assert.True(IsDBNull(rows.Rows(0)("IsOutOfStock")))
        Assert.Equal(updated, CDate(rows.Rows(0)("UpdateDate")))
        Assert.True(IsDBNull(rows.Rows(1)("UpdateDate")))          ' Date.MinValue is written as NULL
        Assert.True(IsDBNull(rows.Rows(2)("UpdateDate")))
        ' Row 2 gave the fourth column 1, which reads back as IsOutOfStock, while row 1's DBNull
        ' stays NULL.
        Assert.Equal(1, CInt(rows.Rows(1)("IsOutOfStock")))

        ' An empty table writes nothing and comes back as "0".
        Assert.Equal("0", Insert(dt.Clone(), "Products"))
        ' Still three rows, so the empty insert added none.
        Assert.Equal(3L, db.Scalar("Select Count(*) From Products"))

        ' A table that is not in the database fails to the caller.
        Assert.ThrowsAny(Of Exception)(Function() Insert(dt, "NoSuchTable"))
    End Sub

    <Fact>
    Public Sub AddBlock_SplitsStatementsBelowMaxAllowedPacket()
        db.Exec("Delete From ProgramPropertyValue")
        ' The rows are sized against the server's statement size limit read at run time, so the
        ' test holds whatever that limit is set to.
        Dim maxPacket As Long = CLng(db.Scalar("Select @@max_allowed_packet"))
        Dim text As New String("a"c, 60000)
        ' For example, with a limit of 4194304 bytes: 4194304 × 1.2 / 60000 ≈ 83.9, CInt rounds it
        ' to 84, and adding 1 gives 85 rows. That is 5.1 million characters of text, more than one
        ' packet but less than two.
        Dim count As Integer = CInt(maxPacket * 1.2 / 60000) + 1
        Dim dt As DataTable = db.List("Select ProgramTypeID, PropertyID, KeyID, PropertyTextValue From ProgramPropertyValue Where 1 = 0")
        For i As Integer = 1 To count
            dt.Rows.Add(1, i, 0, text)
        Next

        ' Com_insert counts this session's INSERT statements, so the difference between before and
        ' after counts the statements the block insert sent.
        Dim before As Long = CLng(db.List("Show Session Status Like 'Com_insert'").Rows(0)("Value"))
        Insert(dt, "ProgramPropertyValue")
        Dim after As Long = CLng(db.List("Show Session Status Like 'Com_insert'").Rows(0)("Value"))

        ' About 1.2 limits of text need exactly two statements, so the rows were split once.
        Assert.Equal(2L, after - before)
        ' Every row kept all 60000 characters, so no value was cut where one statement ended.
        Assert.Equal(CLng(count), db.Scalar("Select Count(*) From ProgramPropertyValue Where Length(PropertyTextValue) = 60000"))
    End Sub

    <Fact>
    Public Sub Builders_KeepSharedColumnsAndFormatValues()
        ' The columns are in a different order from Products, and Other is a column Products
        ' lacks.
        Dim data As New DataTable
        data.Columns.Add("ProductID", GetType(Integer))
        data.Columns.Add("UpdateDate", GetType(Date))
        data.Columns.Add("ProductCode", GetType(String))
        data.Columns.Add("Other", GetType(String))
        data.Rows.Add(7, New Date(2024, 1, 31, 13, 5, 0), "It's", "x")
        data.Rows.Add(8, DBNull.Value, DBNull.Value, "y")

        ' GetTableInfo needs a transaction even though nothing is written, and it is rolled back
        ' at the end.
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' Only columns in both tables, in table order; neighbouring removed columns are all dropped.
            Dim cols As DataTable = ImportDataMySQL.GetTableInfo(db.DBUtil, db.Conn, tr, "Products", data, True)
            ' The column list follows the table's order, although the data table put UpdateDate
            ' second.
            Assert.Equal("ProductID,ProductCode,UpdateDate", ImportDataMySQL.GenerateAddColumnSQL(cols))
            ' The values come in the column list's order: each is quoted, the quote in It's is
            ' doubled, and the date becomes an ODBC timestamp escape.
            Assert.Equal("'7','It''s',{ ts '2024-01-31 13:05:00' }", ImportDataMySQL.GenerateAddSQL(cols, data, 0))
            ' DBNull in the code and date columns is written as the bare word NULL.
            Assert.Equal("'8',NULL,NULL", ImportDataMySQL.GenerateAddSQL(cols, data, 1))
            ' The extra argument names a column to leave out, so ProductCode's value is dropped.
            Assert.Equal("'7',{ ts '2024-01-31 13:05:00' }", ImportDataMySQL.GenerateAddSQL(cols, data, 0, "ProductCode"))

            ' Without the check, or for an empty data table, every column of the table comes back.
            Assert.Equal(10, ImportDataMySQL.GetTableInfo(db.DBUtil, db.Conn, tr, "Products", data, False).Rows.Count)
            ' Clone copies the columns but no rows, and an empty data table turns the column check
            ' off.
            Assert.Equal(10, ImportDataMySQL.GetTableInfo(db.DBUtil, db.Conn, tr, "Products", data.Clone(), True).Rows.Count)
            ' The rollback leaves the database as the test found it.
            tr.Rollback()
        End Using
    End Sub

    <Fact>
    Public Sub AddNew_DecimalsKeepTheirPointUnderACommaCulture_ARowThatFailsFailsTheCall()
        db.Exec("Delete From PrepaidCardInfo")
        Dim dt As DataTable = db.Shape("PrepaidCardInfo", {"ProductLevelID", 1, "CardID", 1, "CurrentAmountMoney", 12.5D})
        InCommaCulture(Sub() Insert(dt, "PrepaidCardInfo"))
        ' Reading back exactly 12.5 shows the decimal was written with a point under the culture
        ' used on the line above.
        Assert.Equal(12.5D, CDec(db.Scalar("Select CurrentAmountMoney From PrepaidCardInfo")))
        ' Received again, the key is taken: the block insert and its one-row retry fail, and so does the call.
        Assert.ThrowsAny(Of Exception)(Function() ImportDataMySQL.AddNewDataToDatabase(db.DBUtil, db.Conn, Nothing, dt, "PrepaidCardInfo", False, ""))
    End Sub

End Class
