' Records and maintains data-transfer bookkeeping in a MySQL database through shared functions.
' Each function builds one SQL string by concatenation and passes it to CDBUtil's List or
' sqlExecute, sometimes with a caller-supplied transaction. Most insert helpers first read the
' largest existing ID for the source shop and add one, so numbering restarts at 1 for each shop,
' and they return the new ID that later update and delete calls need. Date and time arguments are
' spliced in without quotes, so callers must pass a value MySQL accepts in place, or the word
' NULL. A per-computer temp table must be created before import rows are written to it and read
' back, and dropped afterward.
Imports pRoMiSeUtil
Imports POSDBSQLFront

''' <summary>
''' Holds no state: every member is Shared and works only through the dbUtil, connection and
''' transaction passed in, so the caller owns connection and transaction lifetime.
''' </summary>
Friend Class ManageTransferLogMySQL


    ''' <summary>
    ''' Allocates the next LogID for fromShopID and writes one TransferDataLog row without a
    ''' transaction. The returned ID, together with groupType, dataTypeID and fromShopID, is the
    ''' four-part key that UpdateResultCodeInTransferLog and DeleteTransferLog match on.
    ''' </summary>
    Public Shared Function InsertNewTransferLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                 ByVal groupType As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer, ByVal toShopID As Integer, _
                                 ByVal fileName As String, ByVal staffID As Integer, ByVal logTime As String, ByVal criteriaStartTime As String, ByVal criteriaEndTime As String, _
                                 ByVal isFromLastUpdate As Integer, ByVal batchID As Integer, ByVal batchShopID As Integer, ByVal resultCode As Integer) As Integer
        Dim Sql As String
        '* Get New LogID 
        Sql = "Select Max(LogID) as NewID From TransferDataLog Where FromShopID = " & fromShopID
        Dim dtNewLogID As DataTable = dbUtil.List(Sql, objCnn)
        Dim NewLogID As Integer
        ' Max over a shop with no rows still yields one row whose NewID is NULL, which is why
        ' Rows(0) is read without a count check and NULL maps to 1. Example: if the shop's highest
        ' LogID is 41, the new LogID is 42.
        If IsDBNull(dtNewLogID.Rows(0)("NewID")) Then
            NewLogID = 1
        Else
            NewLogID = dtNewLogID.Rows(0)("NewID") + 1
        End If

        ' An empty criteria time becomes the SQL keyword NULL. Any other value is inserted exactly
        ' as given, so it must already be a complete literal.
        If criteriaStartTime = "" Then
            criteriaStartTime = "NULL"
        End If
        If criteriaEndTime = "" Then
            criteriaEndTime = "NULL"
        End If

        ' A batchShopID of 0 selects the statement that omits BatchID and BatchShopID, so the
        ' table's defaults apply and batchID is ignored. Both branches write logTime into both
        ' LogDateTime and UpdateDate.
        If batchShopID = 0 Then
            Sql = "Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, " & _
                       " FileName, StaffID, LogDateTime, CriteriaStartTime, CriteriaEndTime, " & _
                       "IsFromLastUpdate, UpdateDate, ResultCode) " & _
                       "VALUES(" & NewLogID & ", " & groupType & ", " & dataTypeID & ", " & fromShopID & ", " & _
                       toShopID & ", '" & ReplaceSuitableStringForSQL(fileName) & "', " & staffID & ", " & logTime & ", " & criteriaStartTime & ", " & criteriaEndTime & ", " & _
                       isFromLastUpdate & ", " & logTime & ", " & resultCode & " ) "
        Else
            Sql = "Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, " & _
                       " FileName, StaffID, LogDateTime, CriteriaStartTime, CriteriaEndTime, " & _
                       "IsFromLastUpdate, BatchID, BatchShopID, UpdateDate, ResultCode) " & _
                       "VALUES(" & NewLogID & ", " & groupType & ", " & dataTypeID & ", " & fromShopID & ", " & _
                       toShopID & ", '" & ReplaceSuitableStringForSQL(fileName) & "', " & staffID & ", " & logTime & ", " & criteriaStartTime & ", " & criteriaEndTime & ", " & _
                       isFromLastUpdate & ", " & batchID & ", " & batchShopID & ", " & logTime & ", " & resultCode & " ) "
        End If
        dbUtil.sqlExecute(Sql, objCnn)

        Return NewLogID
    End Function

    ''' <summary>
    ''' Transactional variant. A logID of -1 asks for a freshly allocated ID; any other value is
    ''' stored as given, which lets a caller keep an ID it already holds. The Max query is sent with
    ''' objTrans, so it reads through the same transaction as the insert.
    ''' </summary>
    Public Shared Function InsertNewTransferLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                 ByVal logID As Integer, ByVal groupType As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer, ByVal toShopID As Integer, _
                                 ByVal fileName As String, ByVal staffID As Integer, ByVal logTime As String, ByVal criteriaStartTime As String, ByVal criteriaEndTime As String, _
                                 ByVal isFromLastUpdate As Integer, ByVal batchID As Integer, ByVal batchShopID As Integer, ByVal resultCode As Integer) As Integer
        Dim Sql As String
        '* Get New LogID 
        Dim NewLogID As Integer
        If logID <> -1 Then
            NewLogID = logID
        Else
            Sql = "Select Max(LogID) as NewID From TransferDataLog Where FromShopID = " & fromShopID
            Dim dtNewLogID As DataTable = dbUtil.List(Sql, objCnn, objTrans)

            If IsDBNull(dtNewLogID.Rows(0)("NewID")) Then
                NewLogID = 1
            Else
                NewLogID = dtNewLogID.Rows(0)("NewID") + 1
            End If
        End If

        If criteriaStartTime = "" Then
            criteriaStartTime = "NULL"
        End If
        If criteriaEndTime = "" Then
            criteriaEndTime = "NULL"
        End If

        If batchShopID = 0 Then
            Sql = "Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, " & _
                       " FileName, StaffID, LogDateTime, CriteriaStartTime, CriteriaEndTime, " & _
                       "IsFromLastUpdate, UpdateDate, ResultCode) " & _
                       "VALUES(" & NewLogID & ", " & groupType & ", " & dataTypeID & ", " & fromShopID & ", " & _
                       toShopID & ", '" & ReplaceSuitableStringForSQL(fileName) & "', " & staffID & ", " & logTime & ", " & criteriaStartTime & ", " & criteriaEndTime & ", " & _
                       isFromLastUpdate & ", " & logTime & ", " & resultCode & " ) "
        Else
            Sql = "Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, " & _
                       " FileName, StaffID, LogDateTime, CriteriaStartTime, CriteriaEndTime, " & _
                       "IsFromLastUpdate, BatchID, BatchShopID, UpdateDate, ResultCode) " & _
                       "VALUES(" & NewLogID & ", " & groupType & ", " & dataTypeID & ", " & fromShopID & ", " & _
                       toShopID & ", '" & ReplaceSuitableStringForSQL(fileName) & "', " & staffID & ", " & logTime & ", " & criteriaStartTime & ", " & criteriaEndTime & ", " & _
                       isFromLastUpdate & ", " & batchID & ", " & batchShopID & ", " & logTime & ", " & resultCode & " ) "
        End If
        dbUtil.sqlExecute(Sql, objCnn, objTrans)

        Return NewLogID
    End Function

    ''' <summary>
    ''' Changes only ResultCode on the row matched by LogID, GroupType, DataType and FromShopID, and
    ''' leaves UpdateDate as it was. It returns whatever sqlExecute returns.
    ''' </summary>
    Public Shared Function UpdateResultCodeInTransferLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                             ByVal logID As Integer, ByVal groupType As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer, ByVal resultCode As Integer) As Integer
        Dim Sql As String
        Sql = " Update TransferDataLog " & _
                " Set ResultCode = " & resultCode & " " & _
                " Where LogID = " & logID & " AND GroupType = " & groupType & " AND " & _
                " DataType = " & dataTypeID & " AND FromShopID = " & fromShopID
        Return dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Transactional variant that also overwrites UpdateDate with updateTime, which must be a ready
    ''' SQL literal.
    ''' </summary>
    Public Shared Function UpdateResultCodeInTransferLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                  ByVal logID As Integer, ByVal groupType As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer, _
                                                  ByVal updateTime As String, ByVal resultCode As Integer) As Integer
        Dim Sql As String
        Sql = " Update TransferDataLog " & _
                " Set ResultCode = " & resultCode & ", UpdateDate = " & updateTime & " " & _
                " Where LogID = " & logID & " AND GroupType = " & groupType & " AND " & _
                " DataType = " & dataTypeID & " AND FromShopID = " & fromShopID
        Return dbUtil.sqlExecute(Sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Removes the row with the same four-part key that the update methods use. Nothing here checks
    ''' whether any row matched.
    ''' </summary>
    Public Shared Function DeleteTransferLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                     ByVal logID As Integer, ByVal groupType As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer) As Integer
        Dim Sql As String
        Sql = "Delete From TransferDataLog Where LogID = " & logID & " AND GroupType = " & groupType & " AND " & _
                "DataType = " & dataTypeID & " AND  FromShopID = " & fromShopID
        dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Allocates the next LogID for fromShopID in TransferDataLogForAutoExportToHQ and inserts a
    ''' row with ImportDateTime set to NULL. This numbering is separate from the TransferDataLog
    ''' numbering.
    ''' </summary>
    Public Shared Function InsertNewTransferLogForAutoExportToHQ(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal fromShopID As Integer, ByVal destinationShopID As Integer, _
                                             ByVal exportTime As String, ByVal resultCode As Integer, ByVal exportToHQ As Integer, ByVal dataType As Integer) As Integer
        Dim Sql As String
        '* Get New LogID 
        Sql = "Select Max(LogID) as NewID From TransferDataLogForAutoExportToHQ Where FromShopID = " & fromShopID
        Dim dtNewLogID As DataTable = dbUtil.List(Sql, objCnn)
        Dim NewLogID As Integer
        If IsDBNull(dtNewLogID.Rows(0)("NewID")) Then
            NewLogID = 1
        Else
            NewLogID = dtNewLogID.Rows(0)("NewID") + 1
        End If


        Sql = "Insert INTO TransferDataLogForAutoExportToHQ(LogID, FromShopID, DestinationShopID, " & _
                        " ExportDateTime, ImportDateTime, LogResultCode, IsExportToHQ, DataType) " & _
                        "VALUES(" & NewLogID & ", " & fromShopID & ", " & destinationShopID & ", " & exportTime & ", " & _
                        "NULL" & ", " & resultCode & ", " & exportToHQ & ", " & dataType & ") "
        dbUtil.sqlExecute(Sql, objCnn)

        Return NewLogID
    End Function

    ''' <summary>
    ''' Writes a row under a caller-chosen logID. It first deletes any row with the same FromShopID
    ''' and LogID, so repeating the call replaces the entry instead of duplicating it. Both
    ''' statements are sent with objTrans, and importTime is inserted as given.
    ''' </summary>
    Public Shared Function InsertNewTransferLogForAutoExportToHQ(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                             ByVal logID As Integer, ByVal fromShopID As Integer, ByVal destinationShopID As Integer, _
                                         ByVal exportTime As String, ByVal importTime As String, ByVal resultCode As Integer, ByVal exportToHQ As Integer, ByVal dataType As Integer) As Integer
        Dim Sql As String
        '* Delete Transfer Log For Auto Export To HQ With Same LogID, FromShopID If Have
        Sql = "Delete From TransferDataLogForAutoExportToHQ Where FromShopID = " & fromShopID & " AND LogID = " & logID
        dbUtil.sqlExecute(Sql, objCnn, objTrans)

        Sql = "Insert INTO TransferDataLogForAutoExportToHQ(LogID, FromShopID, DestinationShopID, " & _
                       " ExportDateTime, ImportDateTime, LogResultCode, IsExportToHQ, DataType) " & _
                       "VALUES(" & logID & ", " & fromShopID & ", " & destinationShopID & ", " & exportTime & ", " & _
                       importTime & ", " & resultCode & ", " & exportToHQ & ", " & dataType & ") "
        Return dbUtil.sqlExecute(Sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Deletes by FromShopID and LogID, the same pair that the transactional insert clears before
    ''' writing.
    ''' </summary>
    Public Shared Function DeleteTransferLogForAutoExportToHQ(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                     ByVal logID As Integer, ByVal fromShopID As Integer) As Integer
        Dim Sql As String
        Sql = "Delete From TransferDataLogForAutoExportToHQ Where FromShopID = " & fromShopID & " AND LogID = " & logID
        dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Deletes TransferDataLog rows whose LogDateTime is earlier than the first day of the month
    ''' twelve months back. Any exception is swallowed, so a failed purge never reaches the caller.
    ''' </summary>
    Public Shared Function DeleteTransferLogForMoreThan12Month(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim Sql As String

        '* Default beginDate will be on the first of month but 12 months earlier
        Dim systemDate As Date = Now
        Dim defaultOfBeginDate As Date = systemDate.AddMonths(-12)
        ' AddDays(1 - Day) moves to day 1 of the shifted month. Example: run on the 15th,
        ' AddMonths(-12) gives the 15th a year earlier, and AddDays(-14) gives the 1st. If
        ' AddMonths clamps a 31st to a 30th, AddDays(-29) still lands on the 1st.
        Dim beginDate As String = FormatDateForMySQL(defaultOfBeginDate.AddDays(1 - defaultOfBeginDate.Day))

        Sql = "Delete From TransferDataLog Where LogDateTime < " & beginDate
        Try
            dbUtil.sqlExecute(Sql, objCnn)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Uses the same first-of-month cutoff, six months back, against ExportDateTime of the
    ''' auto-export-to-HQ log. Errors are likewise ignored.
    ''' </summary>
    Public Shared Function DeleteTransferLogForAutoExportToHQMoreThan6Month(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim Sql As String

        '* Default beginDate will be on the first of month but 6 months earlier
        Dim systemDate As Date = Now
        Dim defaultOfBeginDate As Date = systemDate.AddMonths(-6)
        Dim beginDate As String = FormatDateForMySQL(defaultOfBeginDate.AddDays(1 - defaultOfBeginDate.Day))

        Sql = "Delete From TransferDataLogForAutoExportToHQ Where ExportDateTime < " & beginDate
        Try
            dbUtil.sqlExecute(Sql, objCnn)
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Numbers errors by ErrorID for each fromShopID, using the same Max-plus-one rule as the log
    ''' inserts (NULL gives 1). errorMessage is stored as a quoted string after
    ''' ReplaceSuitableStringForSQL.
    ''' </summary>
    Public Shared Function InsertNewTransferErrorLogForAutoExportToHQ(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal fromShopID As Integer, ByVal destinationShopID As Integer, _
                                            ByVal errorTime As String, ByVal errorMessage As String) As Integer
        Dim Sql As String
        '* Get New LogID 
        Sql = "Select Max(ErrorID) as NewID From TransferDataErrorLogForAutoExportToHQ Where FromShopID = " & fromShopID
        Dim dtNewLogID As DataTable = dbUtil.List(Sql, objCnn)
        Dim NewLogID As Integer
        If IsDBNull(dtNewLogID.Rows(0)("NewID")) Then
            NewLogID = 1
        Else
            NewLogID = dtNewLogID.Rows(0)("NewID") + 1
        End If

        Sql = "Insert INTO TransferDataErrorLogForAutoExportToHQ(ErrorID, FromShopID, DestinationShopID, ErrorDateTime, ErrorMessage) " & _
                       "VALUES(" & NewLogID & ", " & fromShopID & ", " & destinationShopID & ", " & errorTime & ", '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(errorMessage) & "' ) "
        dbUtil.sqlExecute(Sql, objCnn)

        Return NewLogID
    End Function

    ''' <summary>
    ''' Starts the temp table lifecycle. This must run before InsertTransferExportLogIntoTempTable,
    ''' and the readers that follow all expect the table to exist. The LoginComputerID suffix gives
    ''' each value its own table name.
    ''' </summary>
    Public Shared Function CreateTransferLogTempForCurrentImport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim Sql As String

        '* First delete If exists
        Sql = "Drop Table If Exists TransferLogTempForImport" & LoginComputerID & ";"
        dbUtil.sqlExecute(Sql, objCnn)

        '* Create TransferLogTempForImport Table
        Sql = "Create Table If Not Exists TransferLogTempForImport" & LoginComputerID & " (LogID int Not Null, " & _
                "GroupType int NOT NULL, DataType int NOT NULL, FromShopID int NOT NULL, " & _
                "  ToShopID int NOT NULL, ResultCode int NOT NULL); "
        ' The table has no key or index, only NOT NULL columns, so nothing prevents the same log
        ' from being inserted more than once.
        dbUtil.sqlExecute(Sql, objCnn)

    End Function

    ''' <summary>
    ''' If Exists makes this harmless when the table was never created or has already been dropped.
    ''' </summary>
    Public Shared Function DropTransferLogTempForCurrentImport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim Sql As String
        Sql = "Drop Table If Exists TransferLogTempForImport" & LoginComputerID & ";"
        dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Adds one row per imported log to this computer's temp table. Because the table has no key,
    ''' inserting the same log twice leaves two rows.
    ''' </summary>
    Public Shared Function InsertTransferExportLogIntoTempTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                             ByVal logID As Integer, ByVal groupType As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal resultCode As Integer) As Integer
        Dim Sql As String
        Sql = "Insert INTO TransferLogTempForImport" & LoginComputerID & "(LogID, GroupType, DataType, " & _
                        " FromShopID, ToShopID, ResultCode) " & _
                        "VALUES(" & logID & ", " & groupType & ", " & dataTypeID & ", " & fromShopID & ", " & _
                        toShopID & ", " & resultCode & " ) "
        dbUtil.sqlExecute(Sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' The inner join to ProductRegion leaves out temp rows whose ToShopID has no ProductRegion
    ''' row. There is no DISTINCT, so a shop pair appears once per matching temp row, ordered by
    ''' FromShopID and then ToShopID.
    ''' </summary>
    Public Shared Function GetFromAndToShopFromTransferExportLogTempTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim Sql As String
        Sql = "Select FromShopID, ToShopID, RegionID as ToRegionID From TransferLogTempForImport" & LoginComputerID & " tl, ProductRegion pr " & _
                "Where tl.ToShopID = pr.ProductLevelID Order by FromShopID, ToShopID "
        Return dbUtil.List(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Returns the full TransferDataLog rows whose four-part key appears in the temp table for one
    ''' shop pair. They come back in a new DataSet holding that single table under the name
    ''' UpdateExportLogStatus.
    ''' </summary>
    Public Shared Function ExportUpdateExportLogDataSet(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal fromShopID As Integer, ByVal toShopID As Integer) As DataSet
        Dim Sql As String
        Dim detailDt As DataTable
        Dim exportLogSet As DataSet = New DataSet()

        Sql = "Select td.* From TransferLogTempForImport" & LoginComputerID & " tdt, TransferDataLog td " & _
            "Where tdt.FromShopID = " & fromShopID & " AND tdt.ToShopID = " & toShopID & " AND " & _
            " tdt.LogID = td.LogID AND tdt.GroupType = td.GroupType AND tdt.DataType = td.DataType AND " & _
            " tdt.FromShopID = td.FromShopID "
        detailDt = dbUtil.List(Sql, objCnn)
        detailDt.TableName = "UpdateExportLogStatus"
        exportLogSet.Tables.Add(detailDt)

        Return exportLogSet
    End Function

    ''' <summary>
    ''' Adds a TransferLog header with the next TransferLogID for the given product level pair, sent
    ''' with objTrans. The returned ID is what InsertUserTransferLogDataType stores for each data
    ''' type.
    ''' </summary>
    Public Shared Function InsertUserTransferLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                           ByVal fromProductLevelID As Integer, ByVal toProductLevelID As Integer, ByVal transferDateTime As String) As Integer
        Dim Sql As String
        '* First get New TransferLogID
        Sql = "Select Max(TransferLogID) + 1 as NewID From TransferLog Where FromProductLevelID = " & fromProductLevelID & _
                " AND ToProductLevelID = " & toProductLevelID
        Dim dtNewID As DataTable = dbUtil.List(Sql, objCnn, objTrans)
        Dim newTransferLogID As Integer
        If dtNewID.Rows.Count = 0 Then
            newTransferLogID = 1
        Else
            If IsDBNull(dtNewID.Rows(0)("NewID")) Then
                newTransferLogID = 1
            Else
                newTransferLogID = dtNewID.Rows(0)("NewID")
            End If
        End If

        Sql = "Insert INTO TransferLog(TransferLogID, FromProductLevelID, ToProductLevelID, TransferDateTime) " & _
            "VALUES (" & newTransferLogID & ", " & fromProductLevelID & ", " & toProductLevelID & ", " & _
            transferDateTime & ")"
        dbUtil.sqlExecute(Sql, objCnn, objTrans)

        Return newTransferLogID
    End Function

    ''' <summary>
    ''' Adds one row for each data type under a TransferLogID from InsertUserTransferLog, keyed with
    ''' the same product level pair.
    ''' </summary>
    Public Shared Function InsertUserTransferLogDataType(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                           ByVal logID As Integer, ByVal fromProductLevelID As Integer, ByVal toProductLevelID As Integer, ByVal dataType As Integer, ByVal success As Integer) As Integer
        Dim Sql As String
        ' Success is inserted as the raw integer given. The row is linked to its header only
        ' through TransferLogID and the product level pair.
        Sql = "Insert INTO TransferLogDetail(TransferLogID, FromProductLevelID, ToProductLevelID, DataType, Success)" & _
                " VALUES (" & logID & ", " & fromProductLevelID & ", " & toProductLevelID & ", " & dataType & "," & success & ")"
        Return dbUtil.sqlExecute(Sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Marks one ProductRegion row as synchronized by setting its flag to 1 and LastSynchronizeDate
    ''' to the given literal. The call is sent with objTrans.
    ''' </summary>
    Public Shared Function UpdateSuccessSynchronizeData(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                 ByVal fromProductLevelID As Integer, ByVal lastSynchroDateTime As String) As Integer
        Dim Sql As String
        Sql = "Update ProductRegion Set SuccessSynchronizeDataFrom = 1, LastSynchronizeDate = " & lastSynchroDateTime & _
                " Where ProductLevelID = " & fromProductLevelID
        Return dbUtil.sqlExecute(Sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Reads every row of this computer's temp table, with no ResultCode condition, sorted by shop
    ''' pair.
    ''' </summary>
    Public Shared Function ListSuccessfulExportLogFromTransferExportLogTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim Sql As String
        Sql = "Select LogID, DataType, FromShopID, ToShopID From TransferLogTempForImport" & LoginComputerID & " Order by FromShopID, ToShopID "
        Return dbUtil.List(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Returns an empty string when the query throws, finds no row, or finds NULL. Only the first
    ''' matching row is used.
    ''' </summary>
    Public Shared Function GetTransferDataTypeDescription(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                   ByVal dataTypeID As Integer) As String
        Dim Sql As String
        Sql = "Select DataTypeDescription From TransferDataType Where DataTypeID = " & dataTypeID
        Dim dt As DataTable
        Try
            dt = dbUtil.List(Sql, objCnn)
        Catch ex As Exception
            Return ""
        End Try

        If dt.Rows.Count = 0 Then
            Return ""
        End If
        If Not IsDBNull(dt.Rows(0)("DataTypeDescription")) Then
            Return dt.Rows(0)("DataTypeDescription")
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Uses the same empty-string fallbacks as GetTransferDataTypeDescription, reading DataTypeName
    ''' instead.
    ''' </summary>
    Public Shared Function GetTransferDataTypeName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                    ByVal dataTypeID As Integer) As String
        Dim Sql As String
        Sql = "Select DataTypeName From TransferDataType Where DataTypeID = " & dataTypeID
        Dim dt As DataTable
        Try
            dt = dbUtil.List(Sql, objCnn)
        Catch ex As Exception
            Return ""
        End Try

        If dt.Rows.Count = 0 Then
            Return ""
        End If
        If Not IsDBNull(dt.Rows(0)("DataTypeName")) Then
            Return dt.Rows(0)("DataTypeName")
        End If

        Return ""
    End Function

    ''' <summary>
    ''' groupOfDataTypeID is a comma-separated list of IDs. An empty list becomes -1, so the Where
    ''' clause is always added. The result is then limited to a DataTypeID of -1 and never covers
    ''' every data type.
    ''' </summary>
    Public Shared Function GetTransferDataTypeDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                              ByVal groupOfDataTypeID As String) As DataTable
        If groupOfDataTypeID = "" Then
            groupOfDataTypeID = "-1"
        End If

        Dim Sql As String
        Sql = "Select * From TransferDataType "
        If groupOfDataTypeID <> "" Then
            Sql &= " Where DataTypeID IN (" & ToIntegerList(groupOfDataTypeID) & ") "
        End If
        Sql &= " Order By DataTypeID "
        Return dbUtil.List(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Rebuilds the list from parsed integers. Example: " 3,5 ,12" becomes "3, 5, 12". Any part
    ''' that is not an integer, including the empty part left by a trailing comma, makes
    ''' Integer.Parse throw.
    ''' </summary>
    Private Shared Function ToIntegerList(ByVal groupOfID As String) As String
        Dim parts() As String = groupOfID.Split(","c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = Integer.Parse(parts(i).Trim()).ToString()
        Next
        Return String.Join(", ", parts)
    End Function

    ''' <summary>
    ''' BatchIDs are numbered per ShopID from TransferDataLogBatchDetail, starting at 1. A return of
    ''' -1 signals that the lookup query threw, and both InsertNewBatchDetail overloads stop on it.
    ''' </summary>
    Public Shared Function GetNewBatchID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                  ByVal fromShopID As Integer) As Integer
        Dim Sql As String
        Dim dt As DataTable
        Dim newBatchID As Integer

        Sql = "Select Max(BatchID) as NewID From TransferDataLogBatchDetail Where ShopID = " & fromShopID
        Try
            dt = dbUtil.List(Sql, objCnn)
        Catch ex As Exception
            newBatchID = -1
            Return newBatchID
        End Try
        If IsDBNull(dt.Rows(0)("NewID")) Then
            newBatchID = 1
        Else
            newBatchID = dt.Rows(0)("NewID") + 1
        End If
        Return newBatchID
    End Function

    ''' <summary>
    ''' Creates a minimal batch header with only BatchID, ShopID and CreateBatchDateTime. It returns
    ''' the new BatchID, or returns -1 without inserting anything when allocation failed.
    ''' </summary>
    Public Shared Function InsertNewBatchDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                         ByVal fromShopID As Integer, ByVal batchDateTime As String) As Integer
        Dim Sql As String
        Dim newBatchID As Integer

        newBatchID = GetNewBatchID(dbUtil, objCnn, fromShopID)
        If newBatchID = -1 Then
            Return newBatchID
        End If

        '* Then Create New Batch
        Sql = "Insert INTO TransferDataLogBatchDetail(BatchID, ShopID, CreateBatchDateTime) " & _
                        "VALUES(" & newBatchID & ", " & fromShopID & ", " & batchDateTime & " ) "
        dbUtil.sqlExecute(Sql, objCnn)

        Return newBatchID
    End Function

    ''' <summary>
    ''' Lists every column of the group settings for one DataTypeGroupFor value, in no set order.
    ''' </summary>
    Public Shared Function ListDataTypeGroup(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                      ByVal dataGroupFor As Integer) As DataTable
        Dim Sql As String
        Sql = "Select * From TransferDataTypeGroupSetting Where DataTypeGroupFor = " & dataGroupFor
        Return dbUtil.List(Sql, objCnn)
    End Function

    ''' <summary>
    ''' A data type is returned only when it has a TransferDataTypeSetting row in the requested
    ''' group, a TransferDataTypeFor row with matching DataTypeFor and DataTypeID, and a
    ''' TransferDataType row. Results follow the setting's Ordering column.
    ''' </summary>
    Public Shared Function ListDataTypeInThisGroup(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                            ByVal dataGroupFor As Integer, ByVal dataGroupID As Integer) As DataTable
        Dim Sql As String
        Sql = "Select tt.*, tds.DataTypeGroupID, tds.DataTypeGroupFor, tds.Ordering From TransferDataTypeSetting tds, TransferDataTypeFor tf, TransferDataType tt" & _
                " Where tds.DataTypeGroupFor = " & dataGroupFor & " AND tds.DataTypeGroupID = " & dataGroupID & " AND " & _
                " tds.DataTypeGroupFor = tf.DataTypeFor AND tds.DataTypeID = tf.DataTypeID AND " & _
                " tds.DataTypeID = tt.DataTypeID " & _
                "Order by tds.Ordering "
        Return dbUtil.List(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Writes a fuller batch header. It also records the destination shop, the batch file name, the
    ''' isForBatch flag and a NULL ImportDateTime, and uses the same -1 short-circuit.
    ''' </summary>
    Public Shared Function InsertNewBatchDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                         ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal batchFileName As String, _
                                         ByVal batchDateTime As String, ByVal isForBatch As Integer) As Integer
        Dim Sql As String
        Dim newBatchID As Integer

        newBatchID = GetNewBatchID(dbUtil, objCnn, fromShopID)
        If newBatchID = -1 Then
            Return newBatchID
        End If

        '* Then Create New Batch
        Sql = "Insert INTO TransferDataLogBatchDetail(BatchID, ShopID, DestinationShopID, BatchFileName, " & _
                "CreateBatchDateTime, ImportDateTime, IsForBatchFile) " & _
                        "VALUES(" & newBatchID & ", " & fromShopID & ", " & toShopID & ", '" & ReplaceSuitableStringForSQL(batchFileName) & "', " & _
                        batchDateTime & ", " & "NULL" & ", " & isForBatch & " ) "
        dbUtil.sqlExecute(Sql, objCnn)

        Return newBatchID
    End Function

    ''' <summary>
    ''' Builds one VALUES tuple for InsertGroupOfBatchFileDetail. Example: batchID 3, batchShopID 12
    ''' and dataType 5 give "(3, 12, 5, " followed by the quoted file name, after the name has
    ''' passed through ReplaceSuitableStringForSQL.
    ''' </summary>
    Public Shared Function StringForBatchFileDetail(ByVal batchID As Integer, ByVal batchShopID As Integer, _
                                           ByVal dataType As Integer, ByVal exportFileName As String) As String
        Return "(" & batchID & ", " & batchShopID & ", " & dataType & ", '" & ReplaceSuitableStringForSQL(exportFileName) & "') "
    End Function

    ''' <summary>
    ''' Appends groupOfBatchFileDetail directly after VALUES. It must therefore hold at least one
    ''' tuple, and several tuples must be separated by commas to form a multi-row insert.
    ''' </summary>
    Public Shared Function InsertGroupOfBatchFileDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal groupOfBatchFileDetail As String) As Integer
        Dim Sql As String
        Sql = "Insert INTO TransferDataLogBatchFileDetail(BatchID, BatchShopID, DataTypeID, FileName) VALUES " & groupOfBatchFileDetail
        dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Deletes the batch header and then its file detail rows. The header table names the shop
    ''' column ShopID, while the file table names it BatchShopID. The two deletes are separate
    ''' statements with no transaction.
    ''' </summary>
    Public Shared Function DeleteTransferBatchDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                              ByVal batchID As Integer, ByVal batchShopID As Integer) As Integer
        Dim Sql As String

        '* First delete in TransferDataLogBatchDetail table
        Sql = "Delete From TransferDataLogBatchDetail Where BatchID = " & batchID & " AND ShopID = " & batchShopID
        dbUtil.sqlExecute(Sql, objCnn)

        '* Second delete in TransferDataLogBatchFileDetail table
        Sql = "Delete From TransferDataLogBatchFileDetail Where BatchID = " & batchID & " AND BatchShopID = " & batchShopID
        dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Allocates the next LogID for fromShopID in TransferDataLogForCentralize and inserts the
    ''' export-side row. ImportDateTime and ValidateDateTime are not written here; the two update
    ''' methods below set them.
    ''' </summary>
    Public Shared Function InsertNewTransferLogForCentralize(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                      ByVal dataTypeID As Integer, ByVal fromShopID As Integer, ByVal toShopID As Integer, _
                                                      ByVal fileName As String, ByVal staffID As Integer, ByVal groupType As Integer, _
                                                      ByVal batchID As Integer, ByVal exportDateTime As String, ByVal logStatus As Integer) As Integer
        Dim Sql As String
        '* Get New LogID 
        Sql = "Select Max(LogID) as NewID From TransferDataLogForCentralize Where FromShopID = " & fromShopID
        Dim dtNewLogID As DataTable = dbUtil.List(Sql, objCnn)
        Dim NewLogID As Integer
        If IsDBNull(dtNewLogID.Rows(0)("NewID")) Then
            NewLogID = 1
        Else
            NewLogID = dtNewLogID.Rows(0)("NewID") + 1
        End If

        Sql = "Insert INTO TransferDataLogForCentralize(LogID, DataType, FromShopID, DestinationShopID, " & _
                        " FileName, StaffID, GroupType, BatchID, ExportDateTime, LogResultCode) " & _
                        "VALUES(" & NewLogID & ", " & dataTypeID & ", " & fromShopID & ", " & _
                        toShopID & ", '" & ReplaceSuitableStringForSQL(fileName) & "', " & staffID & ", " & groupType & ", " & batchID & ", " & exportDateTime & ", " & logStatus & " ) "
        dbUtil.sqlExecute(Sql, objCnn)

        Return NewLogID
    End Function

    ''' <summary>
    ''' Deletes by LogID, DataType and FromShopID, the same key both centralize update methods match
    ''' on.
    ''' </summary>
    Public Shared Function DeleteTransferLogForCentralize(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                   ByVal logID As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer) As Integer
        Dim Sql As String
        Sql = "Delete From TransferDataLogForCentralize Where LogID = " & logID & " AND DataType = " & dataTypeID & _
            " AND FromShopID = " & fromShopID
        Return dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Sets the import time and a new LogResultCode in one statement and leaves ValidateDateTime
    ''' untouched.
    ''' </summary>
    Public Shared Function UpdateImportTimeTransferLogForCentralize(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                      ByVal logID As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer, _
                                                      ByVal importDateTime As String, ByVal logStatus As Integer) As Integer
        Dim Sql As String
        Sql = "Update TransferDataLogForCentralize Set LogResultCode = " & logStatus & ", ImportDateTime = " & importDateTime & _
            " Where LogID = " & logID & " AND DataType = " & dataTypeID & " AND FromShopID = " & fromShopID
        Return dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Works the same way as the import update, but stamps ValidateDateTime instead.
    ''' </summary>
    Public Shared Function UpdateValidateTimeTransferLogForCentralize(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                      ByVal logID As Integer, ByVal dataTypeID As Integer, ByVal fromShopID As Integer, _
                                                      ByVal validateDateTime As String, ByVal logStatus As Integer) As Integer
        Dim Sql As String
        Sql = "Update TransferDataLogForCentralize Set LogResultCode = " & logStatus & ", ValidateDateTime = " & validateDateTime & _
            " Where LogID = " & logID & " AND DataType = " & dataTypeID & " AND FromShopID = " & fromShopID
        Return dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Allocates the next LogID for fromShopID and inserts a row with ExportToComputerID 0,
    ''' exportDateTime in both LogDateTime and ExportDateTime, ImportDateTime NULL and an empty
    ''' FileName.
    ''' </summary>
    Public Shared Function InsertNewTransferToComputerLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal fromShopID As Integer, ByVal exportDateTime As String) As Integer
        Dim Sql As String
        '* Get New LogID 
        Sql = "Select Max(LogID) as NewID From TransferDataToComputer_Log Where FromShopID = " & fromShopID
        Dim dtNewLogID As DataTable = dbUtil.List(Sql, objCnn)
        Dim NewLogID As Integer
        If IsDBNull(dtNewLogID.Rows(0)("NewID")) Then
            NewLogID = 1
        Else
            NewLogID = dtNewLogID.Rows(0)("NewID") + 1
        End If

        Sql = "Insert INTO TransferDataToComputer_Log(LogID, FromShopID, ExportToComputerID, " & _
                        " LogDateTime, ExportDateTime, ImportDateTime, FileName) " & _
                        "VALUES(" & NewLogID & ", " & fromShopID & ", " & "0, " & exportDateTime & ", " & _
                        exportDateTime & ", NULL, '' ) "
        dbUtil.sqlExecute(Sql, objCnn)

        Return NewLogID
    End Function

    ''' <summary>
    ''' Writes a row under a caller-chosen logID, sent with objTrans, and puts updateDateTime into
    ''' LogDateTime. It neither allocates an ID nor clears an existing row;
    ''' DeleteTransferToComputerLog removes a row by the same LogID, FromShopID and
    ''' ExportToComputerID.
    ''' </summary>
    Public Shared Function InsertNewTransferToComputerLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                    ByVal logID As Integer, ByVal fromShopID As Integer, ByVal computerID As Integer, ByVal fileName As String, ByVal exportDateTime As String, ByVal importDateTime As String, ByVal updateDateTime As String) As Integer
        Dim Sql As String
        Sql = "Insert INTO TransferDataToComputer_Log(LogID, FromShopID, ExportToComputerID, " & _
                      " LogDateTime, ExportDateTime, ImportDateTime, FileName) " & _
                      "VALUES(" & logID & ", " & fromShopID & ", " & computerID & ", " & updateDateTime & ", " & _
                      exportDateTime & ", " & importDateTime & ", '" & ReplaceSuitableStringForSQL(fileName) & "' ) "
        dbUtil.sqlExecute(Sql, objCnn, objTrans)
    End Function

    Public Shared Function DeleteTransferToComputerLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                    ByVal logID As Integer, ByVal fromShopID As Integer, ByVal computerID As Integer) As Integer
        Dim Sql As String
        Sql = "Delete From TransferDataToComputer_Log Where LogID = " & logID & " AND FromShopID = " & _
            fromShopID & " AND ExportToComputerID = " & computerID
        dbUtil.sqlExecute(Sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Creates a sync log header under a new ID from POSUtilSQL.CreateNewGUID, with ImportDateTime
    ''' NULL, LogResult 0 and an empty LogError. It then adds one TransferSyncDataLogDetail row per
    ''' entry of dataTypeID and returns the ID for UpdateTransferSyncLogImportTime. An empty array
    ''' leaves only the header.
    ''' </summary>
    Public Shared Function InsertNewTransferSyncLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                             ByVal syncType As Integer, ByVal dataTypeID() As Integer, ByVal fromShopID As Integer, _
                                             ByVal toShopID As Integer, ByVal exportTime As String, ByVal criteriaStartTime As String, _
                                             ByVal criteriaEndTime As String, ByVal isFromLastUpdate As Integer, ByVal updateDate As String) As String
        Dim Sql As String
        Dim syncID As String
        Dim i As Integer

        '* First insert into TransferSyncDataLog table
        syncID = POSUtilSQL.CreateNewGUID
        If criteriaStartTime = "" Then
            criteriaStartTime = "NULL"
        End If
        If criteriaEndTime = "" Then
            criteriaEndTime = "NULL"
        End If
        Sql = "Insert INTO TransferSyncDataLog(SyncID, SyncType, FromShopID, DestinationShopID, CriteriaStartTime, " & _
                "CriteriaEndTime, IsFromLastUpdate, ExportDateTime, ImportDateTime, UpdateDate, LogResult, LogError) " & _
                "VALUES('" & ReplaceSuitableStringForSQL(syncID) & "', " & syncType & ", " & fromShopID & ", " & _
                toShopID & ", " & criteriaStartTime & ", " & criteriaEndTime & ", " & isFromLastUpdate & ", " & _
                exportTime & ", NULL, " & updateDate & ", 0, '') "
        dbUtil.sqlExecute(Sql, objCnn)

        '* Second insert into TransferSyncDataLogDetail
        For i = 0 To dataTypeID.Length - 1
            Sql = "Insert INTO TransferSyncDataLogDetail(SyncID, DataType) " & _
                    "VALUES('" & ReplaceSuitableStringForSQL(syncID) & "', " & dataTypeID(i) & ") "
            dbUtil.sqlExecute(Sql, objCnn)
        Next

        Return syncID
    End Function

    ''' <summary>
    ''' Copies a sync log received as DataTables. Row 0 of dtTransSyncData becomes the header, and
    ''' every row of dtTransSyncDataType becomes a detail row, all sent with objTrans. An empty
    ''' dtTransSyncData throws at Rows(0), and the function always returns 0.
    ''' </summary>
    Public Shared Function InsertNewTransferSyncLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                            ByVal dtTransSyncData As DataTable, ByVal dtTransSyncDataType As DataTable, ByVal updateDate As String) As Integer
        Dim Sql As String
        Dim i As Integer

        ' A NULL SyncID is replaced with an empty string inside the caller's own DataTable, so
        ' later reads of that row see the change. The delete that follows removes any earlier
        ' copy, so a repeated import replaces it.
        If IsDBNull(dtTransSyncData.Rows(0)("SyncID")) Then
            dtTransSyncData.Rows(0)("SyncID") = ""
        End If
        '* First delete if exist
        DeleteTransferSyncLog(dbUtil, objCnn, objTrans, dtTransSyncData.Rows(0)("SyncID"))

        '* Second insert into TransferSyncDataLog table
        Dim criteriaStartTime As String
        Dim criteriaEndTime As String
        Dim exportDateTime As String

        ' Date columns are re-formatted with FormatDateTimeForMySQL, and DBNull becomes the NULL
        ' keyword.
        If IsDBNull(dtTransSyncData.Rows(0)("CriteriaStartTime")) Then
            criteriaStartTime = "NULL"
        Else
            criteriaStartTime = pRoMiSeUtil.FormatDateTimeForMySQL(dtTransSyncData.Rows(0)("CriteriaStartTime"))
        End If
        If IsDBNull(dtTransSyncData.Rows(0)("CriteriaEndTime")) Then
            criteriaEndTime = "NULL"
        Else
            criteriaEndTime = pRoMiSeUtil.FormatDateTimeForMySQL(dtTransSyncData.Rows(0)("CriteriaEndTime"))
        End If
        If IsDBNull(dtTransSyncData.Rows(0)("ExportDateTime")) Then
            exportDateTime = "NULL"
        Else
            exportDateTime = pRoMiSeUtil.FormatDateTimeForMySQL(dtTransSyncData.Rows(0)("ExportDateTime"))
        End If

        ' updateDate fills both ImportDateTime and UpdateDate. Convert.ToInt32 throws if SyncType,
        ' FromShopID, DestinationShopID, IsFromLastUpdate or LogResult holds DBNull.
        Sql = "Insert INTO TransferSyncDataLog(SyncID, SyncType, FromShopID, DestinationShopID, CriteriaStartTime, " & _
                "CriteriaEndTime, IsFromLastUpdate, ExportDateTime, ImportDateTime, UpdateDate, LogResult, LogError) " & _
                "VALUES('" & ReplaceSuitableStringForSQL(dtTransSyncData.Rows(0)("SyncID")) & "', " & Convert.ToInt32(dtTransSyncData.Rows(0)("SyncType")) & ", " & Convert.ToInt32(dtTransSyncData.Rows(0)("FromShopID")) & ", " & _
                Convert.ToInt32(dtTransSyncData.Rows(0)("DestinationShopID")) & ", " & criteriaStartTime & ", " & criteriaEndTime & ", " & Convert.ToInt32(dtTransSyncData.Rows(0)("IsFromLastUpdate")) & ", " & _
                exportDateTime & ", " & updateDate & ", " & updateDate & ", " & Convert.ToInt32(dtTransSyncData.Rows(0)("LogResult")) & ", '') "
        dbUtil.sqlExecute(Sql, objCnn, objTrans)

        '* Third insert into TransferSyncDataLogDetail
        For i = 0 To dtTransSyncDataType.Rows.Count - 1
            ' Each detail row takes SyncID from its own row in dtTransSyncDataType rather than
            ' from the header row.
            Sql = "Insert INTO TransferSyncDataLogDetail(SyncID, DataType) " & _
                    "VALUES('" & ReplaceSuitableStringForSQL(dtTransSyncDataType.Rows(i)("SyncID")) & "', " & Convert.ToInt32(dtTransSyncDataType.Rows(i)("DataType")) & ") "
            dbUtil.sqlExecute(Sql, objCnn, objTrans)
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Records the outcome of an import. It sets ImportDateTime, UpdateDate, LogResult and LogError
    ''' (passed through ReplaceSuitableStringForSQL) on the header matched by SyncID, and leaves
    ''' detail rows unchanged.
    ''' </summary>
    Public Shared Function UpdateTransferSyncLogImportTime(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                    ByVal syncID As String, ByVal importTime As String, _
                                                    ByVal updateDate As String, ByVal logResult As Integer, ByVal errorText As String) As Integer
        Dim Sql As String
        Sql = "Update TransferSyncDataLog Set ImportDateTime = " & importTime & ", " & _
                    "UpdateDate = " & updateDate & ", LogResult = " & logResult & ", LogError = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(errorText) & "'" & _
                    " Where SyncID = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(syncID) & "'"
        Return dbUtil.sqlExecute(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Performs the same update, sent with objTrans.
    ''' </summary>
    Public Shared Function UpdateTransferSyncLogImportTime(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                    ByVal syncID As String, ByVal importTime As String, _
                                                    ByVal updateDate As String, ByVal logResult As Integer, ByVal errorText As String) As Integer
        Dim Sql As String
        Sql = "Update TransferSyncDataLog Set ImportDateTime = " & importTime & ", " & _
                    "UpdateDate = " & updateDate & ", LogResult = " & logResult & ", LogError = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(errorText) & "'" & _
                    " Where SyncID = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(syncID) & "'"
        Return dbUtil.sqlExecute(Sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Removes a sync header and its detail rows by SyncID. Each delete filters on SyncID alone, so
    ''' their order does not matter, and the detail delete's result is returned.
    ''' </summary>
    Public Shared Function DeleteTransferSyncLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                          ByVal syncID As String) As Integer
        Dim Sql As String
        Sql = "Delete From TransferSyncDataLog Where SyncID = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(syncID) & "'"
        dbUtil.sqlExecute(Sql, objCnn, objTrans)
        Sql = "Delete From TransferSyncDataLogDetail Where SyncID = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(syncID) & "'"
        Return dbUtil.sqlExecute(Sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' The cutoff is exactly 30 days before now, formatted as a date, not the start of a month.
    ''' Detail rows are deleted first because their subquery finds old SyncIDs through the header
    ''' rows; deleting headers first would leave those details behind.
    ''' </summary>
    Public Shared Function DeleteTransferSyncLogMoreThan1Month(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction) As Integer
        Dim Sql As String
        Dim deleteLessThanThisDate As String = pRoMiSeUtil.FormatDateForMySQL(Now.AddDays(-30))
        Sql = "Delete From TransferSyncDataLogDetail Where SyncID IN " & _
                " (Select SyncID From TransferSyncDataLog Where UpdateDate < " & deleteLessThanThisDate & ") "
        dbUtil.sqlExecute(Sql, objCnn, objTrans)
        Sql = "Delete From TransferSyncDataLog Where UpdateDate < " & deleteLessThanThisDate
        Return dbUtil.sqlExecute(Sql, objCnn, objTrans)
    End Function

End Class
