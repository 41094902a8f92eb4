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

    Public Sub Dispose() Implements IDisposable.Dispose
        DBUtil.sqlExecute("DROP DATABASE IF EXISTS " & Name, Conn)
        Conn.Dispose()
    End Sub
End Class
