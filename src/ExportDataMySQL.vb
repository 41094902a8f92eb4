' Builds DataSets for moving data between shop databases over a MySQL connection, running SELECT
' queries through CDBUtil.List and adding each result as a named DataTable to a DataSet the caller
' supplies, which is then returned. It also reads the transfer log tables to find the latest
' successful transfer date, and updates log rows to record an export's start time. Queries are
' built by string concatenation: string IDs pass through ReplaceSuitableStringForSQL, while
' numbers and date values go in as given. Because callers pass a DataSet in, running the same
' export twice on one DataSet adds a second table of the same name, which DataSet rejects.
Imports System.Windows.Forms
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class ExportDataMySQL

#Region "Export Except"

    ''' <summary>
    ''' Any error from the query yields an empty DataTable, so the caller sees no excluded tables
    ''' rather than an exception.
    ''' </summary>
    Private Shared Function GetExceptExportDataTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dataTypeID As Integer) As DataTable
        Dim sql As String
        sql = "Select * From TransferDataExceptTable Where DataTypeID = " & dataTypeID

        Try
            Return dbUtil.List(sql, objCnn)
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    ''' <summary>
    ''' Scans every row of the except list for a matching ExceptTableName. An empty list, such as
    ''' the one returned on error above, always gives False.
    ''' </summary>
    Private Function IsSkipThisTable(ByVal dtExcept As DataTable, ByVal tableName As String) As Boolean
        Dim n As Integer
        For n = 0 To dtExcept.Rows.Count - 1
            If dtExcept.Rows(n).Item("ExceptTableName") = tableName Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region

