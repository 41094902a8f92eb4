' Reconciles data tables sent from a shop before they are written to the HQ MySQL database, then
' replaces existing HQ rows by key. Each check method loads the incoming keys and UpdateDate
' values, in batches, into a MySQL temporary table named with the shop ID and the connection's
' server thread. It joins that table against the live table and then edits the incoming DataTable
' in place. The delete-and-add functions walk a DataTable in groups of consecutive rows that share
' their leading keys, delete the matching HQ rows for each group, and then pass the whole table to
' AddBlockOfDataInToDatabase. All SQL runs on the caller's connection and transaction.
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.POSUtil
Imports pRoMiSe.POSBusiness.BusinessConstant
Imports pRoMiSeMySQLBackupAndRestore.MySQLBackupAndRestore.ConstantAndEnum

Partial Public Class ImportDataMySQL

#Region "Export and Import From Shop To HQ"

#Region "Promotion Package"

    ''' <summary>
    ''' Drops incoming package rows whose HQ copy has the same or a newer UpdateDate, or whose
    ''' incoming UpdateDate is NULL. At the package level it also drops those packages' component
    ''' rows. With isForPromotionPackageDetail True it matches on PackageID and DetailID against
    ''' MemberPromotionPackageDetail, and dtPromotionPackageComponent is left untouched.
    ''' </summary>
    Public Shared Sub CheckAndRemoveMemberPromotionPackageDataThatNotToBeUpdate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtPromotionPackage As DataTable, ByRef dtPromotionPackageComponent As DataTable, ByVal fromShopID As Integer, ByVal isForPromotionPackageDetail As Boolean)

        ' Keeps the temp table name distinct per shop and per connection thread; for example, shop
        ' 12 on thread 345 gives the suffix "12_345".
        Dim tempTableSuffix As String = fromShopID & "_" & objCnn.ServerThread

        ' With no rows there is nothing to compare, so the method returns before any temp table is
        ' created.
        If dtPromotionPackage.Rows.Count = 0 Then Exit Sub

        ' A temporary table lives until its connection closes, so a table left by an earlier call
        ' on the same connection is removed first.
        Dim strSQL As String = "Drop Temporary Table If Exists UpdateMemberPromotionPackage" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If NOT Exists UpdateMemberPromotionPackage" & tempTableSuffix & "  (PackageID varchar(50) NOT NULL" _
                        & ", DetailID int NOT NULL" _
                        & ", UpdateDate datetime NULL) "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Dim sb As StringBuilder = New StringBuilder
        Dim bufferedRowCount = 0
        ' The loop runs one step past the last row, and that extra pass only flushes the buffer.
        ' Flushes also happen whenever 1000 tuples are buffered. For example, 2500 rows flush at i
        ' = 1000, at i = 2000 and at the final pass, with 1000, 1000 and 500 tuples.
        For i = 0 To dtPromotionPackage.Rows.Count
            Dim needExecute As Boolean

            If i = dtPromotionPackage.Rows.Count Then
                needExecute = True
            ElseIf bufferedRowCount = 1000 Then
                needExecute = True
            Else
                needExecute = False
            End If

            If needExecute = True Then
                strSQL = sb.ToString
                ' Mid strips the trailing ", " of the last tuple. Every row appends a tuple and
                ' the table is non-empty, so the buffer is never blank at a flush.
                strSQL = "Insert INTO UpdateMemberPromotionPackage" & tempTableSuffix & "(PackageID, DetailID, UpdateDate) VALUES" _
                        & Mid(strSQL, 1, Len(strSQL) - 2)
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                sb = New StringBuilder
                bufferedRowCount = 0
            End If

            If i = dtPromotionPackage.Rows.Count Then Exit For

            Dim strUpdateDate As String
            ' A NULL incoming date stays NULL in the temp table, and the query below treats it as
            ' stale, so such a row is removed whenever its key exists in HQ.
            If IsDBNull(dtPromotionPackage.Rows(i).Item("UpdateDate")) Then
                strUpdateDate = "NULL"
            Else
                strUpdateDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(CDate(dtPromotionPackage.Rows(i).Item("UpdateDate")))
            End If

            Dim strPackageDetailID As String
            If isForPromotionPackageDetail = False Then
                strPackageDetailID = "0, "
            Else
                strPackageDetailID = CLng(dtPromotionPackage.Rows(i).Item("DetailID")) & ", "
            End If

            ' PackageID passes through ReplaceSuitableStringForSQL before it is placed between
            ' quotes in the VALUES list.
            sb.Append("('" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtPromotionPackage.Rows(i).Item("PackageID")) & "', " _
                    & strPackageDetailID _
                    & strUpdateDate _
                    & "), ")
            bufferedRowCount = bufferedRowCount + 1
        Next

        ' The join returns HQ rows whose UpdateDate is greater than or equal to the incoming date.
        ' If the HQ UpdateDate is NULL, the comparison yields NULL, so the incoming row is kept
        ' unless its own date is NULL.
        If isForPromotionPackageDetail = False Then
            ' For connect to promotionpackage table
            strSQL = "Select pp.PackageID From MemberPromotionPackage pp, UpdateMemberPromotionPackage" & tempTableSuffix & " up" _
                        & " Where pp.PackageID = up.PackageID AND ((up.UpdateDate <= pp.UpdateDate) OR (up.UpdateDate IS NULL))" _
                        & " Order By PackageID "
        Else
            ' For connect to promotionpackage_detail table
            strSQL = "Select pp.PackageID, pp.DetailID From MemberPromotionPackageDetail pp, UpdateMemberPromotionPackage" & tempTableSuffix & " up" _
                        & " Where pp.PackageID = up.PackageID AND pp.DetailID = up.DetailID AND " _
                        & " ((up.UpdateDate <= pp.UpdateDate) OR (up.UpdateDate IS NULL))" _
                        & " Order By PackageID, DetailID "
        End If
        ' dt holds the keys whose incoming rows must not overwrite HQ.
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn, objTrans)

        For i = 0 To dt.Rows.Count - 1
            'the data in real db is update date more then table data => so remove it from dt table
            Dim dr() As DataRow
            If isForPromotionPackageDetail = False Then
                ' Deletes every incoming row with that PackageID. AcceptChanges then commits the
                ' deletions, so the rows leave the Rows collection before the next Select.
                dr = dtPromotionPackage.Select("PackageID = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dt.Rows(i).Item("PackageID")) & "' ")
                For j = 0 To dr.Length - 1
                    dr(j).Delete()
                Next
                dtPromotionPackage.AcceptChanges()

                ' Component rows of a skipped package are removed as well, so no components are
                ' imported for a package that is not updated.
                dr = dtPromotionPackageComponent.Select("PackageID = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dt.Rows(i).Item("PackageID")) & "' ")
                For j = 0 To dr.Length - 1
                    dr(j).Delete()
                Next
                dtPromotionPackageComponent.AcceptChanges()
            Else
                ' In detail mode both keys must match, and DetailID is compared as a bare number.
                dr = dtPromotionPackage.Select("PackageID = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dt.Rows(i).Item("PackageID")) & "' " _
                                               & "AND " _
                                               & "DetailID = " & dt.Rows(i).Item("DetailID"))
                For j = 0 To dr.Length - 1
                    dr(j).Delete()
                Next
                dtPromotionPackage.AcceptChanges()
            End If
        Next

        ' The temp table is dropped only after the filtering, because the query above reads it.
        strSQL = "Drop Temporary Table If Exists UpdateMemberPromotionPackage" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Sub

#End Region

#Region "Member Code"

    ''' <summary>
    ''' Appends "_DUP" in dtData to the MemberCode of any incoming member whose code is already held
    ''' by a different, non-deleted HQ member. Rows are renamed, never removed.
    ''' </summary>
    Public Shared Sub CheckAndUpdateMemberDataForSameCodeDifferenceID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtData As DataTable, ByVal fromShopID As Integer)
        If dtData.Rows.Count = 0 Then Exit Sub

        Dim tempTableSuffix As String = fromShopID & "_" & objCnn.ServerThread

        Dim strSQL As String = "Drop Temporary Table If Exists CheckExistCode" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If NOT Exists CheckExistCode" & tempTableSuffix & "  (UpdateMemberID int NOT NULL" _
                        & ", MemberCode varchar(50)" _
                        & ", UpdateDate datetime NULL) "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Dim sb As StringBuilder = New StringBuilder
        Dim bufferedRowCount As Integer
        ' The buffer flushes once more than 6000 tuples are held, so a batch carries up to 6001
        ' rows. bufferedRowCount counts only rows that have a MemberCode.
        For i = 0 To dtData.Rows.Count
            Dim needExecute As Boolean

            If i = dtData.Rows.Count Then
                needExecute = True
            ElseIf bufferedRowCount > 6000 Then
                needExecute = True
            Else
                needExecute = False
            End If

            If needExecute = True Then
                strSQL = sb.ToString
                ' Rows without a MemberCode add nothing, so the buffer can be empty here.
                If strSQL <> "" Then
                    strSQL = Mid(strSQL, 1, Len(strSQL) - 2)
                    strSQL = "Insert INTO CheckExistCode" & tempTableSuffix & "(UpdateMemberID, MemberCode, UpdateDate) VALUES " & strSQL
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                End If
                sb = New StringBuilder
                bufferedRowCount = 0
            End If

            If i = dtData.Rows.Count Then Exit For

            ' Rows with a NULL MemberCode are never sent to the temp table, so they are never
            ' renamed.
            If IsDBNull(dtData.Rows(i).Item("MemberCode")) = False Then
                Dim strUpdateDate As String
                If IsDBNull(dtData.Rows(i).Item("UpdateDate")) = True Then
                    strUpdateDate = "NULL"
                Else
                    strUpdateDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(CDate(dtData.Rows(i).Item("UpdateDate")))
                End If

                ' MemberID goes through CLng so it is written unquoted into the integer column.
                sb.Append("(" & CLng(dtData.Rows(i).Item("MemberID")) & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtData.Rows(i).Item("MemberCode")) & "', " & strUpdateDate & "), ")
                bufferedRowCount = bufferedRowCount + 1
            End If
        Next

        ' Check table Members and data of table temp
        strSQL = "Select c.* From Members m, CheckExistCode" & tempTableSuffix & " c Where m.MemberID = c.UpdateMemberID AND m.UpdateDate <> c.UpdateDate "
        ' Must Comment strSQL1 Because when Member Activate and Deactivate in Shop this case will be fall: So must be compare via MemberCode
        strSQL = "Select c.* From Members m, CheckExistCode" & tempTableSuffix & " c Where m.MemberCode = c.MemberCode AND m.MemberID <> c.UpdateMemberID AND m.Deleted = 0 AND m.MemberCode NOT LIKE '%_Dup'"
        ' The query assigned last is the one that runs. It matches on code rather than on ID,
        ' skipping HQ members that are deleted or whose code already matches the '%_Dup' pattern.
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn, objTrans)

        ' The result is already in dt, so the temp table can be dropped before the in-memory
        ' edits.
        strSQL = "Drop Temporary Table If Exists CheckExistCode" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        For i = 0 To dt.Rows.Count - 1
            ' For example, incoming MemberID 50 with code "A100", while HQ MemberID 77 holds
            ' "A100" with Deleted = 0, leaves the incoming row with code "A100_DUP".
            Dim dr() As DataRow = dtData.Select("MemberID = " & dt.Rows(i).Item("UpdateMemberID"))
            For j = 0 To dr.Length - 1
                dr(j).Item("MemberCode") = dr(j).Item("MemberCode") & "_DUP"
            Next
        Next
    End Sub

