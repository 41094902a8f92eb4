''' <summary>Helpers of the tests that need no database; those that read or write it are members of TestDatabase.</summary>
Friend Module TestHelpers

    ''' <summary>The rows of dt as "a-b,a-b" over the given columns.</summary>
    Friend Function Keys(ByVal dt As DataTable, ParamArray cols() As String) As String
        Dim list As New List(Of String)
        For Each r As DataRow In dt.Rows
            Dim parts As New List(Of String)
            For Each c As String In cols
                parts.Add(CStr(r(c)))
            Next
            list.Add(String.Join("-", parts))
        Next
        Return String.Join(",", list)
    End Function

    ''' <summary>Per spec "Table.col1.col2": the columns of each row as "a:b", rows sorted and joined by ","; specs joined by "|".</summary>
    Friend Function Sets(ByVal ds As DataSet, ByVal ParamArray specs() As String) As String
        Return String.Join("|", specs.Select(Function(spec)
                                                 Dim cols() As String = spec.Split("."c)
                                                 Return String.Join(",", ds.Tables(cols(0)).Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", cols.Skip(1).Select(Function(c) CStr(r(c))))).OrderBy(Function(x) x, StringComparer.Ordinal))
                                             End Function))
    End Function

    ''' <summary>The SQL datetime literal of now minus the given days, as callers pass export dates.</summary>
    Friend Function Ago(ByVal days As Integer) As String
        Return pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(-days))
    End Function

    ''' <summary>The quoted SQL date of today plus the given days, as 'yyyy-MM-dd'.</summary>
    Friend Function D(ByVal days As Integer) As String
        Return "'" & Now.Date.AddDays(days).ToString("yyyy-MM-dd") & "'"
    End Function

    ''' <summary>Runs the action under de-DE, a culture with a comma as decimal separator, and restores the thread's culture.</summary>
    Friend Sub InCommaCulture(ByVal action As Action)
        Dim saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            action()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

End Module