#Region "Transfer Log"

    ''' <summary>
    ''' Adds two tables for one sync: the TransferSyncDataLog header row and its
    ''' TransferSyncDataLogDetail rows, both filtered by the same quoted syncID.
    ''' </summary>
    Public Shared Function ExportTransferSyncDataLogDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsLog As DataSet, ByVal syncID As String) As DataSet
        Dim dt As DataTable
        Dim sql As String = "Select * From TransferSyncDataLog Where SyncID = '" & ReplaceSuitableStringForSQL(syncID) & "' "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "TransferSyncDataLog"
        dsLog.Tables.Add(dt)

        sql = "Select * From TransferSyncDataLogDetail Where SyncID = '" & ReplaceSuitableStringForSQL(syncID) & "' "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "TransferSyncDataLogDetail"
        dsLog.Tables.Add(dt)

        Return dsLog
    End Function

    Public Shared Function ExportTransferLogDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsLog As DataSet, ByVal logID As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer, ByVal fromComputerID As Integer, ByVal programFor As ProgramFor, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As DataTable
        Dim exportTypeColumn As String
        Dim shopJoinCondition As String

        ' The ExportType label is added as a constant column. For example, Branch with
        ' fromComputerID 5 gives T2B, Branch with 0 gives B2HQ, and HeadQuarter gives HQ2B
        ' whatever the computer ID.
        Select Case programFor
            Case ProgramFor.Branch
                If fromComputerID > 0 Then
                    exportTypeColumn = ", 'T2B' as ExportType "
                Else
                    exportTypeColumn = ", 'B2HQ' as ExportType "
                End If
            Case ProgramFor.HeadQuarter
                exportTypeColumn = ", 'HQ2B' as ExportType "
            Case Else
                exportTypeColumn = ", '' as ExportType "
        End Select

        Dim sql As String
        sql = ""
        ' Picks which shop's ProductLevel row supplies DatabaseName and IPAddress: the source shop
        ' when a computer ID is given, otherwise the destination shop.
        If fromComputerID > 0 Then
            shopJoinCondition = " td.FromShopID = pl.ProductLevelID "
        Else
            shopJoinCondition = " td.DestinationShopID = pl.ProductLevelID "
        End If

        ' Only these three modes build a query. Each reads a different log table, and only
        ' NormalMode also filters on GroupType.
        Select Case manageDataType
            Case ManageDataTypeMode.NormalMode
                sql = "Select td.*, pl.DatabaseName, pl.IPAddress " & exportTypeColumn & "From TransferDataLog td, ProductLevel pl Where LogID = " & logID & " AND GroupType = " & LOG_GROUPTYPE_EXPORTDATA & " AND  DataType = " & dataTypeID & " AND FromShopID = " & fromShopID & " AND " & shopJoinCondition
            Case ManageDataTypeMode.CentralizeMode
                sql = "Select td.*, pl.DatabaseName, pl.IPAddress " & exportTypeColumn & "From TransferDataLogForCentralize td, ProductLevel pl Where LogID = " & logID & " AND DataType = " & dataTypeID & " AND  FromShopID = " & fromShopID & " AND " & shopJoinCondition
            Case ManageDataTypeMode.AutoExportToHQ
                ' This mode adds constant StaffID -1, GroupType 0 and the requested DataType as
                ' columns, and does not filter on DataType.
                sql = "Select td.*, -1 as StaffID, 0 as GroupType, " & dataTypeID & " as DataType,  pl.DatabaseName, pl.IPAddress " & exportTypeColumn & "From TransferDataLogForAutoExportToHQ td, ProductLevel pl Where LogID = " & logID & " AND FromShopID = " & fromShopID & " AND " & shopJoinCondition
        End Select


        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "TransferLogDetailForExport"
        dsLog.Tables.Add(dt)

        Return dsLog
    End Function


    ''' <summary>
    ''' Adds the batch rows, joined to ProductLevel on their destination shop, and then the batch's
    ''' file rows, which are matched on BatchShopID instead of ShopID.
    ''' </summary>
    Public Shared Function ExportTransferLogBatchDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsLog As DataSet, ByVal batchID As Integer, ByVal batchShopID As Integer) As DataSet
        Dim dt As DataTable
        Dim sql As String
        sql = "Select td.*, pl.DatabaseName, pl.IPAddress From TransferDataLogBatchDetail td, ProductLevel pl Where td.BatchID = " & batchID & " AND td.ShopID = " & batchShopID & " AND  td.DestinationShopID = pl.ProductLevelID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "TransferDataLogBatchDetail"
        dsLog.Tables.Add(dt)

        sql = "Select td.* From TransferDataLogBatchFileDetail td Where td.BatchID = " & batchID & " AND td.BatchShopID = " & batchShopID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "TransferDataLogBatchFileDetail"
        dsLog.Tables.Add(dt)

        Return dsLog
    End Function

    ''' <summary>
    ''' dataTypeID goes straight into an IN list, so it may be one ID or a comma list such as "3,5".
    ''' startDateTime is inserted unquoted, so the caller must pass a ready SQL literal or NULL.
    ''' IsFromLastUpdate = 1 marks the rows that the NormalMode query in GetLastestTransferDataDate
    ''' looks for. Returns whatever sqlExecute returns.
    ''' </summary>
    Public Shared Function UpdateStartTimeFromLastUpdateDateInTransferLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal logID As Integer, ByVal groupType As Integer, ByVal dataTypeID As String, ByVal fromShopID As Integer, ByVal startDateTime As String) As Integer
        Dim sql As String = " Update TransferDataLog  Set CriteriaStartTime = " & startDateTime & ", IsFromLastUpdate = 1 " & _
