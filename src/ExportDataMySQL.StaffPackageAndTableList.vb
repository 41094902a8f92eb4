Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports pRoMiSeMySQLBackupAndRestore
Imports pRoMiSeUtil
Imports POSMySQL
Imports POSMySQL.POSControl
Imports ZipForge
Imports POSDBSQLFront

Partial Public Class ExportDataMySQL

    Public Shared Function ExportValueDesignCardNoDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal fromShopID As Integer, ByVal toShopID As Integer, _
        ByVal dsVDCard As DataSet, ByVal exportDataType As Integer, ByVal manageDataType As ManageDataTypeMode, ByVal dtAllTable As DataTable) As DataSet
        ' Without a ValueDesign_CardNoDetail entry in dtAllTable, nothing is queried and dsVDCard
        ' comes back unchanged, so readers of the set must not assume these tables are present.
        If ExportDataMySQL.IsTableExist(dtAllTable, "ValueDesign_CardNoDetail") = False Then
            Return dsVDCard
        End If
        Dim dt As DataTable
        Dim lastTransferDate As DateTime
        Dim sqlStr As String
        Dim exportDateCondition As String
        ' The shared condition string is built once and reused for both the card and log queries
        ' below, so its unqualified column names must exist in both tables.
        Select Case manageDataType
            Case ManageDataTypeMode.AutoExportToHQ
                ' Auto-export to HQ ignores dates altogether and picks rows by the
                ' AlreadyExportToHQ flag instead.
                exportDateCondition = " AlreadyExportToHQ = 0 "
            Case Else
                If exportFromDate = "" And exportToDate = "" Then
                    ' With no dates given, the cut-off is the last transfer date recorded for this
                    ' shop pair and mode, compared as a full date-time against UpdateDate.
                    lastTransferDate = ExportDataMySQL.GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, 7, manageDataType)
                    exportDateCondition = " UpdateDate >= " & pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDate) & " "
                Else
                    exportDateCondition = ""
                    If exportFromDate <> "" Then
                        ' Explicit dates are spliced in as they stand, so callers must pass
                        ' ready-made MySQL date literals.
                        exportDateCondition = " (UpdateDate >= " & exportFromDate & ") "
                    End If

                    If exportToDate <> "" Then
                        If exportDateCondition <> "" Then
                            exportDateCondition = exportDateCondition & " AND "
                        End If
                        exportDateCondition = exportDateCondition & " (UpdateDate <= " & exportToDate & ") "
                    End If
                    If exportDateCondition = "" Then
                        exportDateCondition = " (UpdateDate Is NOT NULL)) "
                    End If
                End If
        End Select

        sqlStr = "Select * From ValueDesign_CardNoDetail Where " & exportDateCondition
        ' Shop 1 exports cards last used anywhere. Any other source shop only sends cards whose
        ' LastUseShopID is itself.
        If fromShopID <> 1 Then
            sqlStr = sqlStr & " AND LastUseShopID = " & fromShopID & " "
        End If
        ' Every condition above ends in a space, which is what lets "Order by" be appended with no
        ' leading space.
        sqlStr = sqlStr & "Order by UpdateDate "
        If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
            ' Combined with the UpdateDate ordering, each auto-export pass sends at most the 500
            ' oldest-updated unflagged cards. For example, 1,200 pending rows take three passes,
            ' provided the flag is set after each batch.
            sqlStr = sqlStr & " Limit 0,500 "
        End If
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "ValueDesign_CardNoDetail"
        dsVDCard.Tables.Add(dt)

        Select Case manageDataType
            ' In auto-export mode no ValueDesign_LogInfo table is added to the set.
            Case ManageDataTypeMode.AutoExportToHQ
            Case Else
                ' Logs are always limited to the source shop, even when fromShopID is 1, which is
                ' unlike the card query above.
                sqlStr = "Select * From ValueDesign_LogInfo Where ShopID = " & fromShopID & " AND" & exportDateCondition & "Order by ShopID, LogID "
                dt = dbUtil.List(sqlStr, objCnn)
                dt.TableName = "ValueDesign_LogInfo"
                dsVDCard.Tables.Add(dt)

        End Select

        Return dsVDCard
    End Function

    Public Shared Function ExportStaffSet(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsStaff As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, _
        ByVal exportFromDate As String, ByVal exportToDate As String, ByVal exportToBranch As Boolean, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As New DataTable
        Dim i As Integer
        Dim lastTransferDate As Date
        Dim syncStaffRoleIDList As String
        Dim fingerPrintDateCondition As String = ""
        Dim sqlStr, staffCon As String
        Dim sessionDateCondition As String = ""
        ' The three condition strings are built in step. The fingerprint and session strings start
        ' with " AND " because they are appended after a fixed Where clause, while staffCon
        ' carries its own Where.
        If exportFromDate = "" And exportToDate = "" Then
            lastTransferDate = ExportDataMySQL.GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, 6, manageDataType)
            staffCon = "Where s.UpdateDate >= " & pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDate) & " "
            fingerPrintDateCondition = " AND fps.UpdateDate >= " & pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDate) & " "
            ' The session filter compares SessionDate with the date-only form of the cut-off,
            ' while the staff and fingerprint filters use the full date-time.
            sessionDateCondition = " AND SessionDate >= " & pRoMiSeUtil.FormatDateForMySQL(lastTransferDate) & " "
        Else
            staffCon = ""
            If exportFromDate <> "" Then
                staffCon = " (s.UpdateDate >= " & exportFromDate & ") "
                fingerPrintDateCondition = " (fps.UpdateDate >= " & exportFromDate & ") "
                sessionDateCondition = " SessionDate >= " & exportFromDate & " "
            End If

            If exportToDate <> "" Then
                If staffCon <> "" Then
                    staffCon = staffCon & " AND "
                    fingerPrintDateCondition = fingerPrintDateCondition & " AND "
                    sessionDateCondition = sessionDateCondition & " AND "
                End If
                staffCon = staffCon & " (s.UpdateDate <= " & exportToDate & ") "
                fingerPrintDateCondition = fingerPrintDateCondition & " (fps.UpdateDate <= " & exportToDate & ") "
                sessionDateCondition = sessionDateCondition & " SessionDate <= " & exportToDate & " "
            End If
            If staffCon <> "" Then
                staffCon = "Where " & staffCon & " "
                fingerPrintDateCondition = " AND " & fingerPrintDateCondition & " "
                sessionDateCondition = " AND " & sessionDateCondition & " "
            Else
                staffCon = "Where Deleted = 0 "
            End If

        End If
        If exportToBranch Then
            ' A missing ProductLevel row makes Rows(0) throw, and that failure, like any other
            ' here, falls back to an empty list, meaning no role filter.
            Try
                sqlStr = "Select SynchronizeStaffRole From ProductLevel Where ProductLevelID = " & toShopID
                dt = dbUtil.List(sqlStr, objCnn)
                If IsDBNull(dt.Rows(0)("SynchronizeStaffRole")) = False Then
                    ' The stored text is inserted into SQL IN (...) lists as it stands, so it must
                    ' already be a comma-separated list of role IDs.
                    syncStaffRoleIDList = dt.Rows(0)("SynchronizeStaffRole")
                Else
                    syncStaffRoleIDList = ""
                End If
            Catch ex As Exception
                syncStaffRoleIDList = ""
            End Try
        Else
            syncStaffRoleIDList = ""
        End If

        ' Access, permission and role-user tables are sent only to branches. StaffAccess is
        ' narrowed to the target branch and, when set, to the synchronized roles.
        If exportToBranch Then
            sqlStr = "Select * From StaffAccess Where ProductLevelID = " & toShopID
            If syncStaffRoleIDList <> "" Then
                sqlStr = sqlStr & " AND StaffRoleID IN (" & syncStaffRoleIDList & ") "
            End If
            dt = dbUtil.List(sqlStr, objCnn)
            dt.TableName = "StaffAccess"
            dsStaff.Tables.Add(dt)

            sqlStr = "Select * From PermissionFavorites "
            dt = dbUtil.List(sqlStr, objCnn)
            dt.TableName = "PermissionFavorites"
            dsStaff.Tables.Add(dt)

            sqlStr = "Select * From StaffPermission "
            dt = dbUtil.List(sqlStr, objCnn)
            dt.TableName = "StaffPermission"
            dsStaff.Tables.Add(dt)

            sqlStr = "Select * From StaffRoleAccessUser sra, StaffRole sr Where sr.StaffRoleID = sra.StaffRoleID AND sr.Deleted = 0 "
            If syncStaffRoleIDList <> "" Then
                sqlStr = sqlStr & " AND sr.StaffRoleID IN (" & syncStaffRoleIDList & ") "
            End If
            dt = dbUtil.List(sqlStr, objCnn)
            dt.TableName = "StaffRoleAccessUser"
            dsStaff.Tables.Add(dt)
        End If



        ' StaffRole is exported in both directions. Toward a branch it is limited to the
        ' synchronized roles. Otherwise it is limited to roles added by the source branch.
        sqlStr = "Select * From StaffRole "
        If syncStaffRoleIDList <> "" Then
            sqlStr = sqlStr & "Where StaffRoleID IN (" & syncStaffRoleIDList & ") "
        End If
        If exportToBranch = False Then
            If syncStaffRoleIDList <> "" Then
                sqlStr = sqlStr & " AND AddingFromBranch = " & fromShopID
            Else
                sqlStr = sqlStr & " Where AddingFromBranch = " & fromShopID
            End If
        End If
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "StaffRole"
        dsStaff.Tables.Add(dt)

        ' Besides every Staffs column, each row carries DecodePasswordPocket, computed by MySQL
        ' Decode with the shared GlobalVariable key and cast to char(100).
        sqlStr = "Select *, CAST(Decode(StaffPasswordPocket, '" & GlobalVariable.strMySQLEncodePassword & "') AS char(100)) as DecodePasswordPocket From Staffs s " & staffCon
        If syncStaffRoleIDList <> "" Then
            sqlStr = sqlStr & " AND s.StaffRoleID IN (" & syncStaffRoleIDList & ")"
        End If
        If exportToBranch Then
            ' A branch receives staff whose AddingFromBranch is 0, 1 or the branch itself. In the
            ' other direction, the source branch contributes the same two shared values plus its
            ' own ID.
            sqlStr = sqlStr & " AND s.AddingFromBranch IN (0,1," & toShopID & ") "
        Else
            sqlStr = sqlStr & " AND s.AddingFromBranch IN (0,1," & fromShopID & ") "
        End If
        sqlStr = sqlStr & " Order by StaffID"
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "Staffs"
        dsStaff.Tables.Add(dt)
        Dim strStaffID As String = ""
        ' Gathers the exported StaffIDs so later tables follow exactly the staff rows in this set.
        ' For example, IDs 4 and 9 build "4, 9, ", which becomes "(4, 9)".
        For i = 0 To dt.Rows.Count - 1
            strStaffID = strStaffID & dt.Rows(i).Item("StaffID") & ", "
        Next
        If strStaffID = "" Then
            ' With no staff exported, "(-1)" keeps the IN clause valid and matches nothing unless
            ' a StaffID of -1 exists.
            strStaffID = "(-1)"
        Else
            strStaffID = "(" & Mid(strStaffID, 1, Len(strStaffID) - 2) & ")"
        End If

        ' MemberOrStaff = 0 selects only staff-owned user-defined values, which are stored under
        ' the name StaffUserDefineValue.
        sqlStr = "Select * From UserDefineValue Where MemberStaffID IN " & strStaffID & " AND MemberOrStaff = 0 Order by MemberOrStaff, MemberStaffID, UDDID, OptionID, HistoryGroupID, NumRecord "
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "StaffUserDefineValue"
        dsStaff.Tables.Add(dt)
        sqlStr = "Select * From StaffShopData Where StaffID IN " & strStaffID & " Order by StaffID "
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "StaffShopData"
        dsStaff.Tables.Add(dt)

        If exportToBranch Then
            sqlStr = "Select * From StaffRoleAccessInventory Where ProductLevelID = " & toShopID
            If syncStaffRoleIDList <> "" Then
                sqlStr = sqlStr & " AND StaffRoleID IN (" & syncStaffRoleIDList & ") "
            End If
            dt = dbUtil.List(sqlStr, objCnn)
            dt.TableName = "StaffRoleAccessInventory"
            dsStaff.Tables.Add(dt)

            sqlStr = "Select * From StaffRoleViewInventory Where ProductLevelID = " & toShopID
            If syncStaffRoleIDList <> "" Then
                sqlStr = sqlStr & " AND StaffRoleID IN (" & syncStaffRoleIDList & ") "
            End If
            dt = dbUtil.List(sqlStr, objCnn)
            dt.TableName = "StaffRoleViewInventory"
            dsStaff.Tables.Add(dt)

            ' Member search settings are matched through Staffs, so only the role filter applies,
            ' with no date or staff-list restriction.
            sqlStr = "Select ms.* From MemberSearchColumn ms, Staffs s Where ms.StaffID = s.StaffID "
            If syncStaffRoleIDList <> "" Then
                sqlStr = sqlStr & " AND s.StaffRoleID IN (" & syncStaffRoleIDList & ") "
            End If
            dt = dbUtil.List(sqlStr, objCnn)
            dt.TableName = "MemberSearchColumn"
            dsStaff.Tables.Add(dt)
        End If


        ' fingerPrintDateCondition already begins with " AND ", so it is appended straight after
        ' the join condition.
        sqlStr = "Select fps.* From FingerPrintDetailStaff fps, Staffs s Where fps.StaffID = s.StaffID " & fingerPrintDateCondition
        If syncStaffRoleIDList <> "" Then
            sqlStr = sqlStr & " AND s.StaffRoleID IN (" & syncStaffRoleIDList & ") "
        End If
        sqlStr = sqlStr & "Order by fps.StaffID, fps.FingerID "
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "FingerPrintDetailStaff"
        dsStaff.Tables.Add(dt)

        ' Working sessions go only toward the non-branch side, filtered by session date and role.
        If exportToBranch = False Then
            sqlStr = "Select sw.* From StaffWorkingSession sw, Staffs s Where sw.StaffID = s.StaffID " & sessionDateCondition
            If syncStaffRoleIDList <> "" Then
                sqlStr = sqlStr & " AND s.StaffRoleID IN (" & syncStaffRoleIDList & ") "
            End If
            sqlStr = sqlStr & "Order by sw.ProductLevelID, sw.WorkingID "
            dt = dbUtil.List(sqlStr, objCnn)
            dt.TableName = "StaffWorkingSession"
            dsStaff.Tables.Add(dt)
        End If


        Return dsStaff
    End Function

    Public Shared Function ExportProductPackageSet(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsPackage As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, _
        ByVal exportFromDate As String, ByVal exportToDate As String, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As New DataTable
        Dim lastTransferDate As Date
        Dim sqlStr, exportDateCon As String
        ' As in the other export methods, an empty pair of dates means everything updated since
        ' the last recorded transfer.
        If exportFromDate = "" And exportToDate = "" Then
            lastTransferDate = ExportDataMySQL.GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, 8, manageDataType)
            exportDateCon = " UpdateDate >= " & pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDate) & " "
        Else
            exportDateCon = ""
            If exportFromDate <> "" Then
                exportDateCon = " UpdateDate >= " & exportFromDate & " "
            End If
            If exportToDate <> "" Then
                If exportDateCon <> "" Then
                    exportDateCon = exportDateCon & " AND "
                End If
                exportDateCon = exportDateCon & " UpdateDate <= " & exportToDate & " "
            End If
        End If
        ' The shared condition has no table alias, so UpdateDate refers to whichever joined table
        ' exposes it in the history queries below.
        sqlStr = "Select * From PackageDetail Where " & exportDateCon
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "PackageDetail"
        dsPackage.Tables.Add(dt)

        ' History rows follow their PackageDetail through PackageID and ProductLevelID, so a
        ' history row goes out only when its package qualifies by date.
        sqlStr = "Select ph.* From PackageHistory ph, PackageDetail pd Where ph.PackageID = pd.PackageID AND ph.ProductLevelID = pd.ProductLevelID AND " & exportDateCon & "Order by ProductLevelID, PackageID "
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "PackageHistory"
        dsPackage.Tables.Add(dt)

        sqlStr = "Select ph.* From PackageFreeProductHistory ph, PackageDetail pd Where ph.PackageID = pd.PackageID AND ph.ProductLevelID = pd.ProductLevelID AND " & exportDateCon & "Order by ProductLevelID, PackageID "
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "PackageFreeProductHistory"
        dsPackage.Tables.Add(dt)

        Return dsPackage
    End Function
    Public Shared Function InsertTableNameIntoTableNameForManageData(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim sqlStr As String
        ' The cache table is emptied first, so a failure partway through leaves it holding only
        ' the batches already written.
        sqlStr = "Delete From TableNameForManageData "
        dbUtil.sqlExecute(sqlStr, objCnn)
        Dim i As Integer
        ' Every cached row is stamped with today's date. ListAllTableName compares that stamp with
        ' today to decide whether to rebuild.
        Dim updateDate As String = FormatDateForMySQL(Now.Date)
        sqlStr = "Show Table Status Where Engine = 'InnoDB' "
        Dim dt As DataTable = dbUtil.List(sqlStr, objCnn)
        Dim sqlInsert As New System.Text.StringBuilder
        Dim executeInsertTable As Boolean
        ' The loop runs one step past the last row so the final partial batch is flushed. For
        ' example, 1,200 tables flush at i = 500 (rows 0–499), i = 1000 (rows 500–999) and i =
        ' 1200 (rows 1000–1199), then exit.
        For i = 0 To dt.Rows.Count
            If i = 0 Then
                executeInsertTable = False
            ElseIf i = dt.Rows.Count Then
                executeInsertTable = True
            ElseIf i Mod 500 = 0 Then
                executeInsertTable = True
            Else
                executeInsertTable = False
            End If

            If executeInsertTable = True Then
                sqlStr = sqlInsert.ToString
                If sqlStr <> "" Then
                    ' Mid drops the trailing ", " left by the last appended value tuple.
                    sqlStr = "Insert INTO TableNameForManageData(TableName, UpdateDate) VALUES " & Mid(sqlStr, 1, Len(sqlStr) - 2)
                    dbUtil.sqlExecute(sqlStr, objCnn)
                End If
                sqlInsert = New System.Text.StringBuilder
            End If
            ' At i = Count there is no row to read, so the loop stops before Rows(i) would go out
            ' of range.
            If i = dt.Rows.Count Then
                Exit For
            End If
            ' Table names pass through ReplaceSuitableStringForSQL before being quoted, and the
            ' date is inserted as an already formatted literal.
            sqlInsert.Append("('" & ReplaceSuitableStringForSQL(dt.Rows(i).Item("Name")) & "', " & updateDate & "), ")
        Next
    End Function

    Public Shared Function ListAllTableName(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim dt As DataTable
        Dim exeInsertAllTable As Boolean
        Dim sqlStr As String
        ' TableName is aliased to Name so the result has the same column that IsTableExist filters
        ' on, just as Show Table Status does.
        sqlStr = "Select TableName as Name, UpdateDate From TableNameForManageData"
        Try
            dt = dbUtil.List(sqlStr, objCnn)
            If dt.Rows.Count = 0 Then
                exeInsertAllTable = True
            Else
                If IsDBNull(dt.Rows(0).Item("UpdateDate")) Then
                    exeInsertAllTable = True
                Else
                    ' Only the first row's stamp is checked. All rows share one stamp because they
                    ' are written together by InsertTableNameIntoTableNameForManageData.
                    If CDate(dt.Rows(0).Item("UpdateDate")) < Now.Date Then
                        exeInsertAllTable = True
                    Else
                        exeInsertAllTable = False
                    End If
                End If
            End If

            If exeInsertAllTable Then
                ' Rebuilds the cache from the server's InnoDB tables and then rereads it.
                ExportDataMySQL.InsertTableNameIntoTableNameForManageData(dbUtil, objCnn)
                sqlStr = "Select TableName as Name From TableNameForManageData"
                dt = dbUtil.List(sqlStr, objCnn)
            End If
        Catch ex As Exception
            ' Any failure, for example a missing cache table, is swallowed, and the direct server
            ' listing below is used instead.
            dt = New DataTable
        End Try
        If dt.Rows.Count = 0 Then
            ' This fallback lists InnoDB tables straight from the server. On a second failure an
            ' empty table is returned, which IsTableExist treats as "no tables".
            sqlStr = "Show Table Status Where Engine = 'InnoDB' "
            Try
                dt = dbUtil.List(sqlStr, objCnn)
            Catch ex As Exception
                dt = New DataTable
            End Try
        End If
        Return dt
    End Function
    Public Shared Function IsTableExist(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableName As String) As Boolean
        Dim dt As DataTable
        ' Unlike the cached list, this status query is not limited to InnoDB tables.
        Dim sqlStr As String = "Show Table Status "
        Try
            dt = dbUtil.List(sqlStr, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try

        Return IsTableExist(dt, tableName)
    End Function
    Public Shared Function IsTableExist(ByVal dtAllTable As DataTable, ByVal tableName As String) As Boolean
        ' An empty table list, including one left by failed queries, makes every table count as
        ' absent.
        If dtAllTable.Rows.Count = 0 Then
            Return False
        End If

        Dim rowCheck() As DataRow

        ' The name is matched with a DataTable filter expression on the Name column, so the input
        ' table must have that column.
        rowCheck = dtAllTable.Select("Name = '" & tableName & "'")
        If rowCheck.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function ExportPickTransactionDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsSale As DataSet, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As New DataTable
        Dim lastTransferDate As Date
        Dim exportDateCon, sqlStr As String

        If exportFromDate = "" And exportToDate = "" Then
            lastTransferDate = ExportDataMySQL.GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.OrderTransaction, manageDataType)
            ' The cut-off is the last order transaction transfer for this shop pair, compared in
            ' date-only form against CreateBatchDateTime.
            exportDateCon = " CreateBatchDateTime >= " & pRoMiSeUtil.FormatDateForMySQL(lastTransferDate)
        Else
            exportDateCon = ""
            If exportFromDate <> "" Then
                exportDateCon = " (CreateBatchDateTime >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If exportDateCon <> "" Then
                    exportDateCon = "(" & exportDateCon & " AND (CreateBatchDateTime <= " & exportToDate & ")) "
                Else
                    exportDateCon = " (CreateBatchDateTime <= " & exportToDate & ") "
                End If
            End If
            If exportDateCon <> "" Then
                ' Batches with no CreateBatchDateTime are added back into the explicit-range
                ' filter.
                exportDateCon = " (" & exportDateCon & " Or (CreateBatchDateTime Is NULL)) "
            Else
                exportDateCon = " (CreateBatchDateTime Is NULL)) "
            End If
        End If


        sqlStr = "Select * From PickTransactionHistory where " & exportDateCon & " AND ProductLevelID = " & fromShopID
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "PickTransactionHistory"
        dsSale.Tables.Add(dt)
        ' Details are matched to their headers on BatchID and ProductLevelID under the same date
        ' and shop filter, so each exported detail row belongs to an exported header.
        sqlStr = "Select pd.* From PickTransactionHistory ph, PickTransactionDetail pd where " & exportDateCon & " AND ph.BatchID = pd.BatchID AND ph.ProductLevelID = pd.ProductLevelID AND  ph.ProductLevelID = " & fromShopID
        dt = dbUtil.List(sqlStr, objCnn)
        dt.TableName = "PickTransactionDetail"
        dsSale.Tables.Add(dt)
        Return dsSale
    End Function

End Class
