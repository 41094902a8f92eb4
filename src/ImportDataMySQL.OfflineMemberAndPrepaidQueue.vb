Imports pRoMiSe_ManageData_Class
Imports System.Text
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Partial Public Class ImportDataMySQL

    ''' <summary>
    ''' Matches offline member rows to local members by MemberCode, then writes the outcome back
    ''' into dtOfflineMember in place. The temp table name depends only on fromShopID, and it is
    ''' dropped first so that leftover rows from an earlier call on the same connection are not
    ''' joined.
    ''' </summary>
    Public Shared Sub OfflineMember_CheckExistMemberForOfflineMemberDataTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtOfflineMember As DataTable, ByVal fromShopID As Integer, ByVal importTime As Date)
        Dim Sql As String
        Dim i As Integer
        Dim rowsMapping() As DataRow
        Dim dtMapping As DataTable

        Sql = "Drop Temporary Table If Exists OffLineMember_MemberData" & fromShopID & ";"
        dbUtil.sqlExecute(Sql, objCnn, objTrans)
        Sql = "Create Temporary Table If NOT Exists OffLineMember_MemberData" & fromShopID & "  (TransactionID int, ComputerID int, MemberCode varchar(50) NULL, RewardPointHistoryID varchar(50) NULL) "
        dbUtil.sqlExecute(Sql, objCnn, objTrans)

        ' Each row is inserted with its own statement, so one round trip is made per offline
        ' member row.
        For i = 0 To dtOfflineMember.Rows.Count - 1
            Sql = "Insert INTO OffLineMember_MemberData" & fromShopID & "(TransactionID, ComputerID, MemberCode, RewardPointHistoryID) " & _
                    "VALUES(" & CLng(dtOfflineMember.Rows(i)("TransactionID")) & ", " & CLng(dtOfflineMember.Rows(i)("ComputerID")) & _
                    ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(CStr(dtOfflineMember.Rows(i)("MemberCode"))) & "', '" & _
                    pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(CStr(dtOfflineMember.Rows(i)("RewardPointHistoryID"))) & "') "
            dbUtil.sqlExecute(Sql, objCnn, objTrans)
        Next

        ' Only non-deleted members are joined. An offline row whose code has no live member yields
        ' no mapping row.
        Sql = "Select o.*, m.MemberID From OffLineMember_MemberData" & fromShopID & " o " & _
                    "INNER JOIN Members m ON o.MemberCode = m.MemberCode AND m.Deleted = 0 "
        dtMapping = dbUtil.List(Sql, objCnn, objTrans)

        Sql = "Drop Temporary Table If Exists OffLineMember_MemberData" & fromShopID & ";"
        dbUtil.sqlExecute(Sql, objCnn, objTrans)

        ' The lookup is by TransactionID and ComputerID, not by MemberCode. If several live
        ' members share a code, the join returns several rows and only the first MemberID found is
        ' used.
        For i = 0 To dtOfflineMember.Rows.Count - 1
            rowsMapping = dtMapping.Select("TransactionID = " & CLng(dtOfflineMember.Rows(i)("TransactionID")) & _
                            " AND ComputerID = " & CLng(dtOfflineMember.Rows(i)("ComputerID")))

            ' A matched row gets status 2 and the member's ID. An unmatched row gets 99, and its
            ' ForMemberID is left as it was.
            If rowsMapping.Length > 0 Then
                dtOfflineMember.Rows(i)("CalculateRewardStatus") = 2
                dtOfflineMember.Rows(i)("ForMemberID") = rowsMapping(0)("MemberID")
            Else
                dtOfflineMember.Rows(i)("CalculateRewardStatus") = 99
            End If
            ' Both stamps are set on every row, whether or not it matched.
            dtOfflineMember.Rows(i)("InsertAtHQDateTime") = importTime
            dtOfflineMember.Rows(i)("AlreadyExportToHQ") = 1
        Next
    End Sub

    Public Shared Function OfflineMember_UpdateMemberIDInRewardHistoryAndOrderTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                        ByVal transID As Integer, ByVal transComID As Integer, _
                                                        ByVal memberID As Integer, _
                                                        ByVal isResetAlreadyExportToHQ As Boolean, _
                                                        ByVal dtAllTable As DataTable) As Integer
        Dim sql As String
        Dim sqlExportToHQ As String

        ' OrderTransaction is updated only when dtAllTable lists it. RewardPointHistory is updated
        ' in every case.
        If ExportDataMySQL.IsTableExist(dtAllTable, "OrderTransaction") = True Then
            sql = "Update OrderTransaction Set MemberDiscountID = " & memberID & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
            dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If

        ' The single space keeps "Where" apart from the MemberID value when no reset is asked for.
        ' The reset text ends in a space for the same reason.
        sqlExportToHQ = " "
        If isResetAlreadyExportToHQ Then
            sqlExportToHQ = ", AlreadyExportToHQ = 0 "
        End If

        ' Only RewardPointHistory rows of PointType 1 or 2 for this transaction are reassigned.
        sql = "Update RewardPointHistory Set MemberID = " & memberID & _
                sqlExportToHQ & _
                "Where TransactionID = " & transID & " AND ComputerID = " & transComID & " AND PointType IN (1,2) "
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function Prepaid_InsertPrepaidCardCalculateCard(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtPrepaidInfo As DataTable, ByVal dtPrepaidHistory As DataTable) As Integer
        Dim i As Integer
        Dim builder As New StringBuilder
        Dim sql As String

        ' Nothing is inserted when dtPrepaidHistory is empty, even if dtPrepaidInfo has rows.
        If dtPrepaidHistory.Rows.Count = 0 Then Return 0

        ' Rows from both tables go into one multi-row INSERT, each with AlreadyCalculate 0.
        ' Duplicate CardID and ProductLevelID pairs are inserted as they come. For example, cards
        ' 1 and 2 at level 3 build "(1, 3, 0), (2, 3, 0), ", and the trailing ", " is cut before
        ' the statement runs.
        For i = 0 To dtPrepaidInfo.Rows.Count - 1
            builder.Append("(" & CLng(dtPrepaidInfo.Rows(i)("CardID")) & ", " & CLng(dtPrepaidInfo.Rows(i)("ProductLevelID")) & ", 0), ")
        Next

        For i = 0 To dtPrepaidHistory.Rows.Count - 1
            builder.Append("(" & CLng(dtPrepaidHistory.Rows(i)("CardID")) & ", " & CLng(dtPrepaidHistory.Rows(i)("ProductLevelID")) & ", 0), ")
        Next

        sql = builder.ToString
        If sql <> "" Then
            sql = "Insert INTO PrepaidCardCalculateCard(CardID, ProductLevelID, AlreadyCalculate) VALUES " & Mid(sql, 1, Len(sql) - 2)
            dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If
    End Function

    Public Shared Function Prepaid_GetPrepaidCardCalculateCard(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DataTable
        Dim sql As String

        sql = "Select * From PrepaidCardCalculateCard "

        Return dbUtil.List(sql, objCnn, objTrans)
    End Function

    Public Shared Function Prepaid_SetCalculateForPrepaidCardCalculateCard(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfID As String) As Integer
        Dim sql As String

        ' groupOfID is placed verbatim inside IN, so it must already be a comma-separated list of
        ' IDs.
        sql = "Update PrepaidCardCalculateCard Set AlreadyCalculate = 1 Where ID IN (" & groupOfID & ") "
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function Prepaid_DeleteAlreadyCalculateCard(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfID As String) As Integer
        Dim sql As String

        ' Only rows already flagged by Prepaid_SetCalculateForPrepaidCardCalculateCard are
        ' removed, so that call must come first for the same IDs.
        sql = "Delete From PrepaidCardCalculateCard Where AlreadyCalculate = 1 AND ID IN (" & groupOfID & ") "
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function Prepaid_GetPrepaidCardCurrentAccess(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DataTable
        Dim sql As String

        sql = "Select * From PrepaidCardCalculateCardCurrentAccess "

        Return dbUtil.List(sql, objCnn, objTrans)
    End Function

    Public Shared Function Prepaid_InsertPrepaidCardCurrentAccess(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                   ByVal isCalculate As Integer, ByVal calculateTime As String) As Integer
        Dim sql As String

        ' calculateTime is concatenated without quotes, so the caller must pass a ready SQL
        ' literal, such as a quoted date or NULL.
        sql = "Insert INTO PrepaidCardCalculateCardCurrentAccess(IsCalculate, CalculateTime) " & _
                "VALUES(" & isCalculate & ", " & calculateTime & ")"

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function Prepaid_UpdatePrepaidCardCurrentAccess(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                   ByVal isCalculate As Integer, ByVal calculateTime As String) As Integer
        Dim sql As String

        ' There is no Where clause, so every row of PrepaidCardCalculateCardCurrentAccess gets the
        ' same IsCalculate and CalculateTime.
        sql = "Update PrepaidCardCalculateCardCurrentAccess Set IsCalculate = " & isCalculate & ", CalculateTime = " & calculateTime

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

End Class