" Where LogID = " & logID & " AND GroupType = " & groupType & " AND  DataType IN (" & dataTypeID & ") AND FromShopID = " & fromShopID
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function UpdateStartTimeFromLastUpdateDateInTransferSyncDataLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal syncID As String, ByVal startDateTime As String, ByVal exportDataFromAlreadyExportBit As Boolean) As Integer
        Dim isFromLastUpdate As Integer
        ' When the export reuses already exported data, the row is marked 2 with a NULL start
        ' time; otherwise it is marked 1 with the caller's start time.
        If exportDataFromAlreadyExportBit Then
            isFromLastUpdate = 2
            startDateTime = "NULL"
        Else
            isFromLastUpdate = 1
        End If

        Dim sql As String = " Update TransferSyncDataLog  Set CriteriaStartTime = " & startDateTime & ", IsFromLastUpdate = " & _
  isFromLastUpdate & "  Where SyncID = '" & ReplaceSuitableStringForSQL(syncID) & "' "
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    ''' <summary>
    ''' Single-ID overload: converts the ID to text and asks for no day offset.
    ''' </summary>
    Public Shared Function GetLastestTransferDataDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal dataTypeID As Integer, ByVal manageDataType As ManageDataTypeMode) As Date
        Return GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, CStr(dataTypeID), manageDataType, 0)
    End Function

    Public Shared Function GetLastestTransferDataDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal dataTypeID As String, ByVal manageDataType As ManageDataTypeMode, ByVal noDayBeforeLastedDate As Integer) As Date
        Dim sql As String = ""
        Dim dt As DataTable
        Dim dataTypeCondition As String
        ' A comma in dataTypeID switches to an IN list, so "4" gives DataType = 4 and "4,7" gives
        ' DataType IN (4,7).
        If InStr(dataTypeID, ",") > 0 Then
            dataTypeCondition = "DataType IN (" & dataTypeID & ")"
        Else
            dataTypeCondition = "DataType = " & dataTypeID & " "
        End If

        Select Case manageDataType
            Case ManageDataTypeMode.NormalMode
                sql = "Select Max(LogDateTime) as LogDateTime From TransferDataLog Where " & dataTypeCondition & " AND FromShopID = " & fromShopID & " AND  DestinationShopID = " & toShopID & " AND GroupType = " & LOG_GROUPTYPE_EXPORTDATA & " AND  ResultCode = " & LOG_RESULTCODE_IMPORTSUCCESS & " AND IsFromLastUpdate = 1 "
            Case ManageDataTypeMode.CentralizeMode
                sql = "Select Max(ExportDateTime) as LogDateTime From TransferDataLogForCentralize Where " & dataTypeCondition & " AND FromShopID = " & fromShopID & " AND  DestinationShopID = " & toShopID & " AND NOT (ImportDateTime IS NULL) "
            Case ManageDataTypeMode.AutoExportToHQ
                sql = "Select Max(ExportDateTime) as LogDateTime From TransferDataLogForAutoExportToHQ Where FromShopID = " & fromShopID & " AND " & dataTypeCondition & " AND  DestinationShopID = " & toShopID & " AND NOT (ImportDateTime IS NULL) "
            ' Both sync modes read the header and detail tables joined on SyncID. DataType is not
            ' prefixed here, so it resolves against whichever of the two tables has that column.
            Case ManageDataTypeMode.TransferSyncDataBetweenDBMode, ManageDataTypeMode.SyncPickTransactionData
                sql = "Select Max(ts.ExportDateTime) as LogDateTime From TransferSyncDataLog ts, TransferSyncDataLogDetail td Where ts.SyncID = td.SyncID AND " & dataTypeCondition & " AND ts.FromShopID = " & fromShopID & " AND  ts.DestinationShopID = " & toShopID & " AND NOT (ts.ImportDateTime IS NULL) "
        End Select

        ' MAX over no matching rows still returns one row holding NULL, so the DBNull branch is
        ' the usual no-history case. Both fallbacks return today's date at midnight minus ten
        ' years.
        dt = dbUtil.List(sql, objCnn)
        If dt.Rows.Count = 0 Then
            Return Now.Date.AddYears(-10)
        Else
            If Not IsDBNull(dt.Rows(0).Item("LogDateTime")) Then
                If noDayBeforeLastedDate = 0 Then
                    Return CDate(dt.Rows(0).Item("LogDateTime"))
                Else
                    ' Steps back from the latest date. For example, a latest date D with
                    ' noDayBeforeLastedDate 3 returns D minus 3 days, so that span is exported
                    ' again.
                    Return CDate(dt.Rows(0).Item("LogDateTime")).AddDays(-noDayBeforeLastedDate)
                End If
            Else
                Return Now.Date.AddYears(-10)
            End If
        End If
    End Function

#End Region

#Region "Export Computer Set"

    Public Shared Function ExportComputerSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsCom As DataSet, ByVal shopID As Integer, ByVal includeTSCTerminal As Boolean) As DataSet
        '1.	ComputerAccess
        '2.	ComputerName
        '3.	CheckerAccessPrinter
        '4.	TSC_Terminal
        Dim dt As New DataTable
        Dim sql As String = "Select * From ComputerAccess Where ProductLevelID = " & shopID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "ComputerAccess"
        dsCom.Tables.Add(dt)

        Dim n As Integer
        Dim lstComputerID As String = ""
        ' Collects the shop's computer IDs into a text list. For example, IDs 1, 2 and 3 become
        ' "1, 2, 3, ", and the trailing comma and space are then cut off to give "(1, 2, 3)".
        For n = 0 To dt.Rows.Count - 1
            lstComputerID &= dt.Rows(n).Item("ComputerID") & ", "
        Next

        ' When the shop has no computers, the list becomes (-1), which keeps the IN clauses below
        ' valid.
        If lstComputerID = "" Then
            lstComputerID = "(-1)"
        Else
            lstComputerID = "(" & Mid(lstComputerID, 1, Len(lstComputerID) - 2) & ")"
        End If

        sql = "Select * From ComputerName Where ComputerID IN " & lstComputerID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "ComputerName"
        dsCom.Tables.Add(dt)

        sql = "Select * From CheckerAccessPrinter Where ComputerID IN " & lstComputerID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "CheckerAccessPrinter"
        dsCom.Tables.Add(dt)

        ' TSC_Terminal rows are added only on request, so the DataSet holds this table only when
        ' includeTSCTerminal is True.
        If includeTSCTerminal Then
            sql = "Select * From TSC_Terminal Where ComputerID IN " & lstComputerID
            dt = dbUtil.List(sql, objCnn)
            dt.TableName = "TSC_Terminal"
            dsCom.Tables.Add(dt)
        End If

        ' Receipt header and footer rows are picked by shop, not by the computer list.
        sql = "Select * From ReceiptHeaderFooter Where ProductLevelID = " & shopID
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "ReceiptHeaderFooter"
        dsCom.Tables.Add(dt)

        Return dsCom
    End Function

#End Region

#Region "Export Question Define"
    Public Shared Function ExportQuestionDefineDetailDataSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsSale As DataSet) As DataSet
        Dim dt As DataTable
        Dim sql As String
        ' Joins against the per-computer table ExportSaleTransaction named with LoginComputerID,
        ' so that table must already hold this computer's transactions. Only their
        ' QuestionDefineDetail rows are exported.
        sql = "Select qd.* From QuestionDefineDetail qd, ExportSaleTransaction" & LoginComputerID & " est Where qd.ComputerID = est.ComputerID AND qd.TransactionID = est.TransactionID Order by qd.ComputerID "
        dt = dbUtil.List(sql, objCnn)
        dt.TableName = "QuestionDefineDetail"
        dsSale.Tables.Add(dt)

        Return dsSale
    End Function
#End Region

    ''' <summary>
    ''' The CREATE TABLE has no IF NOT EXISTS, so it fails when Export_DocumentData already exists.
    ''' The index covers all five key columns in the order listed. Returns the result of sqlExecute.
    ''' </summary>
    Public Shared Function CreateTableFor_ExportDocumentData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim sql As String
        sql = "CREATE TABLE Export_DocumentData ( " & _
                " ThreadID int NOT NULL DEFAULT '0', " & _
                " FromShopID int NOT NULL DEFAULT '0', " & _
                " ToShopID int NOT NULL DEFAULT '0', " & _
                " DocumentID int NOT NULL DEFAULT '0', " & _
                " ShopID int NOT NULL DEFAULT '0', " & _
                " ExportDateTime datetime NULL, " & _
                " INDEX(ThreadID, FromShopID, ToShopID, DocumentID, ShopID) " & _
                " ) ENGINE=InnoDB; "

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

End Class
