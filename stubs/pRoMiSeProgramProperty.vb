' Stand-in for the outside pRoMiSeProgramProperty library: reads program property values (ProgramProperty /
' ProgramPropertyValue, the tables ExportProgramPropertySet exports) into a list and looks values up in it.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace pRoMiSeProgramProperty

    Public Class ProgramPropertyFunction

        ''' <summary>
        ''' The property levels, as ProgramProperty.KeyTypeID: 1 main (property) level, 2 shop level
        ''' (KeyID is a shop ID), 3 computer level (KeyID is a computer ID). AllProperty reads all three.
        ''' </summary>
        Public Enum PropertyProgramType
            AllProperty = 0
            MainProperty = 1
            ShopProperty = 2
            ComputerProperty = 3
        End Enum

        ''' <summary>
        ''' One ProgramPropertyValue row.
        ''' </summary>
        Public Class ProgramProperty_Data
            Public PropertyID As Integer
            Public KeyID As Integer
            Public PropertyValue As Integer
        End Class

        ''' <summary>
        ''' Reads the values of the chosen level(s): main-level values for every key, shop-level values
        ''' of shopID and computer-level values of computerID.
        ''' </summary>
        Public Shared Function ListProgramPropertyIntoList(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal propertyType As PropertyProgramType,
                                                           ByVal shopID As Integer, ByVal computerID As Integer) As List(Of ProgramProperty_Data)
            Dim levelCondition As New List(Of String)
            If propertyType = PropertyProgramType.AllProperty Or propertyType = PropertyProgramType.MainProperty Then
                levelCondition.Add("(pp.KeyTypeID = 1)")
            End If
            If propertyType = PropertyProgramType.AllProperty Or propertyType = PropertyProgramType.ShopProperty Then
                levelCondition.Add("(pp.KeyTypeID = 2 AND ppv.KeyID = " & shopID & ")")
            End If
            If propertyType = PropertyProgramType.AllProperty Or propertyType = PropertyProgramType.ComputerProperty Then
                levelCondition.Add("(pp.KeyTypeID = 3 AND ppv.KeyID = " & computerID & ")")
            End If

            Dim sql As String = "Select Distinct ppv.ProgramTypeID, ppv.PropertyID, ppv.KeyID, ppv.PropertyValue " &
                                "From ProgramProperty pp, ProgramPropertyValue ppv " &
                                "Where pp.ProgramTypeID = ppv.ProgramTypeID AND pp.PropertyID = ppv.PropertyID AND (" &
                                String.Join(" OR ", levelCondition) & ") " &
                                "Order by ppv.ProgramTypeID, ppv.PropertyID, ppv.KeyID "
            Dim dt As DataTable = dbUtil.List(sql, objCnn)

            Dim result As New List(Of ProgramProperty_Data)
            For Each row As DataRow In dt.Rows
                Dim data As New ProgramProperty_Data
                data.PropertyID = CInt(row("PropertyID"))
                data.KeyID = CInt(row("KeyID"))
                If Not IsDBNull(row("PropertyValue")) Then
                    data.PropertyValue = CInt(row("PropertyValue"))
                End If
                result.Add(data)
            Next
            Return result
        End Function

        ''' <summary>
        ''' The value of propertyID for keyID, or 0 when the list has none. keyID 0 takes the first
        ''' value of that property in the list, whatever its key (the list already holds only the
        ''' shop and computer it was read for).
        ''' </summary>
        Public Shared Function GetProgramPropertyValue(ByVal propertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer, ByVal keyID As Integer) As Integer
            If propertyList Is Nothing Then
                Return 0
            End If
            For Each data As ProgramProperty_Data In propertyList
                If data.PropertyID = propertyID AndAlso (keyID = 0 OrElse data.KeyID = keyID) Then
                    Return data.PropertyValue
                End If
            Next
            Return 0
        End Function

    End Class

End Namespace
