' Stand-in for the outside pRoMiSeUtil library: the helpers that turn dates and text into MySQL SQL literals.
Imports System.Globalization

Namespace pRoMiSeUtil

    Public Module pRoMiSeUtil

        ''' <summary>
        ''' A quoted MySQL datetime literal such as '2024-01-31 13:05:00'. DBNull or Nothing gives NULL.
        ''' </summary>
        Public Function FormatDateTimeForMySQL(ByVal dateValue As Object) As String
            If dateValue Is Nothing OrElse IsDBNull(dateValue) Then
                Return "NULL"
            End If
            Return "'" & CDate(dateValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' A quoted MySQL date literal such as '2024-01-31'. DBNull or Nothing gives NULL.
        ''' </summary>
        Public Function FormatDateForMySQL(ByVal dateValue As Object) As String
            If dateValue Is Nothing OrElse IsDBNull(dateValue) Then
                Return "NULL"
            End If
            Return "'" & CDate(dateValue).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' Escapes text for use inside '...' in MySQL: backslash and single quote. DBNull or Nothing gives "".
        ''' </summary>
        Public Function ReplaceSuitableStringForSQL(ByVal text As Object) As String
            If text Is Nothing OrElse IsDBNull(text) Then
                Return ""
            End If
            Return CStr(text).Replace("\", "\\").Replace("'", "''")
        End Function

    End Module

End Namespace