#End Region

#Region "ValueDesign_CardNoDetail"

    ''' <summary>
    ''' Removes incoming card rows whose HQ row has the same or a newer UpdateDate. For the
    ''' remaining rows, it copies the HQ MemberID into incoming rows that carry MemberID 0.
    ''' </summary>
    Public Shared Sub CheckAndUpdateValueDesignCardNoDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtData As DataTable, ByVal fromShopID As Integer)
        If dtData.Rows.Count = 0 Then Exit Sub

        Dim tempTableSuffix As String = fromShopID & "_" & objCnn.ServerThread

        Dim strSQL As String = "Drop Temporary Table If Exists CheckVDCardNo" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If NOT Exists CheckVDCardNo" & tempTableSuffix & "  (CardNo varchar(30) NOT NULL" _
                                                                                & ", MemberID int NOT NULL" _
                                                                                & ", UpdateDate datetime NULL) "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Dim sb As StringBuilder = New StringBuilder
        Dim bufferedRowCount As Integer
        ' Batches flush after more than 6000 buffered tuples, plus once on the extra final pass.
        For i = 0 To dtData.Rows.Count
            Dim needExecute As Boolean

            If i = dtData.Rows.Count Then
                needExecute = True
            ElseIf bufferedRowCount > 6000 Then
                needExecute = True
            Else
                needExecute = False
            End If

            If needExecute = True Then
                strSQL = sb.ToString
                ' Every row appends a tuple, so the buffer is never blank here and Mid safely
                ' strips the trailing ", ".
                strSQL = Mid(strSQL, 1, Len(strSQL) - 2)
                strSQL = "Insert INTO CheckVDCardNo" & tempTableSuffix & "(CardNo, MemberID, UpdateDate)" _
                                    & " VALUES " _
                                    & strSQL
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                sb = New StringBuilder
                bufferedRowCount = 0
            End If

            If i = dtData.Rows.Count Then Exit For

            Dim updateDate As String

            If IsDBNull(dtData.Rows(i).Item("UpdateDate")) = True Then
                updateDate = "NULL"
                dtData.Rows(i).Item("UpdateDate") = Date.MinValue
            Else
                updateDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(CDate(dtData.Rows(i).Item("UpdateDate")))
            End If

            sb.Append("('" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtData.Rows(i).Item("CardNo").ToString()) _
                    & "', " & CLng(dtData.Rows(i).Item("MemberID")) _
                    & ", " & updateDate _
                    & "), ")
            bufferedRowCount = bufferedRowCount + 1
        Next

        ' Check table ValueDesign_CardNoDetail and data of table temp
        strSQL = "Select vcd.* From ValueDesign_CardNoDetail vcd, CheckVDCardNo" & tempTableSuffix & " c Where vcd.CardNo = c.CardNo "
        ' The join uses CardNo only; the dates are compared in memory below.
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn, objTrans)

        strSQL = "Drop Temporary Table If Exists CheckVDCardNo" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        ' The For bound is computed once, and rows are removed during the loop. The check on the
        ' next line ends the loop when removals have shortened the table, and i - 1 after RemoveAt
        ' keeps the shifted row from being skipped.
        For i = 0 To dtData.Rows.Count - 1
            If i = dtData.Rows.Count Then Exit For

            Dim dr() As DataRow = dt.Select("CardNo = '" & dtData.Rows(i).Item("CardNo") & "' ")
            If dr.Length > 0 Then
                ' A NULL HQ date counts as Date.MinValue. If both dates are NULL, both become
                ' MinValue, >= holds, and the incoming row is removed.
                If IsDBNull(dr(0).Item("UpdateDate")) = True Then
                    dr(0).Item("UpdateDate") = Date.MinValue
                End If

                ' An incoming row is kept only if it is strictly newer than HQ. For example, equal
                ' timestamps remove it.
                If dr(0).Item("UpdateDate") >= dtData.Rows(i).Item("UpdateDate") Then
                    dtData.Rows.RemoveAt(i)
                    i = i - 1
                    dtData.AcceptChanges()
                ElseIf dr(0).Item("MemberID") <> 0 And dtData.Rows(i).Item("MemberID") = 0 Then
                    dtData.Rows(i).Item("MemberID") = dr(0).Item("MemberID")
                End If
            End If
        Next
    End Sub

