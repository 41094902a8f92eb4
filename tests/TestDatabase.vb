''' <summary>
''' A fresh database made from src/pRoMiSeManageDataSchema.sql for one test class, dropped at the end.
''' The server is POS_DB_HOST (default 127.0.0.1), with the POS_DB_USER / POS_DB_PASSWORD of the DB helper.
''' </summary>
Public Class TestDatabase
    Implements IDisposable

    Public Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("POS_DB_HOST"), "127.0.0.1")
    Private Shared counter As Integer

    Public ReadOnly Name As String
    Public ReadOnly DBUtil As New CDBUtil
    Public ReadOnly Conn As MySqlConnection

    Public Sub New()
        Name = "pmtest_" & Process.GetCurrentProcess().Id & "_" & Threading.Interlocked.Increment(counter)
        Using admin As MySqlConnection = DBUtil.EstablishConnection(Host, "mysql")
            DBUtil.sqlExecute("DROP DATABASE IF EXISTS " & Name & "; CREATE DATABASE " & Name, admin)
        End Using
        Conn = DBUtil.EstablishConnection(Host, Name)
        Dim schemaFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pRoMiSeManageDataSchema.sql")
        Dim script As New MySqlScript(Conn, File.ReadAllText(schemaFile))
        script.Execute()
    End Sub

    Public Function Exec(ByVal sql As String) As Integer
        Return DBUtil.sqlExecute(sql, Conn)
    End Function

    Public Function List(ByVal sql As String) As DataTable
        Return DBUtil.List(sql, Conn)
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        Dim dt As DataTable = List(sql)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>Empties every table and sets @d1, @d2, @d30 (days ago) and @f1 (a day ahead) for the setup SQL.</summary>
    Public Sub ClearAll()
        Dim sql As New Text.StringBuilder("Set @d1 = Now() - INTERVAL 1 DAY, @d2 = Now() - INTERVAL 2 DAY, @d30 = Now() - INTERVAL 30 DAY, @f1 = Now() + INTERVAL 1 DAY;")
        For Each r As DataRow In List("Select TABLE_NAME From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_TYPE = 'BASE TABLE'").Rows
            sql.Append("Delete From `" & CStr(r(0)) & "`;")
        Next
        Exec(sql.ToString())
    End Sub

    ''' <summary>Empties the table and inserts the given SQL values (no values: the table is only emptied).</summary>
    Public Sub Seed(ByVal table As String, ByVal cols As String, ByVal values As String)
        Exec("DELETE FROM " & table)
        If values <> "" Then Exec("INSERT INTO " & table & "(" & cols & ") VALUES " & values)
    End Sub

    ''' <summary>The table list a caller passes as dtAllTable, without the tables named absent.</summary>
    Public Function AllTables(ByVal ParamArray absent() As String) As DataTable
        Return List("Select TABLE_NAME as Name From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME NOT IN ('', '" & String.Join("', '", absent) & "')")
    End Function

    ''' <summary>A table shaped like the database table, with the rows given as name/value pairs.</summary>
    Public Function Shape(ByVal tableName As String, ByVal ParamArray rows()() As Object) As DataTable
        Dim dt As DataTable = List("Select * From " & tableName & " Where 1 = 0")
        For Each values As Object() In rows
            Dim dr As DataRow = dt.NewRow()
            For k As Integer = 0 To values.Length - 1 Step 2
                dr(CStr(values(k))) = values(k + 1)
            Next
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    ''' <summary>TestHelpers.Sets over the current rows of the database tables named in the specs.</summary>
    Public Function Sets(ByVal ParamArray specs() As String) As String
        Dim ds As New DataSet
        For Each t As String In specs.Select(Function(spec) spec.Split("."c)(0)).Distinct()
            Dim dt As DataTable = List("Select * From " & t)
            dt.TableName = t
            ds.Tables.Add(dt)
        Next
        Return TestHelpers.Sets(ds, specs)
    End Function

    ''' <summary>TestHelpers.Keys over the rows of the query.</summary>
    Public Function KeysOf(ByVal sql As String, ParamArray cols() As String) As String
        Return Keys(List(sql), cols)
    End Function

    ''' <summary>The rows of the table as "t/c,t/c" ordered by t (by default TransactionID/ComputerID); "" for none.</summary>
    Public Function SaleKeys(ByVal table As String, Optional ByVal t As String = "TransactionID", Optional ByVal c As String = "ComputerID") As String
        Return CStr(Scalar("SELECT IFNULL(GROUP_CONCAT(" & t & ", '/', " & c & " ORDER BY " & t & "), '') FROM " & table))
    End Function

    ''' <summary>Whether a row that the transaction wrote before the action is gone after its rollback (DDL that commits keeps it).</summary>
    Public Function RolledBack(ByVal action As Action(Of MySqlTransaction)) As Boolean
        Exec("DELETE FROM TransferDataLogForImportDocument")
        Using tr As MySqlTransaction = Conn.BeginTransaction()
            DBUtil.sqlExecute("INSERT INTO TransferDataLogForImportDocument (FileName) VALUES ('before')", Conn, tr)
            action(tr)
            tr.Rollback()
        End Using
        Return CLng(Scalar("SELECT COUNT(*) FROM TransferDataLogForImportDocument")) = 0
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        DBUtil.sqlExecute("DROP DATABASE IF EXISTS " & Name, Conn)
        Conn.Dispose()
    End Sub
End Class
