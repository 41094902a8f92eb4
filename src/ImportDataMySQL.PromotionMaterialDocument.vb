Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Text
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSe_Additional_ManageData_Class
Partial Public Class ImportDataMySQL

    ''' <summary>
    ''' Turns an ID list such as "(3, 17 , -2)" into "(3, 17, -2)". It strips the outer parentheses
    ''' if present, parses each comma-separated item as a Long allowing only a leading sign, and
    ''' writes each back in invariant form. Any item that fails to parse throws FormatException with
    ''' the original text, so the IN clauses built from the result hold only signed integers. This
    ''' includes an empty item from "", "()" or a trailing comma.
    ''' </summary>
    Private Shared Function ToIntegerInList(ByVal listData As String) As String
        Dim text As String = Trim(listData)
        If text.StartsWith("(") AndAlso text.EndsWith(")") Then
            ' Parentheses are stripped only when both ends have one, so "(1,2" keeps its "(" and
            ' then fails to parse.
            text = text.Substring(1, text.Length - 2)
        End If
        Dim ids As New System.Collections.Generic.List(Of String)
        For Each item As String In text.Split(","c)
            Dim id As Long
            If Not Long.TryParse(item.Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, id) Then
                Throw New FormatException("Invalid ID list: " & listData)
            End If
            ' Re-rendering normalises each value. For example, " 007" becomes "7", while "1.5" or
            ' "1e3" are rejected by the parse above.
            ids.Add(id.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return "(" & String.Join(", ", ids) & ")"
    End Function

    ''' <summary>
    ''' Deletes promotion rows for the products and price groups listed in the first row of
    ''' exportDeletePromoData. It then flags as Deleted every PromotionPriceGroup row no longer
    ''' referenced by any discount, product or level. Every statement runs on objTrans, so the
    ''' caller's commit or rollback decides the outcome. The returned string is always empty.
    ''' </summary>
    Public Shared Function DeleteAllPromotionDataInDatabase(ByVal dbUtil As CDBUtil,  ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal exportDeletePromoData As DataTable, ByVal dsUpdateData As DataSet, ByVal toShopID As Integer) As String
        Dim dt As DataTable
        Dim i As Integer
        Dim strProductData As String
        Dim strPriceGroupData As String
        Dim strPromotionPriceNotInShop As String
        Dim result As String = ""
        Dim sql As String
        Try
            Dim strTableName As String
            ' With no rows the deletes are skipped, but the Deleted-flag pass below still runs
            ' against the current table contents.
            If exportDeletePromoData.Rows.Count > 0 Then
                ' All three lists are parsed before any delete, so a malformed value in any column
                ' throws before a single row is removed.
                strProductData = ToIntegerInList(exportDeletePromoData.Rows(0).Item("ProductData"))
                strPriceGroupData = ToIntegerInList(exportDeletePromoData.Rows(0).Item("PromotionPriceGroupData"))
                strPromotionPriceNotInShop = ToIntegerInList(exportDeletePromoData.Rows(0).Item("PromotionPriceNotInShop"))
                'Delete data
                sql = "Delete From PromotionDiscount Where ProductID IN " & strProductData
                dbUtil.sqlExecute(sql, objCnn, objTrans)
                sql = "Delete From PromotionPriceGroup Where PriceGroupID IN " & strPriceGroupData
                dbUtil.sqlExecute(sql, objCnn, objTrans)
                sql = "Delete From PromotionLevels Where PriceGroupID IN " & strPriceGroupData
                dbUtil.sqlExecute(sql, objCnn, objTrans)
                sql = "Delete From PromotionBonusProduct Where ProductID IN " & strProductData
                dbUtil.sqlExecute(sql, objCnn, objTrans)
                sql = "Delete From PromotionProducts Where ProductID IN " & strProductData
                dbUtil.sqlExecute(sql, objCnn, objTrans)
                sql = "Delete From PromotionLink Where PriceGroupID IN " & strPriceGroupData
                dbUtil.sqlExecute(sql, objCnn, objTrans)
                ' Shop links are removed only for toShopID. This covers both the groups being
                ' replaced and the groups listed as no longer applying to that shop, and links for
                ' other shops are kept.
                sql = "Delete From PromotionShopLink Where PriceGroupID IN " & strPriceGroupData & " AND ShopID = " & toShopID
                dbUtil.sqlExecute(sql, objCnn, objTrans)
                sql = "Delete From PromotionShopLink Where PriceGroupID IN " & strPromotionPriceNotInShop & " AND ShopID = " & toShopID
                dbUtil.sqlExecute(sql, objCnn, objTrans)
                ' These two tables are cleared only when dsUpdateData carries a table of that
                ' name, compared in upper case, so without replacement data they keep their rows.
                For i = 0 To dsUpdateData.Tables.Count - 1
                    strTableName = UCase(dsUpdateData.Tables(i).TableName)
                    If strTableName = "RECEIPTPROMOTIONHEADERFOOTER" Then
                        sql = "Delete From ReceiptPromotionHeaderFooter Where PriceGroupID IN " & strPriceGroupData
                        dbUtil.sqlExecute(sql, objCnn, objTrans)
                    ElseIf strTableName = "PROMOTIONLOCKPAYTYPE" Then
                        sql = "Delete From PromotionLockPayType Where PriceGroupID IN " & strPriceGroupData
                        dbUtil.sqlExecute(sql, objCnn, objTrans)
                    End If
                Next
            End If

            ' UNION removes duplicates. The result is the set of price groups still referenced
            ' after the deletes above.
            sql = "Select Distinct PriceGroupID From PromotionDiscount  UNION Select Distinct PriceGroupID From PromotionProducts "
            dt = dbUtil.List(sql, objCnn, objTrans)
            '----- Update Deleted flag in PromotionPriceGroup -----
            strPriceGroupData = ""
            ' Builds "a, b, c, " and then drops the trailing two characters with Mid.
            For i = 0 To dt.Rows.Count - 1
                strPriceGroupData = strPriceGroupData & dt.Rows(i).Item("PriceGroupID") & ", "
            Next
            If strPriceGroupData <> "" Then
                strPriceGroupData = Mid(strPriceGroupData, 1, Len(strPriceGroupData) - 2)
                ' Sub price groups reached through PromotionLevels of a still-used group also
                ' count as in use, so they join the keep list.
                sql = "Select Distinct SubPriceGroupID From PromotionLevels Where PriceGroupID IN (" & strPriceGroupData & ") "
                dt = dbUtil.List(sql, objCnn, objTrans)
                ' The separator is restored so the shared trim below works whether or not any
                ' sub-group rows are added. For example, "5, 8" becomes "5, 8, ", then "5, 8, 12,
                ' " after adding sub-group 12, and is trimmed to "5, 8, 12".
                strPriceGroupData = strPriceGroupData & ", "
                For i = 0 To dt.Rows.Count - 1
                    strPriceGroupData = strPriceGroupData & dt.Rows(i).Item("SubPriceGroupID") & ", "
                Next
            End If
            ' When no group is referenced at all the list stays empty and no Deleted flag is set.
            If strPriceGroupData <> "" Then
                strPriceGroupData = Mid(strPriceGroupData, 1, Len(strPriceGroupData) - 2)
                ' Unreferenced groups are flagged rather than removed, so their rows remain in
                ' PromotionPriceGroup.
                sql = "Update PromotionPriceGroup Set Deleted = 1 Where PriceGroupID NOT IN (" & strPriceGroupData & ")"
                dbUtil.sqlExecute(sql, objCnn, objTrans)
            End If


        Catch ex As Exception
            Throw ex
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Replaces the rows of TableName that came from one branch. It deletes every row whose
    ''' AddingFromBranch matches, then inserts AddDataTable through AddBlockOfDataInToDatabase on
    ''' the same transaction. Returns the delete statement text, not a row count, and logs that
    ''' statement before running it when isWriteSQLLog is set.
    ''' </summary>
    Public Shared Function DeleteAllDataInMaterialTableAndAddDataToDatabase(ByVal dbUtil As CDBUtil,  ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal AddDataTable As DataTable, ByVal TableName As String, ByVal addingFromBranch As Integer, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String

        Dim result As String
        Try

            ' TableName is concatenated as is, so it must name a table that has an
            ' AddingFromBranch column.
            result = "Delete From " & TableName & " Where AddingFromBranch = " & addingFromBranch
            If isWriteSQLLog = True Then
                WriteSQLStatementLogFile(xmlFileName, "Delete All Data In " & TableName, result)
            End If
            dbUtil.sqlExecute(result, objCnn, objTrans)

            ' The insert follows the delete on the same transaction, so if it throws, the deleted
            ' rows come back only if the caller rolls objTrans back.
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, AddDataTable, TableName, isWriteSQLLog, xmlFileName)

        Catch ex As Exception
            Throw ex
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Replaces the branch's Materials rows with AddDataTable after first deleting the
    ''' MaterialComponent rows of those materials. The branch's MaterialIDs are read before
    ''' Materials is cleared, because afterwards they could no longer be found. Returns the text of
    ''' the Materials delete statement.
    ''' </summary>
    Public Shared Function DeleteAllRelatedMaterialTableAndAddMaterialDataForImportToBrach(ByVal dbUtil As CDBUtil,  ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal AddDataTable As DataTable, ByVal addingFromBranch As Integer, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As String

        Dim result As String
        Dim i As Integer
        result = "Select MaterialID From Materials Where AddingFromBranch = " & addingFromBranch
        Dim dt As DataTable = dbUtil.List(result, objCnn, objTrans)
        Dim strMaterialID As String = ""
        ' For example, materials 4 and 9 give "4, 9". When there are none, "-1" is used so the IN
        ' list is never empty.
        For i = 0 To dt.Rows.Count - 1
            strMaterialID = strMaterialID & dt.Rows(i).Item("MaterialID") & ", "
        Next
        If strMaterialID <> "" Then
            strMaterialID = Mid(strMaterialID, 1, Len(strMaterialID) - 2)
        Else
            strMaterialID = "-1"
        End If
        Try

            ' Components are removed before their materials so that no component row is left
            ' referring to a deleted material.
            result = "Delete From MaterialComponent Where MaterialID IN (" & strMaterialID & ") "
            If isWriteSQLLog = True Then
                WriteSQLStatementLogFile(xmlFileName, "Delete Data From MaterialComponent", result)
            End If
            dbUtil.sqlExecute(result, objCnn, objTrans)

            result = "Delete From Materials Where AddingFromBranch = " & addingFromBranch
            If isWriteSQLLog = True Then
                WriteSQLStatementLogFile(xmlFileName, "Delete Data From Materials", result)
            End If
            dbUtil.sqlExecute(result, objCnn, objTrans)


            ' The rows are always added to Materials, with the same logging and transaction as the
            ' deletes.
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, AddDataTable, "Materials", isWriteSQLLog, xmlFileName)

        Catch ex As Exception
            Throw ex
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Copies every current MaterialID into the temporary table
    ''' CurrentMaterial&lt;productLevelID&gt;, a snapshot that InsertNewMaterialIntoMonthlyStock
    ''' later compares against. Both calls must share one connection, because a MySQL temporary
    ''' table is visible only to the session that created it.
    ''' </summary>
    Public Shared Function SaveCurrentMaterialID(ByVal dbUtil As CDBUtil,  ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal productLevelID As Integer) As Integer

        Dim sql As String

        ' Dropping first discards any snapshot left from an earlier run on this session, so the
        ' copy reflects Materials as it is now.
        sql = "Drop Temporary Table If Exists CurrentMaterial" & productLevelID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Create Temporary Table If Not Exists CurrentMaterial" & productLevelID & " (MaterialID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Insert INTO CurrentMaterial" & productLevelID & "(MaterialID) Select MaterialID From Materials"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Finds materials that are not in the snapshot taken by SaveCurrentMaterialID and adds a
    ''' MonthlyStockMaterial row for each, using productLevelID as both ProductLevelID and ShopID.
    ''' It then drops the snapshot. If no snapshot table exists on this session, the first select
    ''' throws.
    ''' </summary>
    Public Shared Function InsertNewMaterialIntoMonthlyStock(ByVal dbUtil As CDBUtil,  ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal productLevelID As Integer) As Integer

        Dim i As Integer
        Dim sql As String
        Dim dt As DataTable
        Dim strMaterialID As String

        sql = "Select MaterialID From CurrentMaterial" & productLevelID
        dt = dbUtil.List(sql, objCnn, objTrans)
        strMaterialID = ""
        For i = 0 To dt.Rows.Count - 1
            strMaterialID = strMaterialID & dt.Rows(i).Item("MaterialID") & ", "
        Next
        ' An empty snapshot becomes "(-1)" so the NOT IN clause stays valid. For example, snapshot
        ' {1, 2} against Materials {1, 2, 5} inserts only material 5.
        If strMaterialID = "" Then
            strMaterialID = " (-1) "
        Else
            strMaterialID = "(" & Mid(strMaterialID, 1, Len(strMaterialID) - 2) & ")"
        End If

        sql = "Select MaterialID From Materials Where MaterialID NOT IN " & strMaterialID
        dt = dbUtil.List(sql, objCnn, objTrans)

        For i = 0 To dt.Rows.Count - 1
            ' A failing insert for one material is ignored and the loop moves on to the next.
            Try
                sql = "Insert INTO MonthlyStockMaterial(ProductLevelID, ShopID, MaterialID) VALUES(" & productLevelID & ", " & productLevelID & ", " & dt.Rows(i).Item("MaterialID") & ")"
                dbUtil.sqlExecute(sql, objCnn, objTrans)
            Catch ex As Exception

            End Try
        Next

        sql = "Drop Temporary Table If Exists CurrentMaterial" & productLevelID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Drops the per-shop temporary tables NotUpdateDocument&lt;fromShopID&gt; and
    ''' CheckUpdateDocument&lt;fromShopID&gt;. IF EXISTS lets it run even when they were never
    ''' created.
    ''' </summary>
    Public Shared Function DropNotUpdatedocTempTable(ByVal dbUtil As CDBUtil,  ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal fromShopID As Integer) As Integer

        Dim sql As String

        sql = "Drop Temporary Table If Exists NotUpdateDocument" & fromShopID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Drop Temporary Table If Exists CheckUpdateDocument" & fromShopID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Filters imported documents against the Document table. Any document whose stored UpdateDate
    ''' is the same or newer is removed from both dtDocData and dtDocDetail. The rest get
    ''' TotalDocDetailRecord and an IsUpdateDocDetail flag, and detail rows are removed for
    ''' documents left flagged 0. Rows are removed with AcceptChanges, so they vanish instead of
    ''' staying in the Deleted state. The work uses two per-shop temporary tables that are dropped
    ''' at the end.
    ''' </summary>
    Public Shared Sub CheckAndRemoveDocumentThatNotToBeUpdateAndSetColumnForImportData(ByVal dbUtil As CDBUtil,  ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtDocData As DataTable, ByRef dtDocDetail As DataTable, ByVal fromShopID As Integer)

        ' With no header rows no detail row can belong to a kept document, so the details are
        ' cleared and no temporary table is created.
        If dtDocData.Rows.Count = 0 Then
            dtDocDetail.Rows.Clear()
            Exit Sub
        End If

        Dim sql As String
        ' The work tables are TEMPORARY and get their index in the CREATE, since DDL on an
        ' ordinary table, and ALTER TABLE even on a temporary one, commits objTrans.
        sql = "Drop Temporary Table If Exists CheckUpdateDocument" & fromShopID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Create Temporary Table If NOT Exists CheckUpdateDocument" & fromShopID & "  (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentType int NOT NULL, UpdateDate datetime NULL, INDEX DocumentIndex (DocumentID, ShopID)) "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Drop Temporary Table If Exists CheckUpdateDocumentInDB" & fromShopID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Create Temporary Table If NOT Exists CheckUpdateDocumentInDB" & fromShopID & "  (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentType int NOT NULL, UpdateDate datetime NULL, INDEX DocumentIndex (DocumentID, ShopID)) "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        Dim sqlInsertData As New System.Text.StringBuilder
        Dim i As Integer
        Dim isFlushBatch As Boolean
        Dim countRecords As Integer
        Dim strUpdateDate As String
        ' The loop runs one step past the last row so that the final partial batch is flushed. A
        ' batch is also flushed once 5000 rows are pending. For example, 12000 rows flush 5000 at
        ' i=5000, 5000 at i=10000 and 2000 at i=12000.
        For i = 0 To dtDocData.Rows.Count
            If i = dtDocData.Rows.Count Then
                isFlushBatch = True
            ElseIf countRecords >= 5000 Then
                isFlushBatch = True
            Else
                isFlushBatch = False
            End If

            If isFlushBatch = True Then
                sql = sqlInsertData.ToString
                ' Mid removes the ", " left after the last appended tuple before the statement is
                ' closed with ";".
                sql = "Insert INTO CheckUpdateDocument" & fromShopID & "(DocumentID, ShopID, DocumentType, UpdateDate) VALUES" & Mid(sql, 1, Len(sql) - 2) & ";"
                dbUtil.sqlExecute(sql, objCnn, objTrans)

                sqlInsertData = New System.Text.StringBuilder
                countRecords = 0
            End If
            If i = dtDocData.Rows.Count Then
                Exit For
            End If

            ' Null dates are sent as SQL NULL. A NULL on either side makes the >= test below
            ' false, so such documents are never treated as already up to date.
            If IsDBNull(dtDocData.Rows(i).Item("UpdateDate")) = False Then
                strUpdateDate = FormatDateTimeForMySQL(dtDocData.Rows(i).Item("UpdateDate"))
            Else
                strUpdateDate = "NULL"
            End If

            sql = "(" & dtDocData.Rows(i).Item("DocumentID") & ", " & dtDocData.Rows(i).Item("ShopID") & "," & dtDocData.Rows(i).Item("DocumentTypeID") & ", " & strUpdateDate & "), "
            sqlInsertData.Append(sql)

            countRecords = countRecords + 1
        Next

        ' Copies the database's current copy of each incoming document, matched on DocumentID and
        ' ShopID, so the later queries compare only against those rows.
        sql = "Insert INTO CheckUpdateDocumentInDB" & fromShopID & "(DocumentID, ShopID, DocumentType, UpdateDate) " & _
                                        "Select d.DocumentID, d.ShopID, d.DocumentTypeID, d.UpdateDate From Document d, CheckUpdateDocument" & fromShopID & " nd " & _
                                        "Where d.DocumentID = nd.DocumentID AND d.ShopID = nd.ShopID "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        Dim dt As DataTable
        Dim dr() As DataRow
        Dim j As Integer

        ' Documents whose database copy is as new or newer are dropped along with all their detail
        ' rows. For example, stored 10:00 against incoming 09:30 is dropped, while incoming 10:30
        ' is kept.
        sql = "Select d.DocumentID, d.ShopID From CheckUpdateDocumentInDB" & fromShopID & " d, CheckUpdateDocument" & fromShopID & " nd " & _
               "Where d.DocumentID = nd.DocumentID AND d.ShopID = nd.ShopID AND  d.UpdateDate >= nd.UpdateDate "
        dt = dbUtil.List(sql, objCnn, objTrans)
        For i = 0 To dt.Rows.Count - 1
            dr = dtDocData.Select("DocumentID = " & dt.Rows(i).Item("DocumentID") & " AND ShopID = " & dt.Rows(i).Item("ShopID"))
            For j = 0 To dr.Length - 1
                dr(j).Delete()
            Next
            ' AcceptChanges after each removal makes later Select calls and row indexes see only
            ' the remaining rows.
            dtDocData.AcceptChanges()

            dr = dtDocDetail.Select("DocumentID = " & dt.Rows(i).Item("DocumentID") & " AND ShopID = " & dt.Rows(i).Item("ShopID"))
            For j = 0 To dr.Length - 1
                dr(j).Delete()
            Next
            dtDocDetail.AcceptChanges()

        Next

        ' An existing IsUpdateDocDetail column keeps its incoming values, and only nulls are set
        ' to 1 below. TotalDocDetailRecord is added unconditionally, so Columns.Add throws if the
        ' table already has that column.
        If dtDocData.Columns.Contains("IsUpdateDocDetail") = False Then
            dtDocData.Columns.Add("IsUpdateDocDetail", System.Type.GetType("System.Int32"))
        End If
        dtDocData.Columns.Add("TotalDocDetailRecord", System.Type.GetType("System.Int32"))
        ' If every document was filtered out, the flag passes are skipped and the method goes
        ' straight to dropping the temporary tables.
        If dtDocData.Rows.Count = 0 Then
            GoTo StepDropTable
        End If
        For i = 0 To dtDocData.Rows.Count - 1
            If dtDocDetail.Rows.Count = 0 Then
                countRecords = 0
            Else
                ' Counts the detail rows still left for this document after the filtering above.
                dr = dtDocDetail.Select("DocumentID = " & dtDocData.Rows(i).Item("DocumentID") & " AND ShopID = " & dtDocData.Rows(i).Item("ShopID"))
                countRecords = dr.Length
            End If
            dtDocData.Rows(i).Item("TotalDocDetailRecord") = countRecords
            If IsDBNull(dtDocData.Rows(i).Item("IsUpdateDocDetail")) Then
                dtDocData.Rows(i).Item("IsUpdateDocDetail") = 1
            End If
        Next

        ' Documents with no stored copy are new, so they always get their detail imported.
        sql = "Select nd.DocumentID, nd.ShopID From CheckUpdateDocument" & fromShopID & " nd LEFT OUTER JOIN CheckUpdateDocumentInDB" & fromShopID & " d  ON d.DocumentID = nd.DocumentID AND d.ShopID = nd.ShopID " & _
                "Where d.DocumentID IS NULL "
        dt = dbUtil.List(sql, objCnn, objTrans)
        For i = 0 To dt.Rows.Count - 1
            dr = dtDocData.Select("DocumentID = " & dt.Rows(i).Item("DocumentID") & " AND ShopID = " & dt.Rows(i).Item("ShopID"))
            For j = 0 To dr.Length - 1
                dr(j)("IsUpdateDocDetail") = 1
            Next
        Next

        ' Collects the sale and void document types from PaymentTypeMaterialDocument. Documents of
        ' these types, or of the fixed types appended below, always get their detail updated. For
        ' example, a row (3, 4) produces "3, 4,  20, 21, 60, 62 ".
        Dim strSaleVoidDocumentType As String = ""
        sql = "Select SaleDocumentTypeID, VoidDocumentTypeID From PaymentTypeMaterialDocument "
        dt = dbUtil.List(sql, objCnn, objTrans)
        For i = 0 To dt.Rows.Count - 1
            strSaleVoidDocumentType = strSaleVoidDocumentType & dt.Rows(i).Item("SaleDocumentTypeID") & ", " & dt.Rows(i).Item("VoidDocumentTypeID") & ", "
        Next
        ' The fixed IDs also absorb the trailing ", " and keep the IN list valid when the query
        ' returns no rows.
        strSaleVoidDocumentType = strSaleVoidDocumentType & " 20, 21, 60, 62 "

        sql = "Select DocumentID, ShopID From CheckUpdateDocument" & fromShopID & " Where DocumentType IN (" & strSaleVoidDocumentType & ") "
        dt = dbUtil.List(sql, objCnn, objTrans)
        For i = 0 To dt.Rows.Count - 1
            dr = dtDocData.Select("DocumentID = " & dt.Rows(i).Item("DocumentID") & " AND ShopID = " & dt.Rows(i).Item("ShopID"))
            For j = 0 To dr.Length - 1
                dr(j)("IsUpdateDocDetail") = 1
            Next
        Next

        ' Only documents still flagged 0 lose their detail rows. These are ones that arrived with
        ' 0 and were not matched by any rule above, and their header row stays in dtDocData.
        For i = 0 To dtDocData.Rows.Count - 1
            If dtDocData.Rows(i).Item("IsUpdateDocDetail") = 0 Then
                dr = dtDocDetail.Select("DocumentID = " & dtDocData.Rows(i).Item("DocumentID") & " AND ShopID = " & dtDocData.Rows(i).Item("ShopID"))
                For j = 0 To dr.Length - 1
                    dr(j).Delete()
                Next
                dtDocDetail.AcceptChanges()
            End If
        Next

' Both the normal path and the early jump end here, so the two temporary tables are dropped
' whenever the method finishes without an error.
StepDropTable:
        sql = "Drop Temporary Table If Exists CheckUpdateDocumentInDB" & fromShopID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Drop Temporary Table If Exists CheckUpdateDocument" & fromShopID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)


    End Sub


End Class