#End Region

#Region "Add data into database for 2 key database , 3 key database, N key database"

    ''' <summary>
    ''' Deletes the HQ rows that match each run of rows sharing strKey1, limited to the strKey2
    ''' values seen in that run, then inserts all of dtData. An empty table returns 0 before any SQL
    ''' runs.
    ''' </summary>
    Public Shared Function DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtData As DataTable, ByVal strKey1 As String, ByVal strKey2 As String, ByVal tableName As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
        Dim sb As StringBuilder = New StringBuilder
        Dim strKey1Current As String
        Dim strKey2Current As String
        Try
            If dtData.Rows.Count <> 0 Then
                ' Seeding strKey1Current from row 0 stops the first row from triggering a flush.
                ' The -1 sentinel for strKey2 makes the first row's key always differ.
                strKey1Current = dtData.Rows(0).Item(strKey1)
                strKey2Current = -1
            Else
                Return 0
            End If

            Dim needExecuted As Boolean
            For i = 0 To dtData.Rows.Count
                ' The 9000-row split counts rows from the start of the table, not from the start
                ' of a group. For example, 20000 rows with one strKey1 produce deletes at i =
                ' 9000, at i = 18000 and at the end.
                If (i = dtData.Rows.Count) Or (i Mod 9000 = 0 And i <> 0) Then
                    ' When the amount of data >= 9000 then stop split and excute SQL statement
                    ' => buffer memory must be low about 8 mb => no sql deadlock situation
                    ' => not effect by the wait_timeout variable on device
                    needExecuted = True
                ElseIf Not strKey1Current = dtData.Rows(i).Item(strKey1) Then
                    ' A change in strKey1 closes the previous group before the current row is
                    ' buffered.
                    needExecuted = True
                Else
                    needExecuted = False
                End If

                If needExecuted = True Then
                    ' strKey2 IN `data`
                    Dim strKey2Data As String
                    strKey2Data = sb.ToString
                    ' If the buffer is blank, "-1" is used so that the IN list is still valid SQL.
                    If Not Trim(strKey2Data) = "" Then
                        strKey2Data = Mid(strKey2Data, 1, Len(strKey2Data) - 2)
                    Else
                        strKey2Data = "-1"
                    End If

                    Dim condition As String
                    ' Key values are quoted and escaped, while the column and table names are
                    ' inserted as given by the caller.
                    condition = " " & strKey2 & " IN (" & strKey2Data & ") AND " & strKey1 & " = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(strKey1Current) & "' "
                    ' Delete data belong to strKey2Data for this strKey1Current .
                    'Delete  data in client and then copy new data from server to client
                    Dim strSQL As String = "Delete From " & tableName & " Where " & condition
                    If isWriteSQLLog Then WriteSQLStatementLogFile(xmlFileName, "Delete Exist Data For 2 Key.", strSQL)
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                    sb = New StringBuilder

                    ' After a flush, strKey1Current moves to the current row's value, and
                    ' strKey2Current is reset to -1 so that this row's key is buffered for the new
                    ' group.
                    If i = dtData.Rows.Count Then
                        Exit For
                    ElseIf Not strKey1Current = dtData.Rows(i).Item(strKey1) Then
                        strKey1Current = dtData.Rows(i).Item(strKey1)
                    End If
                    strKey2Current = -1
                End If

                ' Only a change from the previous row is appended, so adjacent duplicates appear
                ' once in the IN list.
                If Not strKey2Current = dtData.Rows(i).Item(strKey2) Then
                    sb.Append("'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtData.Rows(i).Item(strKey2)) & "', ")
                    strKey2Current = dtData.Rows(i).Item(strKey2)
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try

        ' The insert runs once, after every delete, on the complete dtData.
        AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtData, tableName, isWriteSQLLog, xmlFileName)

    End Function

    ''' <summary>
    ''' Works like the 2-key version, except that a group is a run of rows sharing both strKey1 and
    ''' strKey2. The deletes are limited to the strKey3 values seen in that run.
    ''' </summary>
    Public Shared Function DeleteExistDataAndAddBlockOfDataIntoDatabaseFor3KeyDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtData As DataTable, ByVal strKey1 As String, ByVal strKey2 As String, ByVal strKey3 As String, ByVal tableName As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
        Dim sb As StringBuilder = New StringBuilder
        Dim strKey1Current As String
        Dim strKey2Current As String
        Dim strKey3Current As String
        Try
            If dtData.Rows.Count <> 0 Then
                ' Both leading keys are seeded from row 0, and strKey3Current starts at -1 so that
                ' the first row is buffered.
                strKey1Current = dtData.Rows(0).Item(strKey1)
                strKey2Current = dtData.Rows(0).Item(strKey2)
                strKey3Current = -1
            Else
                Return 0
            End If

            Dim needExecuted As Boolean
            For i = 0 To dtData.Rows.Count
                If (i = dtData.Rows.Count) Or (i Mod 9000 = 0 And i <> 0) Then
                    ' When the amount of data >= 9000 then stop split and excute SQL statement
                    ' => buffer memory must be low about 8 mb => no sql deadlock situation
                    ' => not effect by the wait_timeout variable on device
                    needExecuted = True
                ElseIf Not strKey1Current = dtData.Rows(i).Item(strKey1) Then
                    needExecuted = True
                ElseIf Not strKey2Current = dtData.Rows(i).Item(strKey2) Then
                    needExecuted = True
                Else
                    needExecuted = False
                End If

                If needExecuted = True Then
                    ' strKey2 IN `data`

                    Dim strKey3Data As String
                    strKey3Data = sb.ToString
                    If Not Trim(strKey3Data) = "" Then
                        strKey3Data = Mid(strKey3Data, 1, Len(strKey3Data) - 2)
                    Else
                        strKey3Data = "-1"
                    End If

                    Dim condition As String
                    ' The delete condition pins both leading keys to the group's values and limits
                    ' strKey3 to the buffered list.
                    condition = " " & strKey3 & " IN (" & strKey3Data & ") AND " _
                                & strKey2 & " = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(strKey2Current) & "' AND " _
                                & strKey1 & " = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(strKey1Current) & "' "
                    ' Delete data belong to strKey2Data for this strKey1Current .
                    'Delete  data in client and then copy new data from server to client
                    Dim strSQL As String = "Delete From " & tableName & " Where " & condition
                    If isWriteSQLLog Then WriteSQLStatementLogFile(xmlFileName, "Delete Exist Data For 3 Key.", strSQL)
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                    sb = New StringBuilder

                    If i = dtData.Rows.Count Then
                        Exit For
                    Else
                        ' Both leading keys are moved to the current row's values before that row
                        ' is buffered.
                        If Not strKey1Current = dtData.Rows(i).Item(strKey1) Then
                            strKey1Current = dtData.Rows(i).Item(strKey1)
                        End If

                        If Not strKey2Current = dtData.Rows(i).Item(strKey2) Then
                            strKey2Current = dtData.Rows(i).Item(strKey2)
                        End If
                    End If
                    strKey3Current = -1
                End If

                If Not strKey3Current = dtData.Rows(i).Item(strKey3) Then
                    sb.Append("'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtData.Rows(i).Item(strKey3)) & "', ")
                    strKey3Current = dtData.Rows(i).Item(strKey3)
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try

        ' The insert covers all of dtData, after every group has been deleted.
        AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtData, tableName, isWriteSQLLog, xmlFileName)
    End Function

    ''' <summary>
    ''' Generalises the grouping: the last name in strKey is the IN column, and all earlier names
    ''' define a group. With a single key there are no group keys, so splits come only from the
    ''' 9000-row blocks.
    ''' </summary>
    Public Shared Function DeleteExistDataAndAddBlockOfDataIntoDatabaseForNKeyDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtData As DataTable, ByVal strKey() As String, ByVal tableName As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
        Dim sb As StringBuilder = New StringBuilder
        ' The array is sized for all keys, but only the leading Length - 1 entries are used. The
        ' last key is tracked separately in strKeyNEndCurrent.
        Dim strKeyNCurrent(strKey.Length - 1) As String
        Dim strKeyNEndCurrent As String
        Dim i As Integer
        Dim j As Integer
        Try
            If dtData.Rows.Count <> 0 Then
                For i = 0 To strKey.Length - 2
                    strKeyNCurrent(i) = dtData.Rows(0).Item(strKey(i))
                Next
                strKeyNEndCurrent = -1
            Else
                Return 0
            End If

            Dim needExecuted As Boolean
            For i = 0 To dtData.Rows.Count
                If (i = dtData.Rows.Count) Or (i Mod 9000 = 0 And i <> 0) Then
                    ' When the amount of data >= 9000 then stop split and excute SQL statement
                    ' => buffer memory must be low about 8 mb => no sql deadlock situation
                    ' => not effect by the wait_timeout variable on device
                    needExecuted = True
                Else
                    needExecuted = False
                    ' The first leading key that differs from the current group is enough to
                    ' flush.
                    For j = 0 To strKey.Length - 2
                        If Not strKeyNCurrent(j) = dtData.Rows(i).Item(strKey(j)) Then
                            needExecuted = True
                            Exit For
                        End If
                    Next
                End If

                If needExecuted = True Then
                    ' strKey2 IN `data`

                    Dim strKeyNData As String = sb.ToString
                    If Not Trim(strKeyNData) = "" Then
                        strKeyNData = Mid(strKeyNData, 1, Len(strKeyNData) - 2)
                    Else
                        strKeyNData = "-1"
                    End If

                    ' For example, keys {"ShopID", "ProductID", "Seq"} give "Seq IN ('1', '2') AND
                    ' ShopID = '5' AND ProductID = '9'".
                    Dim condition As String = " " & strKey(strKey.Length - 1) & " IN (" & strKeyNData & ") "
                    For j = 0 To strKey.Length - 2
                        condition = condition & " AND " & strKey(j) & " = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(strKeyNCurrent(j)) & "' "
                    Next

                    ' Delete data belong to strKey2Data for this strKey1Current .
                    'Delete  data in client and then copy new data from server to client
                    Dim strSQL As String = "Delete From " & tableName & " Where " & condition
                    If isWriteSQLLog Then WriteSQLStatementLogFile(xmlFileName, "Delete Exist Data For N Key.", strSQL)
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                    sb = New StringBuilder

                    If i = dtData.Rows.Count Then
                        Exit For
                    Else
                        ' All leading keys are refreshed from the current row, so the next group
                        ' compares against this row.
                        For j = 0 To strKey.Length - 2
                            If Not strKeyNCurrent(j) = dtData.Rows(i).Item(strKey(j)) Then
                                strKeyNCurrent(j) = dtData.Rows(i).Item(strKey(j))
                            End If
                        Next
                    End If
                    strKeyNEndCurrent = -1
                End If

                ' As in the fixed-key versions, only a change in the last key from the previous
                ' row adds to the IN list.
                If Not strKeyNEndCurrent = dtData.Rows(i).Item(strKey(strKey.Length - 1)) Then
                    sb.Append("'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtData.Rows(i).Item(strKey(strKey.Length - 1))) & "', ")
                    strKeyNEndCurrent = dtData.Rows(i).Item(strKey(strKey.Length - 1))
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try

        ' The delete pass only clears existing rows, and this call then writes every incoming row.
        AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtData, tableName, isWriteSQLLog, xmlFileName)
    End Function

#End Region

#End Region

End Class
