Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
Imports POSMySQLFront
Imports POSMySQL.POSControl
Imports System.Data.SqlClient
Imports ZipForge
Imports pRoMiSeMySQLBackupAndRestore.Backup
Imports AMS.Profile.Xml

Partial Public Class ExportDataMySQL

#Region "Export Report"


    ''' <summary>
    ''' Collects history and favorite-product data for one shop from MySQL into caller-supplied
    ''' DataSets, each table added under its source table name. ExportTransactionHistorySet builds
    ''' one date filter per date column, resolves the shop's computers through ComputerAccess, and
    ''' runs a select per history table, skipping optional tables that dtAllTable does not list.
    ''' ExportFavoriteProductSet reads the shop's favorite layout and, when the shop has none,
    ''' copies its master shop's rows relabelled to the shop. The two GetMasterShopID overloads work
    ''' as a pair: the first loads the shop's ProductLevel row and the second follows its
    ''' MasterShopLink.
    ''' </summary>
    Public Shared Function ExportTransactionHistorySet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsHist As DataSet, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal dtAllTable As DataTable, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim strSQL As String
        Dim dtHist As New DataTable
        Dim i As Integer
        Dim lastestTransferDate As Date

        Dim strComputerList As String
        Dim strMoveDateCondition As String
        Dim strPrintDateCondition As String
        Dim strRePrintDateCondition As String
        Dim strHistoryDateCondition As String
        Dim strCreateDateCondition As String
        Dim strChangeDateCondition As String
        Dim strManualSearchCondition As String

        ' With no dates given, the export is incremental: every condition gets only a lower bound
        ' taken from the last recorded transfer for this shop pair and transaction type, and no
        ' upper bound.
        If exportFromDate = "" And exportToDate = "" Then
            lastestTransferDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataTransactionType.ExportTransactionHistory, manageDataType)
            strMoveDateCondition = " MoveDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(lastestTransferDate) & " "
            ' ChangeDateTime is formatted with the date-and-time formatter, while the other
            ' columns use the date formatter.
            strChangeDateCondition = " ChangeDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(lastestTransferDate) & " "
            strPrintDateCondition = " PrintDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(lastestTransferDate) & " "
            strRePrintDateCondition = " RePrintDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(lastestTransferDate) & " "
            strHistoryDateCondition = " HistoryDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(lastestTransferDate) & " "
            strCreateDateCondition = " CreateDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(lastestTransferDate) & " "
            strManualSearchCondition = " SearchDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(lastestTransferDate) & " "
        Else
            strMoveDateCondition = ""
            strChangeDateCondition = ""
            strPrintDateCondition = ""
            strRePrintDateCondition = ""
            strHistoryDateCondition = ""
            strCreateDateCondition = ""
            strManualSearchCondition = ""
            ' The given dates are inserted into the SQL as they stand, so callers must pass
            ' ready-made MySQL date literals; each bound is wrapped in parentheses so the two can
            ' be joined.
            If exportFromDate <> "" Then
                strMoveDateCondition = " (MoveDateTime >= " & exportFromDate & ") "
                strChangeDateCondition = " (ChangeDateTime >= " & exportFromDate & ") "
                strPrintDateCondition = " (PrintDateTime >= " & exportFromDate & ") "
                strRePrintDateCondition = " (RePrintDateTime >= " & exportFromDate & ") "
                strHistoryDateCondition = " (HistoryDateTime >= " & exportFromDate & ") "
                strCreateDateCondition = " (CreateDateTime >= " & exportFromDate & ") "
                strManualSearchCondition = " (SearchDateTime >= " & exportFromDate & ") "
            End If
            ' " AND " is added only when a lower bound already exists. For example, from
            ' '2020-01-01' and to '2020-01-31' give " (MoveDateTime >= '2020-01-01')  AND
            ' (MoveDateTime <= '2020-01-31') ", while a to-date alone gives just the upper bound.
            If exportToDate <> "" Then
                If strMoveDateCondition <> "" Then
                    strMoveDateCondition = strMoveDateCondition & " AND "
                    strChangeDateCondition = strChangeDateCondition & " AND "
                    strPrintDateCondition = strPrintDateCondition & " AND "
                    strRePrintDateCondition = strRePrintDateCondition & " AND "
                    strHistoryDateCondition = strHistoryDateCondition & " AND "
                    strCreateDateCondition = strCreateDateCondition & " AND "
                    strManualSearchCondition = strManualSearchCondition & " AND "
                End If
                strMoveDateCondition = strMoveDateCondition & " (MoveDateTime <= " & exportToDate & ") "
                strChangeDateCondition = strChangeDateCondition & " (ChangeDateTime <= " & exportToDate & ") "
                strPrintDateCondition = strPrintDateCondition & " (PrintDateTime <= " & exportToDate & ") "
                strRePrintDateCondition = strRePrintDateCondition & " (RePrintDateTime <= " & exportToDate & ") "
                strHistoryDateCondition = strHistoryDateCondition & " (HistoryDateTime <= " & exportToDate & ") "
                strCreateDateCondition = strCreateDateCondition & " (CreateDateTime <= " & exportToDate & ") "
                strManualSearchCondition = strManualSearchCondition & " (SearchDateTime <= " & exportToDate & ") "
            End If
            If strMoveDateCondition = "" Then
                strMoveDateCondition = " (MoveDateTime Is NOT NULL)) "
                strChangeDateCondition = " (ChangeDateTime Is NOT NULL)) "
                strPrintDateCondition = " (PrintDateTime Is NOT NULL)) "
                strRePrintDateCondition = " (RePrintDateTime Is NOT NULL)) "
                strHistoryDateCondition = " (HistoryDateTime Is NOT NULL)) "
                strCreateDateCondition = " (CreateDateTime Is NOT NULL)) "
                strManualSearchCondition = " (SearchDateTime Is NOT NULL)) "
            End If
        End If

        ' Most history tables are keyed by computer rather than by shop, so the shop's computers
        ' are found first and are used to filter those tables.
        strSQL = "Select Distinct ComputerID From ComputerAccess Where ProductLevelID = " & fromShopID
        dtHist = dbUtil.List(strSQL, objCnn)
        strComputerList = ""
        For i = 0 To dtHist.Rows.Count - 1
            strComputerList = strComputerList & (dtHist.Rows(i).Item("ComputerID") & ", ")
        Next
        ' An empty result becomes "(-1)" so the IN clause stays valid SQL. Otherwise the trailing
        ' ", " is cut off: IDs 3 and 7 build "3, 7, ", which becomes "(3, 7)".
        If strComputerList = "" Then
            strComputerList = "(-1)"
        Else
            strComputerList = "(" & Mid(strComputerList, 1, Len(strComputerList) - 2) & ")"
        End If

        'Change
        strSQL = "Select * From HistoryOfChangeDetailSubmitOrder Where ComputerID IN " & strComputerList & " AND " & strChangeDateCondition & "Order by ComputerID, HistoryID "
        ' Each condition string ends with a space, which keeps it apart from the "Order by" joined
        ' straight after it. dtHist is then reassigned to a new table, so the tables already added
        ' stay in the DataSet.
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "HistoryOfChangeDetailSubmitOrder"
        ' DataSet.Tables.Add throws if a table with the same name is already present, so dsHist
        ' must not already hold any of these table names.
        dsHist.Tables.Add(dtHist)

        ' Both move-history tables share the MoveDateTime condition.
        strSQL = "Select * From HistoryOfMoveOrderDetail Where ComputerID IN " & strComputerList & " AND " & strMoveDateCondition & "Order by ComputerID, HistoryID "
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "HistoryOfMoveOrderDetail"
        dsHist.Tables.Add(dtHist)

        strSQL = "Select * From HistoryOfMoveTable Where ComputerID IN " & strComputerList & " AND " & strMoveDateCondition & "Order by ComputerID, HistoryID "
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "HistoryOfMoveTable"
        dsHist.Tables.Add(dtHist)

        strSQL = "Select * From HistoryOfPrintBillDetail Where ComputerID IN " & strComputerList & " AND " & strPrintDateCondition & "Order by ComputerID, HistoryID "
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "HistoryOfPrintBillDetail"
        dsHist.Tables.Add(dtHist)

        strSQL = "Select * From HistoryOfRePrintOrderDetail Where ComputerID IN " & strComputerList & " AND " & strRePrintDateCondition & "Order by ComputerID, HistoryID "
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "HistoryOfRePrintOrderDetail"
        dsHist.Tables.Add(dtHist)

        ' Optional tables are queried only when dtAllTable lists them, so databases without those
        ' tables can still be exported.
        If IsTableExist(dtAllTable, "HistoryOfChangePromotionDetail") = True Then
            strSQL = "Select * From HistoryOfChangePromotionDetail Where ComputerID IN " & strComputerList & " AND " & strChangeDateCondition & "Order by ComputerID, HistoryID "
            dtHist = dbUtil.List(strSQL, objCnn)
            dtHist.TableName = "HistoryOfChangePromotionDetail"
            dsHist.Tables.Add(dtHist)
        End If

        ' Feature history is filtered by shop instead of by the computer list.
        strSQL = "Select * From HistoryOfFeatureOnComputer Where ProductLevelID = " & fromShopID & " AND " & strHistoryDateCondition & "Order by ProductLevelID "
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "HistoryOfFeatureOnComputer"
        dsHist.Tables.Add(dtHist)

        ' Cash-out bill history reuses the PrintDateTime condition built for printed bills.
        strSQL = "Select * From HistoryOfPrintCashOutBillDetail Where ComputerID IN " & strComputerList & " AND " & strPrintDateCondition & "Order by ComputerID, HistoryID "
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "HistoryOfPrintCashOutBillDetail"
        dsHist.Tables.Add(dtHist)

        strSQL = "Select * From HistoryOfCreateTransactionFromVoidTransaction Where ComputerID IN " & strComputerList & " AND " & strCreateDateCondition & "Order by ComputerID, HistoryID "
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "HistoryOfCreateTransactionFromVoidTransaction"
        dsHist.Tables.Add(dtHist)

        ' ReasonOrderDetail is filtered with the HistoryDateTime condition.
        strSQL = "Select * From ReasonOrderDetail Where ComputerID IN " & strComputerList & " AND " & strHistoryDateCondition & "Order by ComputerID, HistoryID "
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "ReasonOrderDetail"
        dsHist.Tables.Add(dtHist)

        strSQL = "Select * From HistoryOfCreateCouponVoucher Where ProductLevelID = " & fromShopID & " AND " & strCreateDateCondition & "Order by ProductLevelID "
        dtHist = dbUtil.List(strSQL, objCnn)
        dtHist.TableName = "HistoryOfCreateCouponVoucher"
        dsHist.Tables.Add(dtHist)

        If IsTableExist(dtAllTable, "HistoryOfSkipCalculateSCDetail") = True Then
            ' Service-charge skip history reuses the ChangeDateTime condition.
            strSQL = "Select * From HistoryOfSkipCalculateSCDetail Where ComputerID IN " & strComputerList & " AND " & strChangeDateCondition & "Order by ComputerID, HistoryID "
            dtHist = dbUtil.List(strSQL, objCnn)
            dtHist.TableName = "HistoryOfSkipCalculateSCDetail"
            dsHist.Tables.Add(dtHist)
        End If

        If IsTableExist(dtAllTable, "BuffetChangeTimeHistory") = True Then
            ' Buffet time changes are filtered by shop, not by computer.
            strSQL = "Select * From BuffetChangeTimeHistory Where ProductLevelID = " & fromShopID & " AND " & strChangeDateCondition & "Order by ProductLevelID, HistoryID "
            dtHist = dbUtil.List(strSQL, objCnn)
            dtHist.TableName = "BuffetChangeTimeHistory"
            dsHist.Tables.Add(dtHist)
        End If

        If IsTableExist(dtAllTable, "HistoryOfManualSearchMember") = True Then
            strSQL = "Select * From HistoryOfManualSearchMember Where ProductLevelID = " & fromShopID & " AND " & strManualSearchCondition & "Order by ProductLevelID, HistoryID "
            dtHist = dbUtil.List(strSQL, objCnn)
            dtHist.TableName = "HistoryOfManualSearchMember"
            dsHist.Tables.Add(dtHist)
        End If

        'สำหรับการแก้ไข Full Tax Invoice
        If IsTableExist(dtAllTable, "HistoryOfEditFullTaxInvoice") = True Then
            ' Tax invoice edit history is matched through FullTaxInvoiceComputerID rather than
            ' ComputerID.
            strSQL = "Select * From HistoryOfEditFullTaxInvoice Where FullTaxInvoiceComputerID IN " & strComputerList & " AND " & strHistoryDateCondition & "Order by FullTaxInvoiceComputerID, HistoryID "
            dtHist = dbUtil.List(strSQL, objCnn)
            dtHist.TableName = "HistoryOfEditFullTaxInvoice"
            dsHist.Tables.Add(dtHist)
        End If
        ' The DataSet passed in is the one returned, now holding the added tables.
        Return dsHist
    End Function

    Public Shared Function ExportFavoriteProductSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsProduct As DataSet, ByVal shopID As Integer, ByVal dtAllTable As DataTable) As DataSet
        Dim strSQL As String
        Dim dtProduct As New DataTable
        Dim i As Integer

        ' The master shop is looked up once and reused as the fallback source for both shop-level
        ' favorite tables.
        Dim masterShopID As Integer = GetMasterShopID(dbUtil, objCnn, shopID)
        strSQL = "Select * From FavoriteProducts Where ProductLevelID = " & shopID
        dtProduct = dbUtil.List(strSQL, objCnn)
        ' The shop's own favorites take precedence. The master's rows are used only when the shop
        ' has none and actually has a different master.
        If dtProduct.Rows.Count = 0 And masterShopID <> shopID Then
            strSQL = "Select * From FavoriteProducts Where ProductLevelID = " & masterShopID
            dtProduct = dbUtil.List(strSQL, objCnn)
            ' The copied rows are given the requesting shop's ID, so they appear as that shop's
            ' favorites. For example, if shop 5 has none and its master is 1, shop 1's rows are
            ' exported with ProductLevelID 5.
            For i = 0 To dtProduct.Rows.Count - 1
                dtProduct.Rows(i).Item("ProductLevelID") = shopID
            Next
        End If
        dtProduct.TableName = "FavoriteProducts"
        dsProduct.Tables.Add(dtProduct)

        strSQL = "Select * From FavoriteProductPageIndex Where ProductLevelID = " & shopID
        dtProduct = dbUtil.List(strSQL, objCnn)
        ' Page indexes use the same fallback and relabelling as the favorite products above.
        If dtProduct.Rows.Count = 0 And masterShopID <> shopID Then
            strSQL = "Select * From FavoriteProductPageIndex Where ProductLevelID = " & masterShopID
            dtProduct = dbUtil.List(strSQL, objCnn)
            For i = 0 To dtProduct.Rows.Count - 1
                dtProduct.Rows(i).Item("ProductLevelID") = shopID
            Next
        End If
        dtProduct.TableName = "FavoriteProductPageIndex"
        dsProduct.Tables.Add(dtProduct)

        ' This table has no shop filter, so every row is exported.
        strSQL = "Select * From FavoriteProductComputerDescription "
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "FavoriteProductComputerDescription"
        dsProduct.Tables.Add(dtProduct)

        If IsTableExist(dtAllTable, "FavoriteProductComputerUsingType") = True Then
            ' This joins ComputerAccess so that only usage types for the shop's computers are
            ' kept; "Select *" returns the columns of both joined tables.
            strSQL = "Select * From FavoriteProductComputerUsingType fc, ComputerAccess c Where c.ComputerID = fc.ComputerID AND c.ProductLevelID = " & shopID
            dtProduct = dbUtil.List(strSQL, objCnn)
            dtProduct.TableName = "FavoriteProductComputerUsingType"
            dsProduct.Tables.Add(dtProduct)
        End If

        Return dsProduct
    End Function

    ''' <summary>
    ''' Loads the shop's own ProductLevel row and passes it to the overload, with shopID as the
    ''' default result.
    ''' </summary>
    Private Shared Function GetMasterShopID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As Integer
        Dim strSQL As String
        Dim dtShopData As New DataTable
        strSQL = "Select * From ProductLevel Where ProductLevelID = " & shopID
        dtShopData = dbUtil.List(strSQL, objCnn)

        Return GetMasterShopID(dbUtil, objCnn, dtShopData, shopID)
    End Function

    ''' <summary>
    ''' Looks for the row whose ProductLevelID equals defaultShopID and follows its MasterShopLink.
    ''' The result falls back to defaultShopID when no row matches, the link is 0, or no shop
    ''' carries that link.
    ''' </summary>
    Private Shared Function GetMasterShopID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dtShopData As DataTable, ByVal defaultShopID As Integer) As Integer
        Dim i As Integer
        Dim masterShopID As Integer
        Dim dtMasterShopData As New DataTable
        Dim strSQL As String
        masterShopID = defaultShopID
        For i = 0 To dtShopData.Rows.Count - 1
            If dtShopData.Rows(i).Item("ProductLevelID") = defaultShopID Then
                ' A MasterShopLink of 0 means the shop has no master, so the loop ends and the
                ' default is kept.
                If dtShopData.Rows(i).Item("MasterShopLink") = 0 Then
                    Exit For
                Else
                    ' The master is the shop whose MasterShop column equals this link. For
                    ' example, if shop 5 has link 2 and shop 1 has MasterShop 2, the result is 1.
                    ' If several shops match, the first row returned is used.
                    strSQL = "Select ProductLevelID From ProductLevel Where MasterShop = " & dtShopData.Rows(i).Item("MasterShopLink")
                    dtMasterShopData = dbUtil.List(strSQL, objCnn)
                    If dtMasterShopData.Rows.Count = 0 Then
                        masterShopID = defaultShopID
                    Else
                        masterShopID = dtMasterShopData.Rows(0).Item("ProductLevelID")
                    End If
                    ' Only the first row matching defaultShopID is examined.
                    Exit For
                End If
            End If
        Next
        Return masterShopID
    End Function


#End Region

End Class
