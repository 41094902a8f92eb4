Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.POSDBMySQLFront
Public Class ListRegionMySQL
    ''' <summary>
    ''' The single CDBUtil created in the constructor. Every query in this class runs through its
    ''' List method, together with the connection the caller passes in.
    ''' </summary>
    Dim DBUtil As CDBUtil
    Sub New()
        DBUtil = New CDBUtil
    End Sub

    ''' <summary>
    ''' Keeps only the comma-separated parts that parse as Long, so only numbers reach the SQL text.
    ''' For example, "3, x,7" becomes "3, 7", and Nothing or a list without numbers becomes "NULL",
    ''' so "IN (NULL)" matches no row.
    ''' </summary>
    Private Function ToIdList(ByVal ids As String) As String
        ' Nothing is checked before Split, because calling Split on Nothing would throw a
        ' NullReferenceException.
        If ids Is Nothing Then Return "NULL"
        Dim idList As New List(Of String)
        Dim part As String
        Dim id As Long
        For Each part In ids.Split(","c)
            ' Each part is re-emitted from the parsed Long, so " 007" becomes "7". Parts that
            ' overflow a Long fail TryParse and are dropped.
            If Long.TryParse(Trim(part), id) Then idList.Add(id.ToString())
        Next
        Return If(idList.Count = 0, "NULL", String.Join(", ", idList))
    End Function

    ''' <summary>
    ''' Runs two queries. The first reads which product levels belong to regionID. The second lists
    ''' the AutoSend ProductRegion rows of every other active shop or inventory. A level that sits
    ''' in two other regions appears once per region. A level that is in regionID is left out
    ''' entirely, including its rows for other regions.
    ''' </summary>
    Public Function ListShopNameNotInCurrentRegion(ByVal objCnn As MySqlConnection, ByVal regionID As Integer) As DataTable
        ' regionID is an Integer, so only its digits reach the SQL text.
        Dim strSQL As String = "Select ProductLevelID From ProductRegion Where RegionID = " & regionID
        Dim tbList As DataTable = DBUtil.List(strSQL, objCnn)

        Dim excludeShopCondition As String = ""
        Dim icount As Integer
        ' Collects every ProductLevelID already in the given region so the second query can
        ' exclude them.
        For icount = 0 To tbList.Rows.Count - 1
            excludeShopCondition = excludeShopCondition & tbList.Rows(icount).Item("ProductLevelID") & ", "
        Next

        ' Mid drops the trailing ", " left by the loop, so "4, 9, " becomes "4, 9". If the region
        ' has no rows, no NOT IN filter is added and every active shop or inventory with AutoSend
        ' is listed.
        If Trim(excludeShopCondition) <> "" Then excludeShopCondition = " AND pl.ProductLevelID NOT IN (" & Microsoft.VisualBasic.Mid(excludeShopCondition, 1, Len(excludeShopCondition) - 2) & ") "


        ' The comma join combined with the ProductLevelID equality in the WHERE clause acts as an
        ' inner join. A product level with no ProductRegion row is therefore never listed.
        strSQL = "Select pr.RegionID, pr.RegionName, pl.ProductLevelID, pl.ProductLevelName " & _
                "From ProductLevel pl, ProductRegion pr " & _
                "Where pl.Deleted = 0 AND  ((pl.IsShop = 1) OR (pl.IsInv = 1)) " & _
                excludeShopCondition & _
                " AND  pl.ProductLevelID = pr.ProductLevelID " & _
                "AND pr.AutoSend = 1 " & _
                "Order by RegionID, ProductLevelName "
        Return DBUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' regionID may hold several comma-separated IDs, for example "2,5". Unlike the NOT IN queries,
    ''' this one has no IsShop, IsInv or AutoSend filter, so every non-deleted level in those
    ''' regions is returned.
    ''' </summary>
    Public Function ListShopNameInRegion(ByVal objCnn As MySqlConnection, ByVal regionID As String) As DataTable
        Dim strSQL As String = "Select pl.ProductLevelID, pl.ProductLevelName, pr.RegionID, pr.RegionName,   " & _
                "pl.IPAddress, pl.DatabaseName " & _
                "From ProductLevel pl, ProductRegion pr " & _
                "Where pl.ProductLevelID = pr.ProductLevelID AND pl.Deleted = 0 " & _
                "AND pr.RegionID IN (" & ToIdList(regionID) & ") " & _
                "Order by ProductLevelName "
        Return DBUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Only the current region's own rows are excluded. A level that is in the current region and
    ''' also in region 3 still appears under region 3. ListShopNameNotInCurrentRegion would drop
    ''' that level entirely. There is no IsShop or IsInv filter.
    ''' </summary>
    Public Function ListActiveRegionAndShopName(ByVal objCnn As MySqlConnection, ByVal currentRegionID As Integer) As DataTable
        Dim strSQL As String = "Select pr.RegionID, pr.RegionName, pl.ProductLevelID, pl.ProductLevelName " & _
                       "From ProductLevel pl, ProductRegion pr " & _
                       "Where pr.ProductLevelID = pl.ProductLevelID AND pr.AutoSend = 1 AND pl.Deleted = 0 AND " & _
                       " pr.RegionID <> " & currentRegionID & " Order by pr.RegionID, ProductLevelID "

        Return DBUtil.List(strSQL, objCnn)
    End Function

    Public Function ListDataTypeFor(ByVal objCnn As MySqlConnection, ByVal dataFor As Integer) As DataTable
        ' Returns every TransferDataType column for the types linked to dataFor through
        ' TransferDataTypeFor. A type with no link row for that value is not returned.
        Dim strSQL As String = "Select tt.* From TransferDataTypeFor td, TransferDataType tt " & _
                               "Where td.DataTypeFor = " & dataFor & " AND td.DataTypeID = tt.DataTypeID " & _
                               "Order by DataTypeID "
        Return DBUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Uses the same two-step exclusion as ListShopNameNotInCurrentRegion. It also returns
    ''' DatabaseName and IPAddress, and keeps only ProductRegion rows whose ConnectionType is 0.
    ''' </summary>
    Public Function ListShopNotInCurrentRegionForDirectExportImport(ByVal objCnn As MySqlConnection, ByVal regionID As Integer) As DataTable
        Dim strSQL As String = "Select ProductLevelID From ProductRegion Where RegionID = " & regionID
        Dim tbList As DataTable = DBUtil.List(strSQL, objCnn)

        Dim excludeShopCondition As String = ""
        Dim icount As Integer
        For icount = 0 To tbList.Rows.Count - 1
            excludeShopCondition = excludeShopCondition & tbList.Rows(icount).Item("ProductLevelID") & ", "
        Next

        ' Same trimming as in ListShopNameNotInCurrentRegion. If the region has no rows, no shop
        ' is excluded.
        If Trim(excludeShopCondition) <> "" Then excludeShopCondition = " AND pl.ProductLevelID NOT IN (" & Microsoft.VisualBasic.Mid(excludeShopCondition, 1, Len(excludeShopCondition) - 2) & ") "


        strSQL = "Select pr.RegionID, pr.RegionName, pl.ProductLevelID, pl.ProductLevelName,  " & _
                "pl.DatabaseName, pl.IPAddress " & _
                "From ProductLevel pl, ProductRegion pr " & _
                "Where pl.Deleted = 0 AND  ((pl.IsShop = 1) OR (pl.IsInv = 1)) " & _
                excludeShopCondition & _
                " AND  pl.ProductLevelID = pr.ProductLevelID " & _
                "AND pr.AutoSend = 1 AND pr.ConnectionType = 0 " & _
                "Order by RegionID, ProductLevelName "
        Return DBUtil.List(strSQL, objCnn)
    End Function

    Public Function ListRegionName(ByVal objCnn As MySqlConnection, ByVal regionID As String) As DataTable
        ' Distinct is needed because several ProductRegion rows share one region, one per
        ' ProductLevelID. Without it, each region name would repeat once per level.
        Dim strSQL As String = "Select Distinct RegionID, RegionName " & _
                               "From ProductRegion " & _
                               "Where NOT (RegionName IS NULL) AND RegionName <> '' "

        ' In Visual Basic, Nothing compares equal to "", so both Nothing and an empty string list
        ' every named region.
        If regionID <> "" Then
            ' A non-empty value that contains no number, such as "abc", becomes IN (NULL) and
            ' returns no rows. An empty value lists all regions instead.
            strSQL = strSQL & " AND RegionID IN (" & ToIdList(regionID) & ") "
        End If
        strSQL = strSQL & " Order by RegionName "

        Return DBUtil.List(strSQL, objCnn)
    End Function

    Public Function ListShopInRegionHasDatabaseAtTerminal(ByVal objCnn As MySqlConnection, ByVal regionID As String) As DataTable
        ' Joins three tables. It keeps levels in the listed regions that have a
        ' ProgramPropertyValue row whose KeyID equals the ProductLevelID, with ProgramTypeID 1,
        ' PropertyID 106 and PropertyValue 1. Deleted levels are not filtered out here.
        Dim strSQL As String = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName " & _
                                "From ProductRegion pr, ProductLevel pl, ProgramPropertyValue pv " & _
                                "Where pr.ProductLevelID = pv.KeyID AND pv.ProgramTypeID = 1 AND " & _
                                "pr.RegionID IN (" & ToIdList(regionID) & ") AND " & _
                                " pv.PropertyID = " & 106 & " AND pv.PropertyValue = 1 AND " & _
                                " pr.ProductLevelID = pl.ProductLevelID "
        Return DBUtil.List(strSQL, objCnn)
    End Function

    Public Function IsComputerAccessShopInRegion(ByVal objCnn As MySqlConnection, ByVal regionID As Integer, ByVal comID As Integer) As Boolean
        ' Both parameters are Integers, so only digits are concatenated. The query matches
        ' ComputerAccess rows for this computer against any product level of the region.
        Dim strSQL As String = "Select ca.ComputerID " & _
                                "From ProductRegion pr, ComputerAccess ca " & _
                                "Where pr.RegionID = " & regionID & " AND pr.ProductLevelID = ca.ProductLevelID AND ca.ComputerID = " & comID
        Dim tbList As DataTable = DBUtil.List(strSQL, objCnn)
        ' Any matching row grants access. Duplicate rows do not change the result.
        If tbList.Rows.Count = 0 Then Return False
        Return True
    End Function
End Class
