' Replaces a shop's data in a MySQL database during an import. The methods soft-delete members and
' staff whose group or role no longer exists, and clear a shop's favourites, computers, receipts,
' zones and tables. Others move finished sync-log rows into the main log, or delete rows by key
' and then bulk-insert an incoming DataTable. Every method that takes objTrans sends each
' statement through dbUtil on that connection and transaction, so the caller decides whether the
' whole replacement commits or rolls back. ID lists are built by appending each value with ", ",
' cutting the last two characters with Mid and wrapping the result as an SQL IN list.
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports pRoMiSe_Program_Property
Imports pRoMiSe_IP
Imports pRoMiSe_Util
Imports pRoMiSe_AdditionalManageData_Class
Imports pRoMiSe_MySQLBackupAndRestore_Class
Imports pRoMiSe_FileSysUtil

Partial Public Class ImportDataMySQL

#Region "Delete Old Data and Flags For Deleted Data"

    ''' <summary>
    ''' Marks every member whose MemberGroupID matches no existing MemberGroup row as Deleted = 1,
    ''' sending the updates in batches of IDs.
    ''' </summary>
    Public Shared Function ClearMemberNotInAnyMemberGroup(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Integer
        '*********************************************************************************
        'Purpose:   Clear Member Not In Any MemberGroup
        '*********************************************************************************
        Dim sSQL As String = ""
        Dim dt As DataTable

        'Getting Member Group ID Data
        sSQL = "Select MemberGroupID From MemberGroup  "
        dt = dbUtil.List(sSQL, objCnn, objTrans)
        Dim strActionID As String = ""
        For i As Integer = 0 To dt.Rows.Count - 1
            strActionID = strActionID & dt.Rows(i)("MemberGroupID") & ", "
        Next

        ' With no member groups at all, "(-1)" keeps the NOT IN clause valid SQL, so every member
        ' whose group ID is not -1 is selected.
        If strActionID <> "" Then
            strActionID = "(" & Mid(strActionID, 1, Len(strActionID) - 2) & ") "
        Else
            strActionID = "(-1)"
        End If

        'Getting Members Data
        sSQL = "Select MemberID From Members Where MemberGroupID NOT IN " & strActionID
        dt = dbUtil.List(sSQL, objCnn, objTrans)
        ' Returning here also guarantees the batch loop below starts with at least one ID, so no
        ' flush ever cuts an empty string.
        If dt.Rows.Count = 0 Then Return 0 'No Need To Update

        'Actually Update Data
        strActionID = ""
        Dim intCount As Integer = 0
        Dim blnIsUpdate As Boolean = False
        Dim sbMemberID As New System.Text.StringBuilder 'For Action ID
        ' The loop runs one step past the last row so the final partial batch is flushed; on that
        ' extra step the flag is forced true and Exit For stops before a row is read. Example with
        ' 25,000 orphan members: intCount reaches 10000 at lp = 10000 and rows 0 to 9999 are
        ' updated, the same happens at lp = 20000, and the remaining 5,000 are updated at lp =
        ' 25000.
        For lp As Integer = 0 To dt.Rows.Count

            If lp = dt.Rows.Count Then
                blnIsUpdate = True
            ElseIf intCount >= 10000 Then
                blnIsUpdate = True
            Else
                blnIsUpdate = False
            End If

            If blnIsUpdate = True Then
                strActionID = sbMemberID.ToString
                ' Cuts the trailing ", " left by the last Append before wrapping the IDs in
                ' parentheses.
                strActionID = "(" & Mid(strActionID, 1, Len(strActionID) - 2) & ") "
                sSQL = "Update Members Set Deleted = 1 Where MemberID IN " & strActionID
                dbUtil.sqlExecute(sSQL, objCnn, objTrans) 'Update Record

                intCount = 0
                sbMemberID = New System.Text.StringBuilder

            End If

            If lp = dt.Rows.Count Then Exit For
            sbMemberID.Append(dt.Rows(lp)("MemberID") & ", ")
            intCount = intCount + 1
        Next

    End Function

    ''' <summary>
    ''' Marks the given sync log rows as successful in SyncDataLogFront, then moves those rows into
    ''' SyncDataLog. The order is update, delete any same-key rows from SyncDataLog, copy, and
    ''' finally delete from the front table.
    ''' </summary>
    Public Shared Function SyncData_SetSuccessSyncDataLog(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                          ByVal dtSyncDataLog As DataTable, ByVal updateDate As String) As Integer
        '*********************************************************************************
        'Purpose:   Set Sync Data Log As Success And Move It From SyncDataLogFront To SyncDataLog

        'Inputs     dbUtil - to handle the database
        '           objCnn - the connection using
        '           objTrans - the transaction for this function
        '           dtSyncDataLog - sync data log rows
        '           updateDate - update date
        'Outputs:   Nothing
        '*********************************************************************************

        If dtSyncDataLog.Rows.Count = 0 Then Return 0 'No Need To Update

        Dim tempDataTable As DataTable
        Dim sync_id_SQL As String = ""
        For i As Integer = 0 To dtSyncDataLog.Rows.Count - 1
            ' CLng then CStr turns each SyncID into a plain number; a SyncID that cannot convert
            ' throws and stops the whole move.
            sync_id_SQL = sync_id_SQL & CStr(CLng(dtSyncDataLog.Rows(i).Item("SyncID"))) & ", "
        Next

        sync_id_SQL = Mid(sync_id_SQL, 1, Len(sync_id_SQL) - 2)

        ' ProductLevelID is read from the first row only, and every statement below filters on it,
        ' so rows of dtSyncDataLog with another ProductLevelID are neither updated nor moved.
        Dim productLevelID As Integer = dtSyncDataLog.Rows(0)("ProductLevelID")


        ' updateDate is concatenated as given, so the caller must pass something MySQL accepts as
        ' a value here, such as a quoted date literal or a function call.
        Dim sSQL = "Update SyncDataLogFront Set SyncTime = " & updateDate & ", SyncSuccess = 1, UpdateDate = " & updateDate & "Where SyncID IN (" & sync_id_SQL & ") AND ProductLevelID = " & CStr(productLevelID)
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        ' Removes any earlier copy of these SyncIDs from SyncDataLog so that the Insert ... Select
        ' below does not add a second row for the same key.
        sSQL = "Delete From SyncDataLog Where ProductLevelID = " & CStr(productLevelID) & " AND SyncID IN (" & sync_id_SQL & ") "
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        ' The column list comes from SyncDataLogFront, so SyncDataLog must have every column that
        ' table has for the Insert ... Select to succeed.
        tempDataTable = GetTableInfo(dbUtil, objCnn, objTrans, "SyncDataLogFront", New DataTable, False)
        Dim strColumns As String = GenerateAddColumnSQL(tempDataTable)

        sSQL = "Insert INTO SyncDataLog(" & strColumns & ") Select " & strColumns & " From SyncDataLogFront Where ProductLevelID = " & CStr(productLevelID) & " AND SyncID IN (" & sync_id_SQL & ") "
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        ' The front rows are deleted only after the copy, so if the copy throws they are still
        ' there inside the caller's transaction.
        sSQL = "Delete From SyncDataLogFront Where ProductLevelID = " & CStr(productLevelID) & " AND SyncID IN (" & sync_id_SQL & ") "
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        Return 0

    End Function

    ''' <summary>
    ''' Marks every staff member whose StaffRoleID matches no existing StaffRole row as Deleted = 1,
    ''' using the same batching as ClearMemberNotInAnyMemberGroup but with 1000 IDs per Update.
    ''' </summary>
    Public Shared Function ClearStaffNotInAnyStaffRole(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Integer
        '*********************************************************************************
        'Purpose:   Clear Staff Not In Any StaffRole
        '*********************************************************************************
        Dim sSQL As String = ""
        Dim dt As DataTable

        'Getting Staff Role ID Data
        sSQL = "Select StaffRoleID From StaffRole "
        dt = dbUtil.List(sSQL, objCnn, objTrans)
        Dim strActionID As String = ""
        For i As Integer = 0 To dt.Rows.Count - 1
            strActionID = strActionID & dt.Rows(i)("StaffRoleID") & ", "
        Next

        ' With no staff roles at all, "(-1)" keeps the NOT IN clause valid, so every staff member
        ' whose role ID is not -1 is selected.
        If strActionID <> "" Then
            strActionID = "(" & Mid(strActionID, 1, Len(strActionID) - 2) & ") "
        Else
            strActionID = "(-1)"
        End If

        'Getting Staffs Data
        sSQL = "Select StaffID From Staffs Where StaffRoleID NOT IN " & strActionID
        dt = dbUtil.List(sSQL, objCnn, objTrans)
        If dt.Rows.Count = 0 Then Return 0 'No Need To Update

        'Actually Update Data
        strActionID = ""
        Dim intCount As Integer = 0
        Dim sbStaffID As New System.Text.StringBuilder
        Dim blnIsUpdate As Boolean = False
        ' Runs one step past the last row so the final batch is flushed. Example with 2,500 orphan
        ' staff: Updates of 1000 IDs at lp = 1000 and lp = 2000, then the last 500 at lp = 2500.
        For lp As Integer = 0 To dt.Rows.Count

            If lp = dt.Rows.Count Then  'if is last record
                blnIsUpdate = True
            ElseIf intCount = 1000 Then '1000 record then update record (means one item in action id ) 
                blnIsUpdate = True
            Else
                blnIsUpdate = False
            End If

            If blnIsUpdate = True Then
                strActionID = sbStaffID.ToString
                strActionID = "(" & Mid(strActionID, 1, Len(strActionID) - 2) & ") "
                sSQL = "Update Staffs Set Deleted = 1 Where StaffID IN " & strActionID
                dbUtil.sqlExecute(sSQL, objCnn, objTrans) 'Update Record

                sbStaffID = New System.Text.StringBuilder
                intCount = 0
            End If

            If lp = dt.Rows.Count Then Exit For ' if is last record of data table
            sbStaffID.Append(dt.Rows(lp)("StaffID") & ", ")
            intCount = intCount + 1
        Next

    End Function

    ''' <summary>
    ''' Removes a shop's favourite products and their page index. The result is whatever
    ''' dbUtil.sqlExecute returns for the second delete.
    ''' </summary>
    Public Shared Function DeleteFavoriteProductOfUpdateShopFromDatabase(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer) As Integer
        '*********************************************************************************
        'Purpose:   Delete Favorite Product Data Of Shop
        '*********************************************************************************

        ''Delete Old Data
        Dim sSQL As String = "Delete From FavoriteProducts Where ProductLevelID = " & shopID
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        sSQL = "Delete From FavoriteProductPageIndex Where ProductLevelID = " & shopID
        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Clears a shop's computer access, computer names, checker printers, receipt header and
    ''' footer, and TSC terminal rows before new data is added.
    ''' </summary>
    Public Shared Function DeleteComputerAndReceiptDataOfUpdateShopFromDatabase(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal dtCommAccess As DataTable, ByVal dsComData As DataSet) As Integer
        '*********************************************************************************
        'Purpose:   Delete Computer And Receipt Data Of Shop
        '*********************************************************************************

        ''Delete Old Data
        Dim sSQL As String = "Select ComputerID From ComputerAccess Where ProductLevelID = " & shopID
        Dim dt As DataTable = dbUtil.List(sSQL, objCnn, objTrans)
        Dim strComputerID As String = ""
        For i As Integer = 0 To dt.Rows.Count - 1
            strComputerID = strComputerID & dt.Rows(i)("ComputerID") & ", "
        Next

        ' Computer IDs from the incoming dtCommAccess are added to those already linked to the
        ' shop. Computers that appear only in the incoming data therefore also have their old rows
        ' cleared. A repeated ID does no harm inside IN.
        For i As Integer = 0 To dtCommAccess.Rows.Count - 1
            strComputerID = strComputerID & CStr(CLng(dtCommAccess.Rows(i)("ComputerID"))) & ", "
        Next

        ' ComputerAccess is cleared only when at least one ID was found; otherwise "(-1)" keeps
        ' the following IN deletes valid while matching no real ID.
        If strComputerID = "" Then
            strComputerID = "(-1)"
        Else
            strComputerID = "(" & Mid(strComputerID, 1, Len(strComputerID) - 2) & ")"

            sSQL = "Delete From ComputerAccess Where ProductLevelID = " & shopID
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        End If

        sSQL = "Delete From ComputerName Where ComputerID IN " & strComputerID
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        'Delete Printer Data
        sSQL = "Delete From CheckerAccessPrinter Where ComputerID IN " & strComputerID
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        'Delete Receipt Header And Footer Data
        sSQL = "Delete From ReceiptHeaderFooter Where ProductLevelID = " & shopID
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        'Delete TSC Terminal Data
        For i As Integer = 0 To dsComData.Tables.Count - 1
            Dim tableName As String = UCase(dsComData.Tables(i).TableName)
            If tableName = "TSC_TERMINAL" Then
                sSQL = "Delete From TSC_Terminal Where ComputerID IN " & strComputerID
                dbUtil.sqlExecute(sSQL, objCnn, objTrans)
            End If
        Next

    End Function

    ''' <summary>
    ''' Deletes a shop's table zones and soft-deletes the tables in them. Sub-rooms linked to those
    ''' tables are deleted, and so are barcode order mappings when the incoming dataset carries that
    ''' table.
    ''' </summary>
    Public Shared Function DeleteZoneTableAndRoomDataFromDatabase(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal dsTableData As DataSet) As Integer
        '*********************************************************************************
        'Purpose:   Delete Zone, Table And Room Data Of Shop
        '*********************************************************************************

        'Update Zone Table Data
        Dim sSQL As String = "Select ZoneID From TableZone Where ShopID = " & shopID
        Dim dt As DataTable = dbUtil.List(sSQL, objCnn, objTrans)
        Dim strZoneID As String = ""
        For i As Integer = 0 To dt.Rows.Count - 1
            strZoneID = strZoneID & dt.Rows(i)("ZoneID") & ", "
        Next

        ' strZoneID is built before TableZone rows are deleted, so the TableNo query below can
        ' still find tables of the removed zones.
        If strZoneID = "" Then
            strZoneID = "(-1)"
        Else
            strZoneID = "(" & Mid(strZoneID, 1, Len(strZoneID) - 2) & ")"

            sSQL = "Delete From TableZone Where ZoneID IN " & strZoneID
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        End If

        'Update Table No Data
        sSQL = "Select TableID From TableNo Where ZoneID IN " & strZoneID
        dt = dbUtil.List(sSQL, objCnn, objTrans)
        Dim strTableID As String = ""
        For i As Integer = 0 To dt.Rows.Count - 1
            strTableID = strTableID & dt.Rows(i)("TableID") & ", "
        Next

        If strTableID = "" Then
            strTableID = "(-1)"
        Else
            strTableID = "(" & Mid(strTableID, 1, Len(strTableID) - 2) & ")"

            ' Tables are only flagged Deleted = 1 rather than removed; UpdateTableNoIntoDatabase
            ' reads rows with Deleted = 1 to carry their Status and current transaction into the
            ' new rows.
            sSQL = "Update TableNo Set Deleted = 1 Where TableID IN " & strTableID
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        End If

        ' SubRoom rows are matched by RoomID against the collected TableID list; with no tables,
        ' "(-1)" matches no real ID.
        sSQL = "Delete From SubRoom Where RoomID IN " & strTableID
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        'Delete Table Bar Code For Order Mapping Data
        For i As Integer = 0 To dsTableData.Tables.Count - 1
            Dim tableName As String = UCase(dsTableData.Tables(i).TableName)
            If tableName = UCase("TableBarCodeForOrderMapping") Then
                sSQL = "Delete From TableBarCodeForOrderMapping Where TableID IN " & strTableID
                dbUtil.sqlExecute(sSQL, objCnn, objTrans)
            End If
        Next

    End Function

#End Region

    ''' <summary>
    ''' Replaces rows of a table keyed by two columns. It deletes existing rows for each main key
    ''' and second key pair found in UpdateData, then inserts every row of UpdateData. Rows must be
    ''' grouped by main key, because one Delete is sent each time the main key changes. Example with
    ''' rows (1,5), (1,6), (2,5): main = 1 AND second IN (5, 6) is deleted, then main = 2 AND second
    ''' IN (5).
    ''' </summary>
    Public Shared Function UpdateDataToDataSource(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal UpdateData As DataTable, ByVal TableName As String, ByVal mainPrimaryKey As String, ByVal secondPrimaryKey As String, _
                                                  ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String
        '*********************************************************************************
        'Purpose:   Update Data To Database

        'Inputs     dbUtil - to handle the database
        '           objCnn - the connection using
        '           objTrans - the transaction for this function
        '           UpdateData - Update Data Table
        '           TableName - table name
        '           mainPrimaryKey - main primary key column
        '           secondPrimaryKey - second primary key column
        'Outputs:   none
        '*********************************************************************************
        'Special For
        ' MemberGroup
        ' MemberGroupDiscountSchemeDetails
        ' MemberGroupPayment
        'To Select Checker Function Right
        'CheckerFunctionAccessRight

        Dim DeletePrimaryKeyString As String = ""

        Try

            Dim CurrentMainPrimaryKeyData As Integer
            If UpdateData.Rows.Count > 0 Then
                ' Both key values are converted to Integer; if UpdateData is empty, no Delete is
                ' sent and only the insert step runs.
                CurrentMainPrimaryKeyData = UpdateData.Rows(0)(mainPrimaryKey)
            End If

            Dim CurrentSecondPrimaryKeyID As Integer = -1

            For lp As Integer = 0 To UpdateData.Rows.Count - 1

                If CurrentMainPrimaryKeyData <> UpdateData.Rows(lp)(mainPrimaryKey) Then
                    If DeletePrimaryKeyString <> "" Then
                        DeletePrimaryKeyString = "(" & Mid(DeletePrimaryKeyString, 1, Len(DeletePrimaryKeyString) - 2) & ") "

                        Dim sSQL As String = "Delete From " & TableName & " Where " & mainPrimaryKey & " = " & CurrentMainPrimaryKeyData & " AND " & _
                                             secondPrimaryKey & " IN " & DeletePrimaryKeyString
                        If isWriteSQLLog = True Then WriteSQLStatementLogFile(xmlFileName, "Delete Data From " & TableName, sSQL)
                        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
                    End If

                    DeletePrimaryKeyString = ""
                    ' Resetting to -1 makes sure the first second-key value of a new group is
                    ' added to the list.
                    CurrentSecondPrimaryKeyID = -1

                    CurrentMainPrimaryKeyData = UpdateData.Rows(lp)(mainPrimaryKey)
                End If


                ' A second-key value is added only when it differs from the previous row's value,
                ' so adjacent repeats appear once; a value repeated further apart is listed twice,
                ' which IN allows.
                If CurrentSecondPrimaryKeyID <> UpdateData.Rows(lp)(secondPrimaryKey) Then
                    CurrentSecondPrimaryKeyID = UpdateData.Rows(lp)(secondPrimaryKey)
                    DeletePrimaryKeyString = DeletePrimaryKeyString & CStr(CurrentSecondPrimaryKeyID) & ", "
                End If

            Next

            ' Sends the Delete for the last group, which the change test inside the loop never
            ' reaches.
            If DeletePrimaryKeyString <> "" Then
                DeletePrimaryKeyString = "(" & Mid(DeletePrimaryKeyString, 1, Len(DeletePrimaryKeyString) - 2) & ") "

                Dim sSQL As String = "Delete From " & TableName & " Where " & mainPrimaryKey & " = " & CurrentMainPrimaryKeyData & " AND " & _
                                     secondPrimaryKey & " IN " & DeletePrimaryKeyString
                If isWriteSQLLog = True Then WriteSQLStatementLogFile(xmlFileName, "Delete Data From " & TableName, sSQL)
                dbUtil.sqlExecute(sSQL, objCnn, objTrans)
            End If

            ' If the block insert throws, every row is inserted on its own with column and value
            ' lists taken from GetTableInfo and GenerateAddSQL. Rows whose value list is blank are
            ' skipped, and an error in this step goes to the outer Catch.
            Try
                AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, UpdateData, TableName, isWriteSQLLog, xmlFileName)
            Catch exx As Exception
                Dim tempDataTable As DataTable
                tempDataTable = GetTableInfo(dbUtil, objCnn, objTrans, TableName, UpdateData, True)

                Dim strColumns As String = GenerateAddColumnSQL(tempDataTable)
                Dim strValue As String
                For lp As Integer = 0 To UpdateData.Rows.Count - 1
                    strValue = GenerateAddSQL(tempDataTable, UpdateData, lp)
                    Dim sSQL As String = "Insert INTO " & TableName & " (" & strColumns & ") values (" & strValue & ")"
                    If Trim(strValue) <> "" Then dbUtil.sqlExecute(sSQL, objCnn, objTrans)
                Next
            End Try

        Catch ex As Exception
            Throw ex
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Returns the IPAddress and DatabaseName row of the shop, or an empty table when no
    ''' ProductLevel row has that ID. It runs on objCnn without a transaction.
    ''' </summary>
    Public Shared Function GetIPAndDBNameFromShop(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        '*********************************************************************************
        'Purpose:   Get IP And DB Name From Shop ID

        'Inputs     dbUtil - to handle the database
        '           objCnn - the connection using
        'Outputs:   Nothing
        '*********************************************************************************

        Dim sSQL As String = "Select IPAddress, DatabaseName From ProductLevel Where ProductLevelID = " & shopID
        Return dbUtil.List(sSQL, objCnn)

    End Function

    ''' <summary>
    ''' True when at least one ProductLevel row has this ID.
    ''' </summary>
    Public Shared Function IsShopExistInDatabase(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As Boolean
        '*********************************************************************************
        'Purpose:   Check Is Shop Exist In Databse
        '*********************************************************************************
        Dim dt As DataTable
        Dim sSQL As String = "Select ProductLevelID From ProductLevel Where ProductLevelID = " & shopID
        dt = dbUtil.List(sSQL, objCnn)

        If dt.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Replaces TableNo rows with the incoming rows while keeping the live state of tables that
    ''' were soft-deleted. Status, CurrentTransName and CurrentAccessComputer are copied from each
    ''' Deleted = 1 row into the incoming row with the same TableID. Then every soft-deleted row is
    ''' deleted and the incoming rows are added.
    ''' </summary>
    Public Shared Function UpdateTableNoIntoDatabase(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                     ByVal UpdateData As DataTable, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String
        '*********************************************************************************
        'Purpose:   Update TableNo Into Database
        '*********************************************************************************
        Try

            'To keep total amount become zero if it till have value because of other input 
            Dim TableDt As DataTable
            ' Reads soft-deleted tables of every shop, not only the one being imported.
            Dim sSQL As String = "Select * From TableNo Where Deleted = 1 Order by TableID "
            TableDt = dbUtil.List(sSQL, objCnn, objTrans)


            Dim lp2 As Integer = 0
            ' Each incoming row is looked up by its TableID among the soft-deleted rows, so the
            ' order of UpdateData does not matter. Example: deleted 1, 2, 3 and incoming 3, 1
            ' copy the state of tables 3 and 1.
            For lp As Integer = 0 To UpdateData.Rows.Count - 1
                ' There is no Exit For, so if several deleted rows share a TableID, the last one
                ' read sets the values. UpdateData is changed in place, so the caller's DataTable
                ' holds the copied values afterwards.
                For lp2 = 0 To TableDt.Rows.Count - 1
                    If TableDt.Rows(lp2)("TableID") = UpdateData.Rows(lp)("TableID") Then
                        UpdateData.Rows(lp)("Status") = TableDt.Rows(lp2)("Status")
                        UpdateData.Rows(lp)("CurrentTransName") = TableDt.Rows(lp2)("CurrentTransName")
                        UpdateData.Rows(lp)("CurrentAccessComputer") = TableDt.Rows(lp2)("CurrentAccessComputer")
                    End If
                Next

            Next

            ' Deletes every soft-deleted TableNo row, matched or not. Incoming rows with no match
            ' keep the values they arrived with.
            sSQL = "Delete From TableNo Where Deleted = 1 "
            If isWriteSQLLog = True Then WriteSQLStatementLogFile(xmlFileName, "Delete Deleted TableNo", sSQL)
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)

            ' The target is UpdateData.TableName, so the DataTable must carry the TableNo table
            ' name.
            AddNewDataToDatabase(dbUtil, objCnn, objTrans, UpdateData, UpdateData.TableName, isWriteSQLLog, xmlFileName)

        Catch ex As Exception
            Throw ex

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Replaces PackageSessionComponent rows for each PackageProductCode present in UpdateData. It
    ''' deletes all existing rows for those codes, then block-inserts the incoming rows and returns
    ''' the block insert's result.
    ''' </summary>
    Public Shared Function UpdatePackageSessionComponentIntoDatabase(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal UpdateData As DataTable, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String
        '*********************************************************************************
        'Purpose:   Update Package Session Component Into Database

        'Inputs     dbUtil - to handle the database
        '           objCnn - the connection using
        '           objTrans - the transaction for this function
        '           UpdateData - Update Data Table
        'Outputs:   none
        '*********************************************************************************

        Dim sSQL As String = ""
        Dim strPackageCode As String = ""
        Dim CurrentPackageCode As String = ""
        For lp As Integer = 0 To UpdateData.Rows.Count - 1
            If CurrentPackageCode <> UpdateData.Rows(lp)("PackageProductCode") Then
                ' Backslashes are doubled before single quotes so the code fits inside a MySQL
                ' string literal; for example O'B\1 becomes 'O''B\\1'. Only codes that differ from
                ' the previous row are added, so grouped rows list each code once.
                strPackageCode = strPackageCode & "'" & Replace(Replace(UpdateData.Rows(lp)("PackageProductCode").ToString(), "\", "\\"), "'", "''") & "', "
                CurrentPackageCode = UpdateData.Rows(lp)("PackageProductCode")
            End If
        Next
        ' With no rows nothing is deleted or inserted.
        If strPackageCode = "" Then Return ""
        strPackageCode = Mid(strPackageCode, 1, Len(strPackageCode) - 2)

        sSQL = "Delete From PackageSessionComponent Where PackageProductCode IN (" & strPackageCode & ") "
        If isWriteSQLLog = True Then WriteSQLStatementLogFile(xmlFileName, "Delete From PackageSessionComponent", sSQL)
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        Return AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, UpdateData, UpdateData.TableName, isWriteSQLLog, xmlFileName)

    End Function

    ''' <summary>
    ''' Sets PayTypeAvailable on ComputerName for each incoming row whose ComputerID already exists
    ''' there. Incoming computers with no existing row are ignored, and no rows are inserted.
    ''' </summary>
    Public Shared Function UpdatePayTypeAvailableInComputerIntoDatabase(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal UpdateData As DataTable) As String
        '*********************************************************************************
        'Purpose:   Update Pay Type Available Of Computer Into Database

        'Inputs     dbUtil - to handle the database
        '           objCnn - the connection using
        '           objTrans - the transaction for this function
        '           UpdateData - Update Data Table
        'Outputs:   none
        '*********************************************************************************

        Try

            Dim TempDT As DataTable
            Dim sSQL As String = "Select * From ComputerName Order by ComputerID "
            TempDT = dbUtil.List(sSQL, objCnn, objTrans)

            For lp As Integer = 0 To UpdateData.Rows.Count - 1
                For lp2 As Integer = 0 To TempDT.Rows.Count - 1
                    If TempDT.Rows(lp2)("ComputerID") = UpdateData.Rows(lp)("ComputerID") Then
                        ' The value is escaped the same way as package codes, backslashes first
                        ' and then single quotes, and Exit For stops at the first matching
                        ' ComputerID.
                        sSQL = "Update ComputerName Set PayTypeAvailable = '" & Replace(Replace(UpdateData.Rows(lp)("PayTypeAvailable").ToString(), "\", "\\"), "'", "''") & "' Where ComputerID = " & TempDT.Rows(lp2)("ComputerID")
                        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
                        Exit For
                    End If
                Next
            Next

        Catch ex As Exception
            Throw ex

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Empties the whole table, logs the delete when isWriteSQLLog is set, then block-inserts
    ''' AddDataTable. It returns the delete statement text.
    ''' </summary>
    Public Shared Function DeleteAllDataInDatabaseAndAddDataToDatabase(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal AddDataTable As DataTable, _
                                           ByVal TableName As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String
        '*********************************************************************************
        'Purpose:   Delete All Data In Table And Add Data To Database

        'Inputs     dbUtil - for db process
        '           objCnn - connection for db process
        '           objTrans - transaction for db process
        '           AddDataTable - Add Data Table
        '           TableName - table name
        '           xmlFileName - xml file name
        'Outputs:   the delete statement
        '*********************************************************************************

        Dim sSQL As String

        Try

            sSQL = "Delete From " & TableName
            If isWriteSQLLog = True Then WriteSQLStatementLogFile(xmlFileName, "Delete All Data In " & TableName, sSQL)
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)

            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, AddDataTable, TableName, isWriteSQLLog, xmlFileName)

        Catch ex As Exception
            Throw ex
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Deletes only the rows whose shopIDColumn equals shopID, then block-inserts AddDataTable and
    ''' returns the delete statement text. Unlike DeleteAllDataInDatabaseAndAddDataToDatabase, the
    ''' delete itself is not written to the SQL log; only the insert helper receives isWriteSQLLog.
    ''' </summary>
    Public Shared Function DeleteAllDataInDatabaseAndAddDataToDatabaseForShopLink( _
                                    ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, _
                                    ByVal AddDataTable As DataTable, ByVal tableName As String, ByVal shopIDColumn As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String
        '*********************************************************************************
        'Purpose:   Delete All Data Of Shop In Database And Add Data To Database

        'Inputs     dbUtil - to handle the database
        '           objCnn - the connection using
        '           objTrans - the transaction for this function
        '           shopID - shop id
        '           AddDataTable - Add Data Table
        '           tableName - table name
        '           shopIDColumn - shop id column name
        'Outputs:   the delete statement
        '*********************************************************************************

        Dim sSQL As String

        Try
            sSQL = "Delete From " & tableName & " Where " & shopIDColumn & " = " & shopID
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, AddDataTable, tableName, isWriteSQLLog, xmlFileName)

        Catch ex As Exception
            Throw ex
        End Try

        Return sSQL

    End Function

End Class
