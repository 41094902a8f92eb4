Imports POSMySQL
Imports POSMySQL.POSControl
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.pRoMiSeProgramPropty

Partial Public Class ExportDataMySQL

#Region "Export Data"
    ''' <summary>
    ''' Fills dsMember with member-related tables and returns that same DataSet. Rows are picked in
    ''' one of three ways. Sync mode (isForSyncData True) takes the members named in the sync log
    ''' for syncDataKey. Auto mode (both dates empty) takes rows updated since the last recorded
    ''' transfer date. Manual mode uses the given date bounds. Member IDs are first staged in the
    ''' ExportMemberID table, so the Members and UserDefineValue reads share one ID set. Every table
    ''' is added under a fixed name, so dsMember must not already hold tables with these names, or
    ''' Tables.Add will throw.
    ''' </summary>
    Public Shared Function ExportMemberSet(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsMember As DataSet, _
                                           ByVal dtAllTable As DataTable, ByVal fromShopID As Integer, ByVal toShopID As Integer, _
                                           ByVal exportFromDate As String, ByVal exportToDate As String, ByVal exportToBranch As Boolean, _
                                           ByVal manageDataType As ManageDataTypeMode, ByVal syncDataKey As String, ByVal isForSyncData As Boolean) As DataSet
        ' dt is reused for every query, and each new result is named and added to dsMember before
        ' dt is assigned again.
        Dim dt As New DataTable
        Dim strMemberGroupID As String
        Dim lastTransferDataDate As DateTime
        Dim strSQL As String
        ' Only the non-sync date branches assign this clause. It is appended straight after the
        ' fingerprint join condition, so whenever it is set it must begin with AND.
        Dim strWHRangeFingerPrintDetailMember As String = ""
        Dim strWHRangeHistory As String
        Dim strWHRangeMember As String
        ' Date clauses are built only outside sync mode, because sync mode chooses rows through
        ' SyncDataLogFront instead of by date.
        If isForSyncData = False Then
            If exportFromDate = "" And exportToDate = "" Then
                'auto mode
                'get latest transfer the Members        at a client shop         from pRoMiSe Configuration
                lastTransferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, _
                                                                  ManageDataEnum.MemberInfo, manageDataType, ConfigLastTransferDataDateType.RangeFrom)
                ' Auto mode also takes members whose UpdateDate is NULL, so rows that were never
                ' stamped still go out. For example, with a last transfer date T the clause
                ' becomes "Where ((m.UpdateDate >= T) OR (m.UpdateDate Is NULL))". The history
                ' clause has no NULL branch.
                strWHRangeMember = "Where ((m.UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDataDate) & ") OR (m.UpdateDate Is NULL)) "
                strWHRangeFingerPrintDetailMember = " AND ((fpm.UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDataDate) & ") OR (fpm.UpdateDate Is NULL)) "
                strWHRangeHistory = "Where HistoryDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDataDate) & " "
            Else
                ' Manual mode. exportFromDate and exportToDate are placed in the SQL text
                ' unchanged, so they must already be valid MySQL date expressions, in the same
                ' form that FormatDateTimeForMySQL output takes in auto mode.
                strWHRangeMember = ""
                strWHRangeHistory = ""

                ' With only a lower bound X, the member clause becomes " (m.UpdateDate >= X) ",
                ' and the wrapping step below turns it into "Where (( (m.UpdateDate >= X) ) AND
                ' (m.UpdateDate Is NOT NULL)) ".
                If exportFromDate <> "" Then
                    strWHRangeMember = " (m.UpdateDate >= " & exportFromDate & ") "
                    strWHRangeFingerPrintDetailMember = " (fpm.UpdateDate >= " & exportFromDate & ") "
                    strWHRangeHistory = " (HistoryDateTime >= " & exportFromDate & ") "
                End If
                If exportToDate <> "" Then
                    ' The AND joiner is added only when a lower bound already sits in the clause,
                    ' so an upper bound on its own gets no leading AND.
                    If strWHRangeMember <> "" Then
                        strWHRangeMember = strWHRangeMember & " AND "
                        strWHRangeFingerPrintDetailMember = strWHRangeFingerPrintDetailMember & " AND "
                        strWHRangeHistory = strWHRangeHistory & " AND "
                    End If
                    strWHRangeMember = strWHRangeMember & " (m.UpdateDate <= " & exportToDate & ") "
                    strWHRangeFingerPrintDetailMember = strWHRangeFingerPrintDetailMember & " (fpm.UpdateDate <= " & exportToDate & ") "
                    strWHRangeHistory = strWHRangeHistory & " (HistoryDateTime <= " & exportToDate & ") "
                End If
                If strWHRangeMember <> "" Then
                    ' Unlike auto mode, manual mode leaves out members whose UpdateDate is NULL.
                    ' The fingerprint clause is prefixed with AND because it follows the join
                    ' condition, while the member and history clauses start their own Where.
                    strWHRangeMember = "Where ((" & strWHRangeMember & ") AND (m.UpdateDate Is NOT NULL)) "
                    strWHRangeFingerPrintDetailMember = " AND ((" & strWHRangeFingerPrintDetailMember & ") AND (fpm.UpdateDate Is NOT NULL)) "
                    strWHRangeHistory = "Where (" & strWHRangeHistory & ") "
                Else
                    strWHRangeMember = "Where Deleted = 0 "
                End If
            End If
        Else
            ' Sync mode applies no date filter at all.
            strWHRangeMember = ""
            strWHRangeHistory = ""
        End If

        If isForSyncData = False Then
            ' Only branch exports limit members by group. Any other direction leaves
            ' strMemberGroupID empty and so exports every member in range.
            If exportToBranch = True Then
                Try
                    ' The SynchronizeMemberGroup value for toShopID is later placed inside IN
                    ' (...) as it stands, so it has to be a comma-separated list of group IDs. For
                    ' example, "3,5" yields "MemberGroupID IN (3,5)".
                    strSQL = "Select SynchronizeMemberGroup From ProductLevel Where ProductLevelID = " & toShopID
                    dt = dbUtil.List(strSQL, objCnn)
                    If Not IsDBNull(dt.Rows(0).Item("SynchronizeMemberGroup")) Then
                        strMemberGroupID = dt.Rows(0).Item("SynchronizeMemberGroup")
                    Else
                        strMemberGroupID = ""
                    End If
                Catch ex As Exception
                    strMemberGroupID = ""
                End Try
            Else
                strMemberGroupID = ""
            End If

            If exportToBranch = True Then
                ' The target shop's MemberGroupAccess rows are sent only in branch mode.
                strSQL = "Select * From MemberGroupAccess Where ProductLevelID = " & toShopID
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "MemberGroupAccess"
                dsMember.Tables.Add(dt)
            End If
        Else
            strMemberGroupID = ""
        End If

        If isForSyncData = False Then
            strSQL = "Select * From MemberGroup "
            If strMemberGroupID <> "" Then
                strSQL = strSQL & "Where MemberGroupID IN (" & strMemberGroupID & ") "
            End If
            ' For non-branch exports, MemberGroup is limited to groups inserted at fromShopID. The
            ' code chooses AND or Where depending on whether a group filter has already opened a
            ' Where clause.
            If exportToBranch = False Then
                If strMemberGroupID <> "" Then
                    strSQL = strSQL & " AND InsertAtProductLevelID = " & fromShopID
                Else
                    strSQL = strSQL & " Where InsertAtProductLevelID = " & fromShopID
                End If
            End If
            strSQL = strSQL & " Order by MemberGroupID "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "MemberGroup"
            dsMember.Tables.Add(dt)
        End If

        ' A MySQL temporary table lives for the whole connection session. Dropping it first clears
        ' any ExportMemberID left on objCnn by an earlier call, so stale IDs never mix into this
        ' run.
        strSQL = "Drop Table If Exists ExportMemberID; "
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Create Temporary Table If Not Exists ExportMemberID (MemberID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        If isForSyncData = False Then
            ' The group filter is appended with AND, which relies on strWHRangeMember already
            ' holding a Where clause. Both non-sync date paths always supply one, because manual
            ' mode is entered only when at least one bound is set.
            strSQL = "Insert INTO ExportMemberID(MemberID) " & _
                    " Select m.MemberID From Members m " & strWHRangeMember
            If strMemberGroupID <> "" Then
                strSQL = strSQL & " AND m.MemberGroupID IN (" & strMemberGroupID & ") "
            End If
        Else
            ' In sync mode, members are those whose MemberID appears as KeyID1 in log rows tied to
            ' this export key with an insert or update sync type. Distinct is needed because one
            ' member can be logged many times. A Nothing key is turned into an empty string before
            ' escaping.
            strSQL = "Insert INTO ExportMemberID(MemberID) " & _
                    " Select Distinct m.MemberID From Members m, SyncDataForExport se, SyncDataLogFront sf " & _
                    "Where m.MemberID = sf.KeyID1 AND se.SyncID = sf.SyncID AND se.ProductLevelID = sf.ProductLevelID AND  " & _
                    "se.ExportID = '" & MySqlHelper.EscapeString(If(syncDataKey, "")) & "' AND se.SyncType IN (" & SyncFrontDataType.InsertData & ", " & SyncFrontDataType.UpdateData & ") "

        End If
        dbUtil.sqlExecute(strSQL, objCnn)

        ' The member rows are read through the staged IDs, so this table matches exactly what was
        ' inserted into ExportMemberID above.
        strSQL = " Select m.* From Members m, ExportMemberID em" & _
                 " Where m.MemberID = em.MemberID " & _
                 " Order by m.MemberID "
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "Members"
        dsMember.Tables.Add(dt)

        'Get all MemberUserDefineValue
        strSQL = "Select * From UserDefineValue ud, ExportMemberID em Where ud.MemberStaffID = em.MemberID AND ud.MemberOrStaff = 1 " & _
                 "Order by ud.MemberOrStaff, ud.MemberStaffID, ud.UDDID, ud.OptionID, ud.HistoryGroupID, ud.NumRecord "
        ' Only UserDefineValue rows with MemberOrStaff = 1 that belong to staged members are read.
        ' The full-key ordering keeps each member's values together.
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "MemberUserDefineValue"
        dsMember.Tables.Add(dt)

        ' Everything below runs only outside sync mode. A sync export therefore adds just two
        ' tables, Members and MemberUserDefineValue.
        If isForSyncData = False Then
            ' Fingerprint rows are chosen by their own UpdateDate and the member's group, not
            ' through ExportMemberID. So a changed fingerprint is exported even when its member
            ' row was not staged.
            strSQL = " Select fpm.* From FingerPrintDetailMember fpm, Members m " & _
                     "Where fpm.MemberID = m.MemberID " & strWHRangeFingerPrintDetailMember
            If strMemberGroupID <> "" Then
                strSQL = strSQL & " AND m.MemberGroupID IN (" & strMemberGroupID & ") "
            End If
            strSQL = strSQL & " Order by fpm.MemberID, fpm.FingerID "
            dt = dbUtil.List(strSQL, objCnn)
            dt.TableName = "FingerPrintDetailMember"
            dsMember.Tables.Add(dt)

            'sync RewardPointHistory for member-shopping-reward-point program
            'If we sychronize RewardPointHistory to the all shop so we must expor fromShopID and toShopID
            'then we can get the existing points (land points) of member correctly

            strSQL = " Select * From RewardPointHistory " & strWHRangeHistory
            If exportToBranch = True Then
                strSQL = strSQL & " AND ShopID = " & toShopID
            Else
                strSQL = strSQL & " AND ShopID = " & fromShopID
            End If
            strSQL = strSQL & " Order by HistoryComputerID, HistoryID "
            ' Branch exports add RewardPointSummary, filtered by the member date clause; the alias
            ' m lets that clause's m.UpdateDate resolve. Other directions add iNetLoga_MemberLink
            ' instead, and only when that table exists.
            If exportToBranch = True Then
                strSQL = " Select m.* From RewardPointSummary m " & strWHRangeMember & " Order by MemberID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "RewardPointSummary"
                dsMember.Tables.Add(dt)
            Else
                ' IsTableExist checks the caller-supplied dtAllTable list, so optional tables are
                ' queried only when they are listed there.
                If IsTableExist(dtAllTable, "iNetLoga_MemberLink") = True Then
                    strSQL = " Select m.* From iNetLoga_MemberLink m " & strWHRangeMember & " Order by MemberID "
                    dt = dbUtil.List(strSQL, objCnn)
                    dt.TableName = "iNetLoga_MemberLink"
                    dsMember.Tables.Add(dt)
                End If
            End If

            ' History-of-code-change rows use the history date clause, which supplies the Where
            ' that the following AND needs. They are limited to toShopID for branch exports and to
            ' fromShopID otherwise.
            If IsTableExist(dtAllTable, "HistoryOfChangeMemberCode") = True Then
                strSQL = " Select m.* From HistoryOfChangeMemberCode m " & strWHRangeHistory
                If exportToBranch = True Then
                    strSQL = strSQL & " AND ProductLevelID = " & toShopID
                Else
                    strSQL = strSQL & " AND ProductLevelID = " & fromShopID
                End If
                strSQL = strSQL & " Order by ProductLevelID, HistoryID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "HistoryOfChangeMemberCode"
                dsMember.Tables.Add(dt)
            End If

            ' The staging table is dropped only after non-sync runs. After a sync run it stays
            ' until the drop at the start of the next call or the end of the session.
            strSQL = "Drop Table If Exists ExportMemberID; "
            dbUtil.sqlExecute(strSQL, objCnn)
        End If

        ' The same DataSet instance that was passed in is returned, now holding the added tables.
        Return dsMember
    End Function

    ''' <summary>
    ''' Fills dsReward with reward point data. When exportDataType is BranchRewardPoint, it builds
    ''' CRM-named tables from rows whose AlreadyExportToHQ is 0, in capped batches. For every other
    ''' type it builds RewardPointHistory from the flag, a date range or the sync log, depending on
    ''' manageDataType and isForSyncData.
    ''' </summary>
    Public Shared Function ExportRewardPointHistory(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal _
                                                    exportFromDate As String, ByVal exportToDate As String, ByVal fromShopID As Integer, ByVal toShopID As Integer, _
                                                    ByVal dsReward As DataSet, ByVal exportDataType As Integer, ByVal manageDataType As ManageDataTypeMode, ByVal dtAllTable As DataTable, _
                                                    ByVal syncDataKey As String, ByVal isForSyncData As Boolean) As DataSet
        Dim lastTransferDataDate As DateTime
        Dim strSQL As String
        Dim strWHRange As String
        Dim dt As DataTable
        Dim brandID As Integer
        Dim brandName As String

        Select Case exportDataType
            Case ExportDataTypeForHq.BranchRewardPoint
                ' Whatever brandID and brandName hold after this call is placed in the select list
                ' as constant columns, so every exported history row carries the same brand
                ' values.
                RetrieveBrandIDAndNameInProperty(dbUtil, objCnn, brandID, brandName)

                ' This one condition is shared by the history, Members and offline-member queries
                ' below, so each of those tables must have an AlreadyExportToHQ column.
                strWHRange = " AlreadyExportToHQ = 0 "
                strSQL = "Select rh.*, pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " & _
                         brandID & " as BrandID, " & brandName & " as BrandName From RewardPointHistory rh, ProductLevel pl " & _
                         "Where rh.ShopID = pl.ProductLevelID AND " & strWHRange
                ' The shop filter uses fromShopID unless fromShopID is 1, in which case it uses
                ' toShopID. For example, fromShopID 7 gives ShopID = 7, while fromShopID 1 with
                ' toShopID 4 gives ShopID = 4.
                If fromShopID <> 1 Then
                    strSQL = strSQL & " AND ShopID = " & fromShopID & " "
                Else
                    strSQL = strSQL & " AND ShopID = " & toShopID & " "
                End If
                ' Rows are sorted oldest first and capped at 500, so each call sends at most the
                ' 500 oldest matching history rows.
                strSQL = strSQL & "Order by HistoryDateTime, HistoryComputerID, HistoryID  Limit 0,500 "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "CRMRewardPointHistory"
                dsReward.Tables.Add(dt)

                ' Members are not filtered by shop. They are sent newest UpdateDate first, with
                ' MemberID breaking ties, and capped at 300.
                strSQL = "Select * From Members Where " & strWHRange & " Order by UpdateDate DESC, MemberID Limit 0, 300 "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "Members"
                dsReward.Tables.Add(dt)

                ' Offline-member transactions are included only when dtAllTable lists that table,
                ' newest first and capped at 500.
                If IsTableExist(dtAllTable, "RewardPointTransactionOfflineMember") = True Then
                    strSQL = "Select * From RewardPointTransactionOfflineMember Where " & strWHRange & _
                             " Order by HistoryDateTime DESC Limit 0, 500 "
                    dt = dbUtil.List(strSQL, objCnn)
                    dt.TableName = "RewardPointTransactionOfflineMember"
                    dsReward.Tables.Add(dt)
                End If

            Case Else
                If isForSyncData = False Then
                    Select Case manageDataType
                        ' AutoExportToHQ selects by the AlreadyExportToHQ flag and ignores both
                        ' the date arguments and the last transfer date.
                        Case ManageDataTypeMode.AutoExportToHQ
                            strWHRange = " AlreadyExportToHQ = 0 "

                        Case Else
                            ' In auto date mode, the last transfer date is looked up for
                            ' RewardPointInfo. Unlike the member export, no range-type argument is
                            ' passed here.
                            If exportFromDate = "" And exportToDate = "" Then
                                'get latest transfer the Members        at a client shop         from pRoMiSe Configuration
                                lastTransferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, _
                                                                                  ManageDataEnum.RewardPointInfo, manageDataType)
                                ' For example, with a last transfer date T the clause is "
                                ' HistoryDateTime >= T ", so history rows stamped exactly at T are
                                ' sent again.
                                strWHRange = " HistoryDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDataDate) & " "
                            Else
                                ' With both bounds A and B, the clause becomes " (HistoryDateTime
                                ' >= A)  AND  (HistoryDateTime <= B) "; with only B it is just the
                                ' upper-bound part.
                                strWHRange = ""
                                If exportFromDate <> "" Then
                                    strWHRange = " (HistoryDateTime >= " & exportFromDate & ") "
                                End If
                                If exportToDate <> "" Then
                                    If strWHRange <> "" Then
                                        strWHRange = strWHRange & " AND "
                                    End If
                                    strWHRange = strWHRange & " (HistoryDateTime <= " & exportToDate & ") "
                                End If
                                If strWHRange = "" Then
                                    strWHRange = " (HistoryDateTime Is NOT NULL)) "
                                End If
                            End If
                    End Select
                Else
                    ' Sync mode needs no range, because the rows are taken from the sync log.
                    strWHRange = ""
                End If

                If isForSyncData = False Then
                    ' "Where " is written here unconditionally, so strWHRange must be non-empty on
                    ' this path. Every non-sync branch above sets it.
                    strSQL = "Select * From RewardPointHistory Where " & strWHRange
                    If fromShopID <> 1 Then
                        strSQL = strSQL & " AND ShopID = " & fromShopID & " "
                    Else
                        strSQL = strSQL & " AND ShopID = " & toShopID & " "
                    End If
                    strSQL = strSQL & "Order by HistoryDateTime, HistoryComputerID, HistoryID "
                    ' Only AutoExportToHQ caps this query at 500 rows. Date-range exports return
                    ' every match.
                    If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
                        strSQL = strSQL & " Limit 0,500 "
                    End If
                Else
                    ' Sync rows are matched on the composite key: HistoryID against KeyText and
                    ' HistoryComputerID against KeyID1. Only InsertWhenModifyData log entries for
                    ' this export key count, and Distinct drops rows logged more than once.
                    strSQL = "Select Distinct rw.* From RewardPointHistory rw, SyncDataForExport se, SyncDataLogFront sf " & _
                             "Where se.SyncID = sf.SyncID AND se.ProductLevelID = sf.ProductLevelID AND se.ExportID = '" & MySqlHelper.EscapeString(If(syncDataKey, "")) & "' AND  " & _
                             "se.SyncType = " & SyncFrontDataType.InsertWhenModifyData & " AND rw.HistoryID = sf.KeyText AND rw.HistoryComputerID = sf.KeyID1 " & _
                             "Order by HistoryDateTime, HistoryComputerID, HistoryID "
                End If

                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "RewardPointHistory"
                dsReward.Tables.Add(dt)

                If isForSyncData = False Then
                    ' In AutoExportToHQ mode, strWHRange is the flag condition, so Members and
                    ' offline-member rows are chosen by their own AlreadyExportToHQ flag with the
                    ' same 300 and 500 caps as the branch path.
                    If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
                        strSQL = "Select * From Members Where " & strWHRange & "Order by UpdateDate DESC, MemberID Limit 0, 300 "
                        dt = dbUtil.List(strSQL, objCnn)
                        dt.TableName = "Members"
                        dsReward.Tables.Add(dt)

                        If IsTableExist(dtAllTable, "RewardPointTransactionOfflineMember") = True Then
                            strSQL = "Select * From RewardPointTransactionOfflineMember Where " & strWHRange & _
                                     " Order by HistoryDateTime DESC Limit 0, 500 "
                            dt = dbUtil.List(strSQL, objCnn)
                            dt.TableName = "RewardPointTransactionOfflineMember"
                            dsReward.Tables.Add(dt)
                        End If
                    End If
                End If

        End Select

        ' Returns the DataSet that was passed in, with the tables added for the chosen path.
        Return dsReward
    End Function

    ''' <summary>
    ''' Fills dsPrepaid with prepaid card data. The BranchPrepaid type builds CRM-named card and
    ''' history tables from rows whose AlreadyExportToHQ is 0, capped at 250. Other types build
    ''' PrepaidCardInfo and PrepaidCardHistory from the flag, a date range or the sync log, and
    ''' outside sync mode they add top-up and refund detail when available.
    ''' </summary>
    Public Shared Function ExportPrepaidCardInfoAndHistory(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal exportFromDate As String, ByVal _
                                            exportToDate As String, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal dsPrepaid As DataSet, _
                                            ByVal dtAllTable As DataTable, ByVal exportDataType As Integer, ByVal manageDataType As ManageDataTypeMode, _
                                            ByVal syncDataKey As String, ByVal isForSyncData As Boolean) As DataSet
        Dim dt As DataTable
        Dim lastTransferDataDate As DateTime
        Dim strSQL As String
        Dim strWHRangeTopupRefund As String
        Dim strWHRangeUpdate As String
        Dim strWHRangeHistory As String
        Dim brandID As Integer
        Dim brandName As String

        Select Case exportDataType
            Case ExportDataTypeForHq.BranchPrepaid
                ' Whatever brandID and brandName hold after this call is copied into every CRM
                ' history row as constant columns.
                RetrieveBrandIDAndNameInProperty(dbUtil, objCnn, brandID, brandName)

                strWHRangeHistory = " AlreadyExportToHQ = 0 "
                ' Cards are chosen through a derived table of up to 250 (CardID, ProductLevelID)
                ' pairs taken from history rows with AlreadyExportToHQ = 0. Distinct collapses a
                ' card that appears in several of those rows.
                strSQL = "Select Distinct p.* From PrepaidCardInfo p, (Select CardID, ProductLevelID From PrepaidCardHistory " & _
                         "       Where " & strWHRangeHistory
                ' History is filtered by InsertProductLevelID. The rule is the same as elsewhere:
                ' fromShopID, unless fromShopID is 1, in which case toShopID.
                If fromShopID <> 1 Then
                    strSQL = strSQL & " AND InsertProductLevelID = " & fromShopID & " "
                Else
                    strSQL = strSQL & " AND InsertProductLevelID = " & toShopID & " "
                End If
                strSQL = strSQL & " Limit 0,250) ph " & _
                        "Where p.CardID = ph.CardID AND p.ProductLevelID = ph.ProductLevelID " & _
                        "Order By ProductLevelID, CardID "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "CRMPrepaidCardInfo"
                dsPrepaid.Tables.Add(dt)

                ' CRM history rows carry the shop code and name from ProductLevel plus the brand
                ' columns. They are sorted oldest first and capped at 250.
                strSQL = "Select ph.*, pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, " & _
                         brandID & " as BrandID, " & brandName & " as BrandName From PrepaidCardHistory ph, ProductLevel pl " & _
                         "Where ph.ProductLevelID = pl.ProductLevelID AND " & strWHRangeHistory
                If fromShopID <> 1 Then
                    strSQL = strSQL & " AND ph.InsertProductLevelID = " & fromShopID & " "
                Else
                    strSQL = strSQL & " AND ph.InsertProductLevelID = " & toShopID & " "
                End If
                strSQL = strSQL & "Order by HistoryDateTime, HistoryComputerID, HistoryID  Limit 0,250 "
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "CRMPrepaidCardHistory"
                dsPrepaid.Tables.Add(dt)

            Case Else
                If isForSyncData = False Then
                    Select Case manageDataType
                        Case ManageDataTypeMode.AutoExportToHQ
                            ' In AutoExportToHQ mode, strWHRangeUpdate is left empty, so card info
                            ' comes only from cards that have pending history rows.
                            strWHRangeHistory = " AlreadyExportToHQ = 0 "
                            strWHRangeUpdate = ""
                            strWHRangeTopupRefund = " AlreadyExportToHQ = 0 "

                        Case Else
                            If exportFromDate = "" And exportToDate = "" Then
                                'get latest transfer the Members        at a client shop         from pRoMiSe Configuration
                                lastTransferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, _
                                                                                  ManageDataEnum.PrepaidCardInfo, manageDataType)
                                ' In auto date mode, the same last transfer date T bounds both
                                ' history (HistoryDateTime) and card updates (UpdateDate).
                                strWHRangeHistory = " HistoryDateTime >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDataDate) & " "
                                strWHRangeUpdate = " UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDataDate) & " "
                            Else
                                strWHRangeHistory = ""
                                strWHRangeUpdate = ""
                                If exportFromDate <> "" Then
                                    strWHRangeHistory = " (HistoryDateTime >= " & exportFromDate & ") "
                                    strWHRangeUpdate = " (UpdateDate >= " & exportFromDate & ") "
                                End If
                                If exportToDate <> "" Then
                                    If strWHRangeHistory <> "" Then
                                        strWHRangeHistory = strWHRangeHistory & " AND "
                                        strWHRangeUpdate = strWHRangeUpdate & " AND "
                                    End If
                                    strWHRangeHistory = strWHRangeHistory & " (HistoryDateTime <= " & exportToDate & ") "
                                    strWHRangeUpdate = strWHRangeUpdate & " (UpdateDate <= " & exportToDate & ") "
                                End If
                                If strWHRangeHistory = "" Then
                                    strWHRangeHistory = " (HistoryDateTime Is NOT NULL)) "
                                    strWHRangeUpdate = " (UpdateDate Is NOT NULL)) "
                                End If
                            End If

                            ' In both date modes, top-up and refund detail are filtered by the
                            ' UpdateDate clause, not by HistoryDateTime.
                            strWHRangeTopupRefund = strWHRangeUpdate
                    End Select
                Else
                    strWHRangeHistory = ""
                    strWHRangeUpdate = ""
                    strWHRangeTopupRefund = ""
                End If

                If isForSyncData = False Then
                    ' A card is selected if it has history in range, or, when strWHRangeUpdate is
                    ' set, if its own UpdateDate is in range. For example, a card updated inside
                    ' the range with no new history is still sent. A card matched through the OR
                    ' pairs with every ph row, so Distinct is what keeps one copy of it.
                    strSQL = "Select Distinct p.* From PrepaidCardInfo p, (Select CardID, ProductLevelID From PrepaidCardHistory ph " & _
                             "      Where " & strWHRangeHistory
                    If fromShopID <> 1 Then
                        strSQL = strSQL & " AND InsertProductLevelID = " & fromShopID & " "
                    Else
                        strSQL = strSQL & " AND InsertProductLevelID = " & toShopID & " "
                    End If
                    ' In AutoExportToHQ mode, the Limit sits inside the derived table, so at most
                    ' 500 history pairs drive the card selection.
                    If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
                        strSQL = strSQL & " Limit 0,500 "
                    End If
                    strSQL = strSQL & ") ph Where (p.CardID = ph.CardID AND p.ProductLevelID = ph.ProductLevelID) "
                    If strWHRangeUpdate <> "" Then
                        strSQL = strSQL & " OR (" & strWHRangeUpdate & ") "
                    End If
                    strSQL = strSQL & "Order By ProductLevelID, CardID "
                Else
                    ' In sync mode, cards are those referenced by history rows whose HistoryID and
                    ' HistoryComputerID match a logged InsertPrepaidCardInfo entry for this export
                    ' key.
                    strSQL = "Select Distinct p.* From PrepaidCardInfo p, (Select Distinct ph.CardID, ph.ProductLevelID From PrepaidCardHistory ph, SyncDataForExport se, SyncDataLogFront sf " & _
                             "Where se.SyncID = sf.SyncID AND se.ProductLevelID = sf.ProductLevelID AND se.ExportID = '" & MySqlHelper.EscapeString(If(syncDataKey, "")) & "' AND  " & _
                             "se.SyncType = " & SyncFrontDataType.InsertPrepaidCardInfo & " AND ph.HistoryID = sf.KeyText AND ph.HistoryComputerID = sf.KeyID1) ph " & _
                             "Where p.CardID = ph.CardID AND p.ProductLevelID = ph.ProductLevelID Order by ProductLevelID, CardID "
                End If
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "PrepaidCardInfo"
                dsPrepaid.Tables.Add(dt)

                If isForSyncData = False Then
                    ' History uses the same range and InsertProductLevelID filter as the card
                    ' subquery. Outside AutoExportToHQ, the two reads therefore cover the same
                    ' history rows.
                    strSQL = "Select * From PrepaidCardHistory Where " & strWHRangeHistory
                    If fromShopID <> 1 Then
                        strSQL = strSQL & " AND InsertProductLevelID = " & fromShopID & " "
                    Else
                        strSQL = strSQL & " AND InsertProductLevelID = " & toShopID & " "
                    End If
                    strSQL = strSQL & "Order by HistoryDateTime, HistoryComputerID, HistoryID "
                    If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
                        strSQL = strSQL & " Limit 0,500 "
                    End If
                Else
                    ' The sync history read uses the same log join as the card read above, so it
                    ' returns the history rows behind the exported cards.
                    strSQL = "Select Distinct ph.* From PrepaidCardHistory ph, SyncDataForExport se, SyncDataLogFront sf " & _
                             "Where se.SyncID = sf.SyncID AND se.ProductLevelID = sf.ProductLevelID AND se.ExportID = '" & MySqlHelper.EscapeString(If(syncDataKey, "")) & "' AND  " & _
                             "se.SyncType = " & SyncFrontDataType.InsertPrepaidCardInfo & " AND ph.HistoryID = sf.KeyText AND ph.HistoryComputerID = sf.KeyID1 " & _
                             "Order by HistoryDateTime, HistoryComputerID, HistoryID "
                End If
                dt = dbUtil.List(strSQL, objCnn)
                dt.TableName = "PrepaidCardHistory"
                dsPrepaid.Tables.Add(dt)

                ' Top-up and refund detail are sent only outside sync mode. The refund query also
                ' runs under this single check, which tests only whether PrepaidCardTopupDetail is
                ' listed in dtAllTable.
                If IsTableExist(dtAllTable, "PrepaidCardTopupDetail") = True AndAlso _
                    isForSyncData = False Then
                    ' These detail tables are filtered on ShopID, not InsertProductLevelID, using
                    ' the same fromShopID or toShopID rule.
                    strSQL = "Select * From PrepaidCardTopupDetail Where " & strWHRangeTopupRefund
                    If fromShopID <> 1 Then
                        strSQL = strSQL & " AND ShopID = " & fromShopID & " "
                    Else
                        strSQL = strSQL & " AND ShopID = " & toShopID & " "
                    End If
                    ' Rows are sorted by UpdateDate and then by the card and transaction keys. In
                    ' AutoExportToHQ mode the 500 cap therefore keeps the earliest updates.
                    strSQL = strSQL & "Order by UpdateDate, CardProductLevelID, CardID, ComputerID, TransactionID "
                    If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
                        strSQL = strSQL & " Limit 0,500 "
                    End If
                    dt = dbUtil.List(strSQL, objCnn)
                    dt.TableName = "PrepaidCardTopupDetail"
                    dsPrepaid.Tables.Add(dt)

                    strSQL = "Select * From PrepaidCardRefundDetail Where " & strWHRangeTopupRefund
                    If fromShopID <> 1 Then
                        strSQL = strSQL & " AND ShopID = " & fromShopID & " "
                    Else
                        strSQL = strSQL & " AND ShopID = " & toShopID & " "
                    End If
                    strSQL = strSQL & "Order by UpdateDate, RefundComputerID, RefundID "
                    If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
                        strSQL = strSQL & " Limit 0,500 "
                    End If
                    dt = dbUtil.List(strSQL, objCnn)
                    dt.TableName = "PrepaidCardRefundDetail"
                    dsPrepaid.Tables.Add(dt)
                End If

        End Select
        ' Returns the DataSet that was passed in, with the tables added for the chosen path.
        Return dsPrepaid
    End Function

    ''' <summary>
    ''' Fills dsPromotionPackage with member promotion packages, their components and detail rows.
    ''' It has no sync mode. Package IDs are picked by the AlreadyExportToHQ flag or by UpdateDate
    ''' and staged in a per-computer table, so the package and component reads cover one shared set
    ''' of IDs.
    ''' </summary>
    Public Shared Function ExportPromotionPackageDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal exportFromDate As String, ByVal _
                                            exportToDate As String, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal dsPromotionPackage As DataSet, _
                                            ByVal dtAllTable As DataTable, ByVal exportDataType As Integer, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dt As DataTable
        Dim lastTransferDataDate As DateTime
        Dim strSQL As String
        Dim strWHRange As String

        Select Case manageDataType
            ' AutoExportToHQ selects by flag, and every other mode selects by UpdateDate.
            Case ManageDataTypeMode.AutoExportToHQ
                strWHRange = " AlreadyExportToHQ = 0 "

            Case Else
                If exportFromDate = "" And exportToDate = "" Then
                    'get latest transfer the Members        at a client shop         from pRoMiSe Configuration
                    lastTransferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, _
                                                                      ManageDataEnum.MakePromotionPackage, manageDataType)
                    ' Auto date mode uses the last transfer date recorded for
                    ' MakePromotionPackage. For example, with date T the clause is " UpdateDate >=
                    ' T ".
                    strWHRange = " UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(lastTransferDataDate) & " "
                Else
                    strWHRange = ""
                    If exportFromDate <> "" Then
                        ' In manual mode, the bounds are inserted unchanged and joined with AND
                        ' when both are given, as in the other export methods.
                        strWHRange = " (UpdateDate >= " & exportFromDate & ") "
                    End If
                    If exportToDate <> "" Then
                        If strWHRange <> "" Then
                            strWHRange = strWHRange & " AND "
                        End If
                        strWHRange = strWHRange & " (UpdateDate <= " & exportToDate & ") "
                    End If
                    If strWHRange = "" Then
                        strWHRange = " (UpdateDate Is NOT NULL)) "
                    End If
                End If
        End Select

        ' The table name ends with GlobalVariable.LoginComputerID, so each computer stages into
        ' its own table; for example, ID 3 gives ExportMemberPromotionPackage3. It is created
        ' without TEMPORARY, so it is dropped both before use and after the reads.
        strSQL = "Drop Table If Exists ExportMemberPromotionPackage" & GlobalVariable.LoginComputerID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        ' The PackageID index supports the two joins against MemberPromotionPackage and
        ' MemberPromotionPackageComponent.
        strSQL = "Create Table If Not Exists ExportMemberPromotionPackage" & GlobalVariable.LoginComputerID & " (PackageID varchar(50) NULL, " & _
                 "Index PackageIndex(PackageID)); "
        dbUtil.sqlExecute(strSQL, objCnn)
        ' This insert fixes the package set. In AutoExportToHQ mode it is capped at 500, and the
        ' package and component reads below both use the same capped set.
        strSQL = "INSERT INTO ExportMemberPromotionPackage" & GlobalVariable.LoginComputerID & "(PackageID) " & _
                 "Select PackageID From MemberPromotionPackage Where " & strWHRange
        If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
            strSQL = strSQL & " Limit 0,500 "
        End If
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Packages are read by joining the staged IDs, so only packages chosen by the range or
        ' flag are returned.
        strSQL = "Select p.* From MemberPromotionPackage p, ExportMemberPromotionPackage" & GlobalVariable.LoginComputerID & " ep " & _
                "Where p.PackageID = ep.PackageID  Order By p.PackageID "
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "MemberPromotionPackage"
        dsPromotionPackage.Tables.Add(dt)

        ' All components of the staged packages are read, even when the component rows themselves
        ' were not updated in the range.
        strSQL = "Select p.* From MemberPromotionPackageComponent p, ExportMemberPromotionPackage" & GlobalVariable.LoginComputerID & " ep " & _
                "Where p.PackageID = ep.PackageID  Order By p.PackageID "
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "MemberPromotionPackageComponent"
        dsPromotionPackage.Tables.Add(dt)

        ' The staging table is dropped once both joined reads are done. It is recreated on the
        ' next call.
        strSQL = "Drop Table If Exists ExportMemberPromotionPackage" & GlobalVariable.LoginComputerID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Detail rows are filtered directly by the same clause, not through the staged package
        ' IDs, and have their own 500 cap in AutoExportToHQ mode.
        strSQL = "Select * From MemberPromotionPackageDetail Where " & strWHRange & " Order by DetailID, PackageID "
        If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
            strSQL = strSQL & " Limit 0,500 "
        End If
        dt = dbUtil.List(strSQL, objCnn)
        dt.TableName = "MemberPromotionPackageDetail"
        dsPromotionPackage.Tables.Add(dt)

        ' Returns the DataSet that was passed in, now holding the package, component and detail
        ' tables.
        Return dsPromotionPackage
    End Function
#End Region

End Class
