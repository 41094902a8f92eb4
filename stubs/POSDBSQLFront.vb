' Stand-in for the outside POSDBSQLFront library: only the GUID helper that the transfer log uses.
Namespace POSDBSQLFront

    Public Class POSUtilSQL

        ''' <summary>
        ''' A new GUID as text, e.g. "0f8fad5b-d9cb-469f-a165-70867728950e" (36 characters).
        ''' </summary>
        Public Shared Function CreateNewGUID() As String
            Return Guid.NewGuid().ToString()
        End Function

    End Class

End Namespace
