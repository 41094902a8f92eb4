Imports POSMySQL.POSControl.CDBUtil
Imports pRoMiSeUtil.pRoMiSeUtil
Imports AMS.Profile
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports MySql.Data.MySqlClient
Imports pRoMiSeMySQLBackupAndRestore.CommonUtil


Partial Public Class ImportDataMySQL
#Region "Reward Point And Import Process"

#Region "Process for RewardPointCalculateMember table"

    ''' <summary>
    ''' Lay ve danh sach RewardPointCalculateMember chua tinh toan gia tri HRewardValue
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RewardPoint_GetRewardPointCalculateMember(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DataTable
        Dim sSQL As String
        sSQL = "Select * From RewardPointCalculateMember "

        Return dbUtil.List(sSQL, objCnn, objTrans)
    End Function


    ''' <summary>
    ''' Cap nhat Reward point already calculate Member
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="groupOfMemberID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RewardPoint_SetCalculateForRewardPointCalculateMember(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfMemberID As String) As Integer
        Dim sSQL As String

        sSQL = "Update RewardPointCalculateMember Set AlreadyCalculate = 1 Where MemberID IN (" & _
            groupOfMemberID & ") "

        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function


    ''' <summary>
    ''' Xoa cac reward point da tinh toan xong
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="groupOfMemberID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RewardPoint_DeleteAlreadyCalculateMember(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfMemberID As String) As Integer
        Dim sSQL As String

        sSQL = "Delete From RewardPointCalculateMember Where AlreadyCalculate = 1 AND MemberID IN (" & _
            groupOfMemberID & ") "

        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function


#End Region

#Region "Process for RewardPointCalculatemenmCurrentAccess table"


    ''' <summary>
    ''' Lay ve trang thai RewardPointCurrentAccess
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RewardPoint_GetRewardPointCurrentAccess(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DataTable
        Dim sSQL As String
        sSQL = "Select * From RewardPointCalculateMemberCurrentAccess "

        Return dbUtil.List(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Them moi trang thai RewardPointCurrentAccess
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="isCalculate"></param>
    ''' <param name="calculateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RewardPoint_InsertRewardPointCurrentAccess(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal isCalculate As Integer, ByVal calculateTime As String) As Integer
        Dim sSQL As String

        sSQL = "Insert INTO RewardPointCalculateMemberCurrentAccess(IsCalculate, CalculateTime) " & _
            "VALUES(" & isCalculate & ", " & calculateTime & ")"

        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Cap nhat thong tin CurrentAccess
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="isCalculate"></param>
    ''' <param name="calculateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RewardPoint_UpdateRewardPointCurrentAccess(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal isCalculate As Integer, ByVal calculateTime As String) As Integer
        Dim sSQL As String

        sSQL = "Update RewardPointCalculateMemberCurrentAccess " & _
            "Set IsCalculate = " & isCalculate & ", " & _
            "CalculateTime = " & calculateTime

        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function


#End Region

#Region "Process for TransactionCopy table"

    ''' <summary>
    ''' Lay thong tin da import copy transaction data
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ImportCopyTransaction_GetTransactionDataLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DataTable
        Dim sSQL As String
        sSQL = "Select * From TransactionDataImport_ForImport "

        Return dbUtil.List(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Cap nhat trang thai Import Copy transaction data
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="isCalculate"></param>
    ''' <param name="calculateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ImportCopyTransaction_UpdateTransactionDataLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal isCalculate As Integer, ByVal calculateTime As String) As Integer
        Dim sSQL As String

        sSQL = "Update TransactionDataImport_ForImport Set IsCalculate = " & isCalculate & ", " & _
            "LastImportTime = " & calculateTime

        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    Public Shared Function ImportCopyTransaction_InsertTransactionDataLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal isCalculate As Integer, ByVal calculateTime As String) As Integer
        Dim sSQL As String

        sSQL = "Insert INTO TransactionDataImport_ForImport(IsCalculate, LastImportTime) " & _
            "VALUES(" & isCalculate & ", " & calculateTime & ")"

        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function


    ''' <summary>
    ''' Tinh tong so thong tin Transaction dung de import
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="importTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ImportCopyTransaction_TotalAllTransactionData(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal importTime As String) As Integer
        Dim sSQL As String
        Dim dt As DataTable

        sSQL = "Select Count(*) as TotalRecord From TransactionData_ForImport " & _
            "Where InsertDateTime <= " & importTime

        dt = dbUtil.List(sSQL, objCnn, objTrans)

        If dt.Rows.Count = 0 Then Return 0

        Return dt.Rows(0).Item("TotalRecord")
    End Function

#End Region

#Region "KDS tool"

    ''' <summary>
    ''' Import du lieu cho KDS group/Category/Product setting
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="AddDataTable"></param>
    ''' <param name="tableName"></param>
    ''' <param name="shopID"></param>
    ''' <param name="keyColumnName"></param>
    ''' <param name="isWriteSQLLog"></param>
    ''' <param name="xmlFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function KDS_AddNewDataForProductSetting(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal AddDataTable As DataTable, ByVal tableName As String, ByVal shopID As Integer, ByVal keyColumnName As String, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String
        Dim sSQL As String
        Dim dt As DataTable
        Dim arrDeleteRow() As DataRow

        Dim groupedItemStringID As String

        Dim i As Integer

        Dim dt1 As New DataTable

        sSQL = "Select Distinct " & keyColumnName & " From " & tableName & _
            " Where ProductLevelID = " & shopID

        dt = dbUtil.List(sSQL, objCnn, objTrans)


        If dt.Rows.Count > 0 Then

            groupedItemStringID = ""
            For i = 0 To dt.Rows.Count - 1
                groupedItemStringID = groupedItemStringID & dt.Rows(i).Item(keyColumnName) & ", "
            Next

            groupedItemStringID = Mid(groupedItemStringID, 1, Len(groupedItemStringID) - 2)


            ' Xoa bo cac row co ProductGroupID, CategoryID, ProductID da ton tai o shop truoc
            ' Nham tranh du lieu delete duoc insert lai va tranh duplicate
            ' Vi du: Khi user xu li duoc import, va phat hien ra insert group, category, product
            '       vao parent roi, sau nay shop co nhung thay doi, trong qua trinh kiem tra
            '       de kiem tra nhung thang de delete o shop thi co the lay nham nhung thang insert
            '       vao parent luon. 
            '       Khi do ngan ngua ko de insert lap lai cai nay nhan ma xoa di tu xml.
            ' Vi du trong detail setting khi insert lai thi se insert them cai ProductGroupID de xac dinh dung

            arrDeleteRow = AddDataTable.Select(keyColumnName & " IN (" & groupedItemStringID & ")")
            For i = 0 To arrDeleteRow.Length - 1
                arrDeleteRow(i).Delete()
            Next

            AddDataTable.AcceptChanges()
        End If

        Return AddNewDataToDatabase(dbUtil, objCnn, objTrans, AddDataTable, tableName, isWriteSQLLog, xmlFileName)

    End Function

    Public Shared Function IsComputerIsInThisRegion(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal regionID As Integer, ByVal comID As Integer) As Boolean
        Dim sSQL As String
        Dim dt As DataTable

        sSQL = "Select ca.* From ProductRegion pr, ComputerAccess ca " & _
            "Where pr.ProductLevelID = ca.ProductLevelID " & _
            "AND pr.RegionID = " & regionID & _
            " AND ca.ComputerID = " & comID

        dt = dbUtil.List(sSQL, objCnn)

        If dt.Rows.Count = 0 Then Return False

        Return True


    End Function

    ''' <summary>
    ''' Loc lai dt VSmart Batch Detail, khong update nhung thang khong can thiet
    '''     Tranh tinh trang da chuyen tu Shop A sang Shop B, sau do chi chuyen Shop B
    '''         ve Shop A thi cai data khong hop le den tu kiem tra duoc
    ''' Dung cho detail de ko qua phuc tap
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="dtBatchDetail"></param>
    ''' <remarks></remarks>
    Public Shared Sub CheckVSmartBatchDetailDataThatNotToBeUpdateInDataTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtBatchDetail As DataTable, ByVal fromShopID As Integer)
        Dim sSQL As String
        Dim dtDB As DataTable
        Dim matchingDBRows As DataRow()

        Dim isDBSameOrNewer As Boolean

        Dim importedUpdateDate As Date

        sSQL = "Drop Temporary Table If Exists CheckUpdateVSmartBatch" & fromShopID & ";"
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        sSQL = "Create Temporary Table If NOT Exists CheckUpdateVSmartBatch" & fromShopID & "  " & _
                "(MID varchar(15) NULL, " & _
                "TID varchar(8) NULL, " & _
                "BatchID int NOT NULL) "
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)


        ' Tic hanh loc lai
        Dim i As Integer
        sSQL = "Insert INTO CheckUpdateVSmartBatch" & fromShopID & "(MID, TID, BatchID) " & _
            "VALUES(@MID, @TID, @BatchID)"
        For i = 0 To dtBatchDetail.Rows.Count - 1
            Using cmdInsert As New MySqlCommand(sSQL, objCnn, objTrans)
                cmdInsert.Parameters.AddWithValue("@MID", dtBatchDetail.Rows(i).Item("MID"))
                cmdInsert.Parameters.AddWithValue("@TID", dtBatchDetail.Rows(i).Item("TID"))
                cmdInsert.Parameters.AddWithValue("@BatchID", dtBatchDetail.Rows(i).Item("BatchID"))
                cmdInsert.ExecuteNonQuery()
            End Using
        Next

        sSQL = "Select v.MID, v.TID, v.BatchID, v.UpdateDate From VSmart_BatchDetail v, CheckUpdateVSmartBatch" & fromShopID & " c " & _
        "Where v.MID = c.MID AND v.TID = c.TID AND v.BatchID = c.BatchID "
        dtDB = dbUtil.List(sSQL, objCnn, objTrans)

        For i = 0 To dtBatchDetail.Rows.Count - 1
            If i = dtBatchDetail.Rows.Count Then Exit For

            If dtDB.Rows.Count = 0 Then
                isDBSameOrNewer = False
            Else
                matchingDBRows = dtDB.Select("MID = '" & ReplaceSuitableStringForSQL(dtBatchDetail.Rows(i).Item("MID")) & "' AND TID = '" & ReplaceSuitableStringForSQL(dtBatchDetail.Rows(i).Item("TID")) & "' AND BatchID = " & dtBatchDetail.Rows(i).Item("BatchID"))

                If matchingDBRows.Length = 0 Then
                    isDBSameOrNewer = False
                Else
                    If IsDBNull(matchingDBRows(0).Item("UpdateDate")) Then matchingDBRows(0).Item("UpdateDate") = Date.MinValue
                    ' Tuc la cai vua import trang hon ban trong DB, neu nho hon thi se ko update vao DB
                    ' nen ko update vao dtUpdate
                    If IsDBNull(dtBatchDetail.Rows(i).Item("UpdateDate")) Then
                        importedUpdateDate = Nothing
                    Else
                        importedUpdateDate = dtBatchDetail.Rows(i).Item("UpdateDate")
                    End If


                    If importedUpdateDate > matchingDBRows(0).Item("UpdateDate") Then
                        isDBSameOrNewer = False
                    Else
                        isDBSameOrNewer = True
                    End If
                End If
            End If

            If isDBSameOrNewer Then
                dtBatchDetail.Rows.RemoveAt(i)
                i = i - 1
            End If

        Next

        sSQL = "Drop Temporary Table If Exists CheckUpdateVSmartBatch" & fromShopID & ";"
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

    End Sub

#End Region

#End Region

End Class
