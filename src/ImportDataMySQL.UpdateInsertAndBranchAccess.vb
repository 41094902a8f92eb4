Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Partial Public Class ImportDataMySQL

    ''' <summary>
    ''' Merges incoming rows into tableName by key. It loads the existing keys and the
    ''' updateFieldName column for those rows, then drops each incoming row that is not newer
    ''' together with its child rows in dsUpdateData. For rows that are newer, it deletes the stored
    ''' copies from tableName and from each table in delTableName, in batches. Whatever is left in
    ''' dtUpdateData (new rows plus newer rows) is then inserted. It returns 0 when nothing was
    ''' passed in and 1 otherwise.
    ''' </summary>
    Public Shared Function UpdateInsertDataToDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal tableName As String, ByRef dtUpdateData As DataTable, ByVal keyName() As String, ByVal updateFieldName As String, ByVal delTableName() As String, ByVal isAddOnly As Boolean, ByVal fromShopID As Integer, ByRef dsUpdateData As DataSet, ByVal isWriteSQLLog As Boolean, ByVal xmlFilename As String) As Integer
        Dim isAddingRow As Boolean
        Dim isDeleteOldData As Boolean
        Dim isIncomingNewer As Boolean
        Dim isKeyMatch As Boolean
        ' With no incoming rows the method returns 0 before any query runs.
        If dtUpdateData.Rows.Count = 0 Then
            Return 0
        End If
        Try
            Dim keyList, sql As String
            Dim dtData As DataTable
            Dim pendingKeyValues(), tempString As String
            Dim i, k, j, l, pendingDeleteCount, y, v As Integer
            Dim existingRow, dr() As DataRow
            Dim tempStringBuilder As StringBuilder
            Dim tempStr As String
            keyList = ""
            For i = 0 To keyName.Length - 1
                keyList &= keyName(i) & ", "
            Next
            ' Mid cuts the trailing ", ", so keys ("ProductLevelID", "ProductID") give
            ' "ProductLevelID, ProductID".
            keyList = Mid(keyList, 1, Len(keyList) - 2)
            sql = "Select " & keyList & " "
            If updateFieldName <> "" Then
                sql &= ", " & updateFieldName & " "
            End If
            ' For PRODUCTS, IsOutOfStock is read so the stored stock flag can be copied onto the
            ' incoming row further down.
            If UCase(tableName) = "PRODUCTS" Then
                sql &= ", IsOutOfStock "
            End If
            sql &= "From " & tableName
            ' Below 2000 incoming rows, the lookup is narrowed to the first key's values. At 2000
            ' or more, the whole table is read instead of building a huge IN list. The other keys
            ' are matched in memory later.
            If dtUpdateData.Rows.Count < 2000 Then
                tempStr = ""
                For i = 0 To dtUpdateData.Rows.Count - 1
                    tempStr &= QuoteValue(dtUpdateData.Rows(i).Item(keyName(0))) & ", "
                Next
                sql &= " Where " & keyName(0) & " IN (" & Mid(tempStr, 1, Len(tempStr) - 2) & ") "
            End If
            sql &= " Order by " & keyList
            dtData = dbUtil.List(sql, objCnn, objTrans)
            ' Slots 0 to n-2 hold the leading key values of the current delete batch. The last
            ' slot receives the built IN list of last-key values when a batch is flushed.
            ReDim pendingKeyValues(keyName.Length - 1)
            For i = 0 To pendingKeyValues.Length - 2
                pendingKeyValues(i) = -1
            Next
            pendingKeyValues(pendingKeyValues.Length - 1) = ""
            tempStringBuilder = New StringBuilder
            pendingDeleteCount = 0
            isDeleteOldData = False
            ' Placeholder only; existingRow is replaced by a real match before any comparison
            ' reads it.
            existingRow = dtUpdateData.NewRow
            ' Rows are removed inside this loop and i is stepped back. The For bound is fixed at
            ' entry, so the check below ends the loop once i passes the shrinking row count.
            For i = 0 To dtUpdateData.Rows.Count - 1
                If i >= dtUpdateData.Rows.Count Then
                    Exit For
                End If
                ' If nothing is stored, every incoming row counts as new.
                If dtData.Rows.Count = 0 Then
                    isAddingRow = True
                Else
                    y = 0
                    tempStr = ""
                    ' Builds a DataTable.Select filter such as "ProductLevelID = 1 AND ProductID =
                    ' 10"; only the first matching stored row is used.
                    For j = 0 To keyName.Length - 1
                        tempStr = tempStr & keyName(j) & " = " & dtUpdateData.Rows(i).Item(keyName(j))
                        If j < keyName.Length - 1 Then
                            tempStr &= " AND "
                        End If
                    Next
                    dr = dtData.Select(tempStr)
                    If dr.Length = 0 Then
                        isAddingRow = True
                    Else
                        isAddingRow = False
                        existingRow = dr(0)
                    End If
                End If
                ' With isAddOnly, an incoming row that already exists skips the timestamp test and
                ' stays isAddingRow = False, so it is dropped below.
                If Not isAddingRow And Not isAddOnly Then
                    ' NULL handling: an incoming NULL never wins, and a non-NULL value always
                    ' beats a stored NULL.
                    If IsDBNull(existingRow(updateFieldName)) And IsDBNull(dtUpdateData.Rows(i).Item(updateFieldName)) Then
                        isIncomingNewer = False
                    ElseIf Not IsDBNull(existingRow(updateFieldName)) And IsDBNull(dtUpdateData.Rows(i).Item(updateFieldName)) Then
                        isIncomingNewer = False
                    ElseIf IsDBNull(existingRow(updateFieldName)) And Not IsDBNull(dtUpdateData.Rows(i).Item(updateFieldName)) Then
                        isIncomingNewer = True
                    ElseIf existingRow(updateFieldName) <= dtUpdateData.Rows(i).Item(updateFieldName) Then
                        isIncomingNewer = True
                        Select Case UCase(tableName)
                            Case "MEMBERS", "VOUCHERS"
                                ' For MEMBERS and VOUCHERS loads above 5000 rows, equal timestamps
                                ' are treated as not newer, so unchanged rows are skipped.
                                If dtUpdateData.Rows.Count > 5000 And existingRow(updateFieldName) = dtUpdateData.Rows(i).Item(updateFieldName) Then
                                    isIncomingNewer = False
                                End If
                        End Select
                    Else
                        isIncomingNewer = False
                    End If
                    If isIncomingNewer Then
                        ' Keeps the stored IsOutOfStock value instead of the incoming one.
                        If UCase(tableName) = "PRODUCTS" Then
                            dtUpdateData.Rows(i).Item("IsOutOfStock") = existingRow.Item("IsOutOfStock")
                        End If
                        ' A pending batch is flushed before this row joins when it already holds
                        ' more than 10000 keys, or when any leading key differs from this row's.
                        If isDeleteOldData Then
                            If pendingDeleteCount > 10000 Then
                                tempStr = "Delete"
                            Else
                                tempStr = ""
                                ' With a single key this loop does not run, so the batch flushes
                                ' only on the size limit.
                                For j = 0 To keyName.Length - 2
                                    If pendingKeyValues(j) <> dtUpdateData.Rows(i).Item(keyName(j)) Then
                                        tempStr = "Delete"
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Builds " Where k1 = 'a' AND ... kLast IN (...)" from the batch. The
                            ' builder text ends with ", ", which Mid strips.
                            If tempStr <> "" Then
                                tempStr = " Where "
                                For j = 0 To keyName.Length - 2
                                    tempStr &= keyName(j) & " = " & QuoteValue(pendingKeyValues(j)) & " AND "
                                Next
                                pendingKeyValues(keyName.Length - 1) = tempStringBuilder.ToString
                                tempStr &= keyName(keyName.Length - 1) & " IN (" & Mid(pendingKeyValues(keyName.Length - 1), 1, Len(pendingKeyValues(keyName.Length - 1)) - 2) & ") "
                                sql = "Delete From " & tableName & tempStr
                                If isWriteSQLLog Then
                                    WriteSQLStatementLogFile(xmlFilename, "Delete Data From Table " & tableName, sql)
                                End If
                                dbUtil.sqlExecute(sql, objCnn, objTrans)
                                ' The same rows are removed from each dependent table.
                                ' UserDefineValue and MenuComment are matched through their own ID
                                ' columns rather than the shared key names.
                                For v = 0 To delTableName.Length - 1
                                    Select Case delTableName(v)
                                        Case "UserDefineValue"
                                            ' When keyName has one entry, slot 0 is also the last
                                            ' slot, so it holds the quoted ID list built just
                                            ' above.
                                            sql = "Delete From UserDefineValue Where MemberStaffID IN (" & Mid(pendingKeyValues(0), 1, Len(pendingKeyValues(0)) - 2) & ") "
                                            Select Case tableName
                                                Case "Members"
                                                    ' Restricts the delete to rows owned by members (1)
                                                    ' or staff (0), matching the main table.
                                                    sql &= " AND MemberOrStaff = 1 "
                                                Case "Staffs"
                                                    sql &= " AND MemberOrStaff = 0 "
                                            End Select
                                        Case "MenuComment"
                                            sql = "Delete From MenuComment Where MenuCommentID IN (" & Mid(pendingKeyValues(0), 1, Len(pendingKeyValues(0)) - 2) & ") "
                                        Case Else
                                            sql = "Delete From " & delTableName(v) & tempStr
                                    End Select
                                    If isWriteSQLLog Then
                                        WriteSQLStatementLogFile(xmlFilename, "Delete Data From Table " & delTableName(v), sql)
                                    End If
                                    dbUtil.sqlExecute(sql, objCnn, objTrans)
                                Next
                                ' Resets the batch after it is flushed, so the current row starts
                                ' a new one.
                                pendingKeyValues(pendingKeyValues.Length - 1) = ""
                                tempStringBuilder = New StringBuilder
                                pendingDeleteCount = 0
                            End If
                        End If
                        ' The current row starts or extends the batch. For example, newer rows
                        ' (1,10), (1,11), (2,10) on keys (ProductLevelID, ProductID) give "Where
                        ' ProductLevelID = '1' AND ProductID IN ('10', '11')" when (2,10) arrives.
                        ' (2,10) then waits for the final flush.
                        For j = 0 To pendingKeyValues.Length - 2
                            pendingKeyValues(j) = dtUpdateData.Rows(i).Item(keyName(j))
                        Next
                        isDeleteOldData = True
                        j = pendingKeyValues.Length - 1
                        tempStringBuilder.Append(QuoteValue(dtUpdateData.Rows(i).Item(keyName(j))) & ", ")
                        pendingDeleteCount += 1
                        ' The newer row stays in dtUpdateData and is inserted again after its old
                        ' copy is deleted.
                        isAddingRow = True
                    Else
                        isAddingRow = False
                    End If
                End If
                ' A skipped row is removed from dtUpdateData, and its child rows are removed from
                ' dsUpdateData, so neither is carried forward.
                If Not isAddingRow Then
                    ' Maps the child table name to its dataset table name. UserDefineValue becomes
                    ' MEMBERUSERDEFINEVALUE or STAFFUSERDEFINEVALUE. For any other parent table it
                    ' maps to "", which matches no dataset table.
                    For v = 0 To delTableName.Length - 1
                        Select Case delTableName(v)
                            Case "UserDefineValue"
                                Select Case tableName
                                    Case "Members"
                                        tempStr = UCase("MemberUserDefineValue")
                                    Case "Staffs"
                                        tempStr = UCase("StaffUserDefineValue")
                                    Case Else
                                        tempStr = ""
                                End Select
                            Case Else
                                tempStr = UCase(delTableName(v))
                        End Select
                        ' Dataset table names are compared in upper case.
                        For k = 0 To dsUpdateData.Tables.Count - 1
                            If UCase(dsUpdateData.Tables(k).TableName) = tempStr Then
                                For l = 0 To dsUpdateData.Tables(k).Rows.Count - 1
                                    If l >= dsUpdateData.Tables(k).Rows.Count Then
                                        Exit For
                                    End If
                                    isKeyMatch = False
                                    ' Every key must be equal for a match. UserDefineValue and
                                    ' MenuComment compare one fixed ID column against each key in
                                    ' turn.
                                    For j = 0 To keyName.Length - 1
                                        Select Case UCase(delTableName(v))
                                            Case UCase("UserDefineValue")
                                                Select Case tableName
                                                    Case "Members"
                                                        keyList = "MemberStaffID"
                                                    Case "Staffs"
                                                        keyList = "MemberStaffID"
                                                    Case Else
                                                        keyList = "MemberStaffID"
                                                End Select
                                            Case UCase("MenuComment")
                                                keyList = "MenuCommentID"
                                            Case Else
                                                keyList = keyName(j)
                                        End Select
                                        If dsUpdateData.Tables(k).Rows(l).Item(keyList) = dtUpdateData.Rows(i).Item(keyName(j)) Then
                                            isKeyMatch = True
                                        Else
                                            isKeyMatch = False
                                            Exit For
                                        End If
                                    Next
                                    ' After RemoveAt, l is stepped back so the row that moved into
                                    ' this index is tested next.
                                    If isKeyMatch Then
                                        dsUpdateData.Tables(k).Rows.RemoveAt(l)
                                        l = l - 1
                                    End If
                                Next
                                ' Only the first dataset table with that name is scanned.
                                Exit For
                            End If
                        Next
                    Next
                    ' Stepping i back makes the next pass visit the row that moved into index i.
                    dtUpdateData.Rows.RemoveAt(i)
                    i = i - 1
                End If
            Next
            ' Flushes the last open batch, using the same delete statements as inside the loop.
            If isDeleteOldData Then
                tempStr = " Where "
                For j = 0 To keyName.Length - 2
                    tempStr &= keyName(j) & " = " & QuoteValue(pendingKeyValues(j)) & " AND "
                Next
                pendingKeyValues(keyName.Length - 1) = tempStringBuilder.ToString
                tempStr &= keyName(keyName.Length - 1) & " IN (" & Mid(pendingKeyValues(keyName.Length - 1), 1, Len(pendingKeyValues(keyName.Length - 1)) - 2) & ") "
                sql = "Delete From " & tableName & tempStr
                If isWriteSQLLog Then
                    WriteSQLStatementLogFile(xmlFilename, "Delete Data From Table " & tableName, sql)
                End If
                dbUtil.sqlExecute(sql, objCnn, objTrans)
                For v = 0 To delTableName.Length - 1
                    ' This final flush matches child table names in upper case.
                    Select Case UCase(delTableName(v))
                        Case UCase("UserDefineValue")
                            sql = "Delete From UserDefineValue Where MemberStaffID IN (" & Mid(pendingKeyValues(0), 1, Len(pendingKeyValues(0)) - 2) & ") "
                            Select Case tableName
                                Case "Members"
                                    sql &= " AND MemberOrStaff = 1 "
                                Case "Staffs"
                                    sql &= " AND MemberOrStaff = 0 "
                            End Select
                        Case UCase("MenuComment")
                            sql = "Delete From MenuComment Where MenuCommentID IN (" & Mid(pendingKeyValues(0), 1, Len(pendingKeyValues(0)) - 2) & ") "
                        Case Else
                            sql = "Delete From " & delTableName(v) & tempStr
                    End Select
                    If isWriteSQLLog Then
                        WriteSQLStatementLogFile(xmlFilename, "Delete Data From Table " & delTableName(v), sql)
                    End If
                    dbUtil.sqlExecute(sql, objCnn, objTrans)
                Next
            End If
            ' Inserts the surviving rows: new keys, plus newer rows whose old copies were just
            ' deleted.
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtUpdateData, tableName, isWriteSQLLog, xmlFilename)
            Return 1
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns a comma list of MemberGroupIDs inserted at a ProductLevel other than 1, as text
    ''' usable inside an IN (...) clause.
    ''' </summary>
    Public Shared Function GetMemberGroupAddingFromBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction)
        Dim sql As String
        Dim dtList As DataTable
        Dim i As Integer
        Dim returnValue As String
        sql = "Select MemberGroupID From MemberGroup mg, ProductLevel pl Where mg.InsertAtProductLevelID = pl.ProductLevelID AND pl.ProductLevelID <> 1 "
        Try
            ' A failed query is treated the same as no rows.
            dtList = dbUtil.List(sql, objCnn, objTrans)
            returnValue = ""
            For i = 0 To dtList.Rows.Count - 1
                returnValue &= dtList.Rows(i).Item("MemberGroupID") & ", "
            Next
        Catch ex As Exception
            returnValue = ""
        End Try
        ' "-1" keeps the list non-empty, so a caller's IN or NOT IN clause stays valid SQL.
        If returnValue <> "" Then
            returnValue = Mid(returnValue, 1, Len(returnValue) - 2)
        Else
            returnValue = "-1"
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Same scheme as the member-group list: StaffRoleIDs whose AddingFromBranch refers to a
    ''' ProductLevelID above 1. Errors or no rows give "-1".
    ''' </summary>
    Public Shared Function GetStaffRoleAddingFromBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction)
        Dim sql As String
        Dim dtList As DataTable
        Dim i As Integer
        Dim returnValue As String
        sql = "Select StaffRoleID From StaffRole sr, ProductLevel pl Where sr.AddingFromBranch = pl.ProductLevelID AND pl.ProductLevelID > 1 "
        Try
            dtList = dbUtil.List(sql, objCnn, objTrans)
            returnValue = ""
            For i = 0 To dtList.Rows.Count - 1
                returnValue &= dtList.Rows(i).Item("StaffRoleID") & ", "
            Next
        Catch ex As Exception
            returnValue = ""
        End Try
        If returnValue <> "" Then
            returnValue = Mid(returnValue, 1, Len(returnValue) - 2)
        Else
            returnValue = "-1"
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Replaces one shop's staff-access rows. It deletes rows for shopID whose StaffRoleID is not
    ''' in the given list, then inserts AddDataTable.
    ''' </summary>
    Public Shared Function DeleteAllStaffAccessDataAndAddDataToDatabaseForBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal AddDataTable As DataTable, ByVal tableName As String, ByVal shopID As Integer, ByVal groupOfStaffRoleIDNotIn As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
        Dim sql As String
        ' groupOfStaffRoleIDNotIn is placed inside NOT IN (...) as given, so it must be a
        ' non-empty comma list; "-1" from the helper above removes every row for the shop.
        sql = "Delete From " & tableName & " Where ProductLevelID = " & shopID & " AND " & " StaffRoleID NOT IN ("
        sql &= groupOfStaffRoleIDNotIn & ")"
        If isWriteSQLLog Then
            WriteSQLStatementLogFile(xmlFileName, "Delete All StaffAccess From Table " & tableName, sql)
        End If
        dbUtil.sqlExecute(sql, objCnn, objTrans)
        AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, AddDataTable, tableName, isWriteSQLLog, xmlFileName)
    End Function

    ''' <summary>
    ''' Deletes rows in tableName for every StaffRoleID outside the list, across all shops, then
    ''' inserts AddDataTable.
    ''' </summary>
    Public Shared Function DeleteAllStaffRoleDataAndAddDataToDatabaseForBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal AddDataTable As DataTable, ByVal tableName As String, ByVal groupOfStaffRoleIDNotIn As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
        Dim sql As String
        sql = "Delete From " & tableName & " Where StaffRoleID NOT IN ("
        sql &= groupOfStaffRoleIDNotIn & ")"
        If isWriteSQLLog Then
            WriteSQLStatementLogFile(xmlFileName, "Delete All StaffRole From Table " & tableName, sql)
        End If
        dbUtil.sqlExecute(sql, objCnn, objTrans)
        AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, AddDataTable, tableName, isWriteSQLLog, xmlFileName)
    End Function

    ''' <summary>
    ''' Deletes rows in tableName for every MemberGroupID outside the list, then inserts
    ''' AddDataTable; the list is written into NOT IN (...) as given.
    ''' </summary>
    Public Shared Function DeleteAllMemberGroupDataAndAddDataToDatabaseForBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal AddDataTable As DataTable, ByVal tableName As String, ByVal groupOfMemberGroupIDNotIn As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
        Dim sql As String
        sql = "Delete From " & tableName & " Where MemberGroupID NOT IN ("
        sql &= groupOfMemberGroupIDNotIn & ")"
        If isWriteSQLLog Then
            WriteSQLStatementLogFile(xmlFileName, "Delete All MemberGroup From Table " & tableName, sql)
        End If
        dbUtil.sqlExecute(sql, objCnn, objTrans)
        AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, AddDataTable, tableName, isWriteSQLLog, xmlFileName)
    End Function

    ''' <summary>
    ''' Clears one shop's member-group access except the listed groups, then inserts addDataTable
    ''' into tableName.
    ''' </summary>
    Public Shared Function DeleteAllMemberGroupAccessAndAddDataToDatabaseForBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal addDataTable As DataTable, ByVal tableName As String, ByVal shopID As Integer, ByVal groupOfMemberGroupIDNotIn As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
        Dim sql As String
        ' The delete always targets MemberGroupAccess; tableName is used only for the log label
        ' and the insert.
        sql = "Delete From MemberGroupAccess Where ProductLevelID = " & shopID & " AND MemberGroupID NOT IN ("
        sql &= groupOfMemberGroupIDNotIn & ") "
        If isWriteSQLLog Then
            WriteSQLStatementLogFile(xmlFileName, "Delete All MemberGroupAccess From Table " & tableName, sql)
        End If
        dbUtil.sqlExecute(sql, objCnn, objTrans)
        AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, addDataTable, tableName, isWriteSQLLog, xmlFileName)
    End Function

    ''' <summary>
    ''' Removes every InventoryViewForStaffRoleView row whose ViewFromProductLevelID is shopID and
    ''' returns the sqlExecute result.
    ''' </summary>
    Public Shared Function DeleteInventoryViewForStaffRoleViewOfUpdateShopFromDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer) As Integer
        Dim sql As String
        sql = "Delete From InventoryViewForStaffRoleView Where ViewFromProductLevelID = " & shopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Removes every InventoryView row whose ViewFromProductLevelID is shopID and returns the
    ''' sqlExecute result.
    ''' </summary>
    Public Shared Function DeleteInventoryViewOfUpdateShopFromDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer) As Integer
        Dim sql As String
        sql = "Delete From InventoryView Where ViewFromProductLevelID = " & shopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Replaces voucher details. It deletes VoucherDetail and VoucherRange rows for the voucher
    ''' types in dtVDetail and inserts dtVDetail into VoucherDetail. It then flags as Deleted every
    ''' detail whose type is not referenced by a live promotion or redeem setting.
    ''' </summary>
    Public Shared Function DeleteAllVoucherDetailAndAddDataToDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtVDetail As DataTable, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
        Dim sql As String
        Dim dtList As DataTable
        Dim i As Integer
        Dim tempString As String
        tempString = ""
        ' Duplicate VoucherTypeIDs are harmless inside IN.
        For i = 0 To dtVDetail.Rows.Count - 1
            tempString &= QuoteValue(dtVDetail.Rows(i).Item("VoucherTypeID")) & ", "
        Next
        If tempString <> "" Then
            tempString = "(" & Mid(tempString, 1, Len(tempString) - 2) & ")"
        Else
            ' An empty dtVDetail gives "(-1)", so the deletes run as valid SQL and remove only
            ' rows with VoucherTypeID -1.
            tempString = "(-1)"
        End If

        sql = "Delete From VoucherDetail Where VoucherTypeID IN " & tempString
        If isWriteSQLLog Then
            WriteSQLStatementLogFile(xmlFileName, "Delete From VoucherDetail", sql)
        End If
        dbUtil.sqlExecute(sql, objCnn, objTrans)
        ' VoucherRange is cleared for the same types, but only VoucherDetail is refilled here.
        sql = "Delete From VoucherRange Where VoucherTypeID IN " & tempString
        If isWriteSQLLog Then
            WriteSQLStatementLogFile(xmlFileName, "Delete From VoucherRange", sql)
        End If
        dbUtil.sqlExecute(sql, objCnn, objTrans)
        AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtVDetail, "VoucherDetail", isWriteSQLLog, xmlFileName)

        tempString = ""
        ' Collects the voucher type IDs still referenced: links of non-deleted price groups with
        ' TypeID 4 or 5, non-zero next-receipt coupon types, and non-deleted redeem settings of
        ' type 2. UNION drops duplicates.
        sql = "Select pl.LinkID From PromotionLink pl, PromotionPriceGroup pg Where pl.PriceGroupID = pg.PriceGroupID AND pg.TypeID IN (4,5) AND pg.Deleted = 0 " & _
            " UNION Select pg.NextReceiptCouponVoucherTypeID as LinkID From PromotionPriceGroup pg Where pg.NextReceiptCouponVoucherTypeID <> 0 AND pg.Deleted = 0 " & _
            " UNION Select CouponVoucherTypeID as LinkID From RedeemPointSetting Where RedeemTypeID = 2 AND Deleted = 0 "
        dtList = dbUtil.List(sql, objCnn, objTrans)
        For i = 0 To dtList.Rows.Count - 1
            tempString &= dtList.Rows(i).Item("LinkID") & ", "
        Next
        ' When no IDs are referenced, nothing is flagged.
        If tempString <> "" Then
            tempString = "Where VoucherTypeID NOT IN (" & Mid(tempString, 1, Len(tempString) - 2) & ") "

            ' The update covers every VoucherDetail row outside the referenced list, including
            ' rows inserted just above.
            sql = "Update VoucherDetail Set Deleted = 1 " & tempString
            If isWriteSQLLog Then
                WriteSQLStatementLogFile(xmlFileName, "Update Deleted In Voucher.", sql)
            End If
            dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If
    End Function

    ''' <summary>
    ''' Converts the value with Convert.ToString, so DBNull and Nothing become an empty string. It
    ''' then escapes it with MySqlHelper.EscapeString and wraps it in single quotes for direct use
    ''' in SQL text.
    ''' </summary>
    Private Shared Function QuoteValue(ByVal value As Object) As String
        Return "'" & Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value)) & "'"
    End Function
End Class
