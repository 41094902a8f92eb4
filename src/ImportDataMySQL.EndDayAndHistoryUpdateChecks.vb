' Filters imported end-of-day, document, prepaid card history and reward point history rows
' against what the MySQL database already holds, and replaces transfer batch log rows. Each check
' loads the incoming keys and timestamps into TEMPORARY tables on the caller's connection and
' transaction, joins them with the stored table, and removes from the incoming DataTable every row
' whose stored copy is at least as recent. The document check takes two calls in order on the same
' connection: CheckDocumentDataThatNotToBeUpdateOld fills NotUpdateDocument<shop>, and
' DeleteDocumentDataThatNotToBeUpdateInDataTable reads it, since a MySQL temporary table is
' visible only to its own session.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports AMS.Profile
Imports pRoMiSe_SHA1.pRoMiSe_SHA1_Class.clsSHA1
Imports pRoMiSeUpdateVersionControl.UpdateVersionControlMySql
Imports pRoMiSeUpdateVersionControl.UpdateVersionControlMSSQL

Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports System.Data.SqlClient
Imports pRoMiSe_ManageData_Additional_Class

Partial Public Class ImportDataMySQL

    ''' <summary>
    ''' Removes from dtEndDayDetail each row whose (SessionDate, ProductLevelID) already exists in
    ''' SessionEndDayDetail and should not be overwritten. An incoming IsEndDay = 0 row that matches
    ''' a stored row is always dropped. When both rows are end-day rows, the incoming one is dropped
    ''' unless it has a later time: stored 22:00 with incoming 21:00 is dropped, but incoming 23:00
    ''' is kept. Rows with no stored match are always kept.
    ''' </summary>
    Public Shared Sub CheckAndRemoveSessionEndDayDetailThatNotToBeUpdate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtEndDayDetail As DataTable, ByVal fromShopID As Integer)
        ' Returning here also keeps the final flush below from running with an empty builder,
        ' where Len - 2 would give a negative length.
        If dtEndDayDetail.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim strSQL, dateTimeString As String
        Dim insertNewRecord As Boolean
        Dim j As Integer
        Dim dtNotToUpdate As DataTable
        Dim i, x As Integer

        ' These are TEMPORARY tables with their index made in the CREATE, since MySQL commits open
        ' work implicitly on CREATE and DROP of an ordinary table and on any ALTER TABLE. The name
        ' is per shop only.
        strSQL = "Drop Temporary Table If Exists CheckUpdateSessionEndDay" & fromShopID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If NOT Exists CheckUpdateSessionEndDay" & fromShopID & "  " & _
        "(SessionDate Date, ProductLevelID int NOT NULL, IsEndDay tinyint NOT NULL, EndDayDateTime datetime NULL, INDEX EndDayIndex (SessionDate, ProductLevelID)) "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Drop Temporary Table If Exists CheckUpdateSessionEndDayInDB" & fromShopID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If NOT Exists CheckUpdateSessionEndDayInDB" & fromShopID & "  " & _
        "(SessionDate Date, ProductLevelID int NOT NULL, IsEndDay tinyint NOT NULL, EndDayDateTime datetime NULL, INDEX EndDayIndex (SessionDate, ProductLevelID)) "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Dim sql As New System.Text.StringBuilder
        Dim cmd As New MySqlCommand()

        ' The loop runs one step past the last row, and that extra step only flushes what is still
        ' buffered. A flush happens once 5000 tuples are buffered, so 12000 rows go out as inserts
        ' of 5000, 5000 and 2000.
        For i = 0 To dtEndDayDetail.Rows.Count
            If i = dtEndDayDetail.Rows.Count Then
                insertNewRecord = True
            ElseIf j >= 5000 Then
                insertNewRecord = True
            Else
                insertNewRecord = False
            End If

            If insertNewRecord Then
                strSQL = sql.ToString
                ' Every tuple ends with ", ", and Mid$ cuts those last two characters so the
                ' VALUES list ends cleanly.
                strSQL = "Insert INTO CheckUpdateSessionEndDay" & fromShopID & "(SessionDate, ProductLevelID, IsEndDay, EndDayDateTime) VALUES" & _
                Mid$(strSQL, 1, Len(strSQL) - 2) & ";"
                cmd.CommandText = strSQL
                cmd.Connection = objCnn
                cmd.Transaction = objTrans
                cmd.ExecuteNonQuery()
                ' A new builder and command are needed because j restarts at 0 and the parameter
                ' names @ProductLevelID0, @IsEndDay0 and so on would otherwise clash with ones
                ' already added.
                sql = New System.Text.StringBuilder
                cmd = New MySqlCommand()
                j = 0
            End If

            If i = dtEndDayDetail.Rows.Count Then
                Exit For
            End If

            ' Only ProductLevelID and IsEndDay go in as parameters. Both dates are formatted into
            ' the SQL text, so a null EndDayDateTime must become the literal NULL.
            If Not IsDBNull(dtEndDayDetail.Rows(i)("EndDayDateTime")) Then
                dateTimeString = FormatDateTimeForMySQL(dtEndDayDetail.Rows(i)("EndDayDateTime"))
            Else
                dateTimeString = "NULL"
            End If

            strSQL = "(" & FormatDateForMySQL(dtEndDayDetail.Rows(i)("SessionDate")) & ", " & _
            "@ProductLevelID" & j & ",@IsEndDay" & j & _
            ", " & dateTimeString & "), "
            cmd.Parameters.AddWithValue("@ProductLevelID" & j, dtEndDayDetail.Rows(i)("ProductLevelID"))
            cmd.Parameters.AddWithValue("@IsEndDay" & j, dtEndDayDetail.Rows(i)("IsEndDay"))
            sql.Append(strSQL)

            j += 1
        Next

        ' Copies the stored rows whose keys match the incoming batch into the second temporary
        ' table, so the comparison below joins two small indexed tables.
        strSQL = "Insert INTO CheckUpdateSessionEndDayInDB" & fromShopID & "(SessionDate, ProductLevelID, IsEndDay, EndDayDateTime) " & _
                 "Select s.SessionDate, s.ProductLevelID, s.IsEndDay, s.EndDayDateTime From SessionEndDayDetail s, CheckUpdateSessionEndDay" & fromShopID & " sd " & _
                 "Where s.SessionDate = sd.SessionDate AND s.ProductLevelID = sd.ProductLevelID "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        ' A null EndDayDateTime on either side makes the >= test unknown. Such a pair is therefore
        ' dropped only when the incoming IsEndDay is 0.
        strSQL = "Select s.SessionDate, s.ProductLevelID From CheckUpdateSessionEndDayInDB" & fromShopID & " s, CheckUpdateSessionEndDay" & fromShopID & " sd " & _
                 "Where s.SessionDate = sd.SessionDate AND s.ProductLevelID = sd.ProductLevelID " & _
                 "AND " & _
                 " ((sd.IsEndDay = 0) OR (s.IsEndDay = 1 AND sd.IsEndDay = 1 AND s.EndDayDateTime >= sd.EndDayDateTime)) "
        dtNotToUpdate = dbUtil.List(strSQL, objCnn, objTrans)

        ' For each result row, the inner loop removes only the first row with that key. Exit For
        ' is needed because RemoveAt shifts every later index down by one.
        For i = 0 To dtNotToUpdate.Rows.Count - 1
            For x = 0 To dtEndDayDetail.Rows.Count - 1
                If dtEndDayDetail.Rows(x)("SessionDate") = dtNotToUpdate.Rows(i)("SessionDate") And _
                    dtEndDayDetail.Rows(x)("ProductLevelID") = dtNotToUpdate.Rows(i)("ProductLevelID") Then
                    dtEndDayDetail.Rows.RemoveAt(x)
                    Exit For
                End If
            Next
            ' AcceptChanges also marks every remaining row Unchanged, which matters to any later
            ' step that looks at RowState.
            dtEndDayDetail.AcceptChanges()
        Next

        ' Both tables are dropped here and also at the start, so calling this again on the same
        ' connection always starts from empty tables.
        strSQL = "Drop Temporary Table If Exists CheckUpdateSessionEndDayInDB" & fromShopID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Drop Temporary Table If Exists CheckUpdateSessionEndDay" & fromShopID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Sub

    ''' <summary>
    ''' For each row in dtTransferBatchData, deletes the existing TransferDataLogBatchDetail rows
    ''' and TransferDataLogBatchFileDetail rows for its BatchID and ShopID. It then inserts the
    ''' whole table into TransferDataLogBatchDetail in one call. It returns 0 when it completes, and
    ''' any failure is raised back to the caller, whose transaction holds the deletes.
    ''' </summary>
    Public Shared Function DeleteAllTransferDataBatchTableAndAddDataToDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtTransferBatchData As DataTable, ByVal isWriteSQLLog As Boolean, ByVal xmlFileName As String) As Integer
        Dim i As Integer, strSQL As String
        Dim cmd As MySqlCommand

        Try
            For i = 0 To dtTransferBatchData.Rows.Count - 1
                strSQL = "Delete From TransferDataLogBatchDetail Where BatchID = @BatchID AND ShopID = @ShopID"
                If isWriteSQLLog Then
                    ' Only the first of the two deletes is written to the SQL log.
                    WriteSQLStatementLogFile(xmlFileName, "Delete All Data In TransferDataLogBatchDetail ", strSQL)
                End If
                cmd = New MySqlCommand(strSQL, objCnn, objTrans)
                cmd.Parameters.AddWithValue("@BatchID", dtTransferBatchData.Rows(i)("BatchID"))
                cmd.Parameters.AddWithValue("@ShopID", dtTransferBatchData.Rows(i)("ShopID"))
                cmd.ExecuteNonQuery()

                ' In the file detail table the shop is matched through BatchShopID rather than
                ' ShopID.
                strSQL = "Delete From TransferDataLogBatchFileDetail Where BatchID = @BatchID AND BatchShopID = @ShopID"
                cmd = New MySqlCommand(strSQL, objCnn, objTrans)
                cmd.Parameters.AddWithValue("@BatchID", dtTransferBatchData.Rows(i)("BatchID"))
                cmd.Parameters.AddWithValue("@ShopID", dtTransferBatchData.Rows(i)("ShopID"))
                cmd.ExecuteNonQuery()

            Next
            ' The insert runs after all deletes, so a batch listed twice in the input still gets
            ' all of its rows. TransferDataLogBatchFileDetail is only cleared here, not refilled.
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtTransferBatchData, "TransferDataLogBatchDetail", isWriteSQLLog, xmlFileName)
        Catch ex As Exception
            Throw ex
        End Try

        Return 0

    End Function


    ''' <summary>
    ''' Stores each incoming document's key and UpdateDate, one INSERT per row, then writes into
    ''' NotUpdateDocument&lt;shop&gt; those documents whose stored UpdateDate is at or after the
    ''' incoming one. The DocumentTypeID column of the input is stored as DocumentType. With an
    ''' empty input it returns after the loop, leaving CheckUpdateDocument in place and
    ''' NotUpdateDocument neither created nor refreshed.
    ''' </summary>
    Public Shared Sub CheckDocumentDataThatNotToBeUpdateOld(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtDocData As DataTable, ByVal fromShopID As Integer)
        Dim strSQL, dateTimeString As String
        Dim haveNotUpdateDoc As Boolean
        Dim i As Integer

        strSQL = "Drop Temporary Table If Exists CheckUpdateDocument" & fromShopID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If NOT Exists CheckUpdateDocument" & fromShopID & "  " & _
        "(DocumentID int NOT NULL, ShopID int NOT NULL, DocumentType int NOT NULL, UpdateDate datetime NULL) "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        ' This flag becomes True as soon as one row has been inserted, so it records only whether
        ' the input had any rows.
        haveNotUpdateDoc = False

        For i = 0 To dtDocData.Rows.Count - 1
            If Not IsDBNull(dtDocData.Rows(i)("UpdateDate")) Then
                dateTimeString = FormatDateTimeForMySQL(dtDocData.Rows(i)("UpdateDate"))
            Else
                dateTimeString = "NULL"
            End If

            strSQL = "Insert INTO CheckUpdateDocument" & fromShopID & _
            "(DocumentID, ShopID, DocumentType, UpdateDate) " & _
            "VALUES(@DocumentID, @ShopID, @DocumentTypeID, " & dateTimeString & ")"
            Dim cmd As New MySqlCommand(strSQL, objCnn, objTrans)
            cmd.Parameters.AddWithValue("@DocumentID", dtDocData.Rows(i)("DocumentID"))
            cmd.Parameters.AddWithValue("@ShopID", dtDocData.Rows(i)("ShopID"))
            cmd.Parameters.AddWithValue("@DocumentTypeID", dtDocData.Rows(i)("DocumentTypeID"))
            cmd.ExecuteNonQuery()

            haveNotUpdateDoc = True
        Next

        If haveNotUpdateDoc = False Then
            Exit Sub
        End If

        strSQL = "Drop Temporary Table If Exists NotUpdateDocument" & fromShopID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If NOT Exists NotUpdateDocument" & fromShopID & "  " & _
        "(DocumentID int NOT NULL, ShopID int NOT NULL) "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        ' A null UpdateDate on either side never satisfies >=, so such a document is never listed
        ' as not to be updated.
        strSQL = "Insert INTO NotUpdateDocument" & fromShopID & " " & _
                 "Select d.DocumentID, d.ShopID From Document d, CheckUpdateDocument" & fromShopID & " nd " & _
                 "Where d.DocumentID = nd.DocumentID AND d.ShopID = nd.ShopID AND  d.UpdateDate >= nd.UpdateDate "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        ' NotUpdateDocument is left in place on purpose, because
        ' DeleteDocumentDataThatNotToBeUpdateInDataTable reads it next on this session.
        strSQL = "Drop Temporary Table If Exists CheckUpdateDocument" & fromShopID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Sub

    ''' <summary>
    ''' Reads NotUpdateDocument&lt;shop&gt;, which the previous check filled, and deletes from
    ''' dtDocData every row with the same DocumentID and ShopID. All matches are removed, not just
    ''' the first: if NotUpdateDocument lists (5, 2) and dtDocData has two rows for document 5 in
    ''' shop 2, both go.
    ''' </summary>
    Public Shared Sub DeleteDocumentDataThatNotToBeUpdateInDataTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByRef dtDocData As DataTable, ByVal fromShopID As Integer)
        Dim notUpdateDocTable As DataTable
        Dim i, x As Integer
        Dim strQuery As String
        Dim dr() As DataRow

        strQuery = "Select DocumentID, ShopID From NotUpdateDocument" & fromShopID & " Order by ShopID, DocumentID "
        notUpdateDocTable = dbUtil.List(strQuery, objCnn, objTrans)

        If notUpdateDocTable.Rows.Count = 0 Then
            Exit Sub
        End If

        For i = 0 To notUpdateDocTable.Rows.Count - 1
            ' The IDs are joined into the filter unquoted, which relies on both columns being
            ' numeric.
            dr = dtDocData.Select("DocumentID = " & notUpdateDocTable.Rows(i)("DocumentID") & " AND ShopID = " & notUpdateDocTable.Rows(i)("ShopID"))

            For x = 0 To dr.Length - 1
                dr(x).Delete()
            Next
            ' Delete() only marks a row as Deleted. AcceptChanges detaches it, so the caller's
            ' table really loses it.
            dtDocData.AcceptChanges()
        Next

    End Sub

    ''' <summary>
    ''' Removes from dtPrepaidHistory each row already in PrepaidCardHistory whose incoming
    ''' HistoryDateTime is not later than the stored one, or is null. Example: stored 10:00 with
    ''' incoming 09:00 or 10:00 is removed, while incoming 11:00 is kept. A stored null time matches
    ''' only a null incoming time. The DataTable is passed ByVal, but it is a reference, so the rows
    ''' are removed from the caller's table.
    ''' </summary>
    Public Shared Sub CheckAndRemovePrepaidCardHistoryDataThatNotToBeUpdate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtPrepaidHistory As DataTable, ByVal fromShopID As Integer)
        Dim strSQL, dateTimeString As String
        Dim insertNewRecord As Boolean
        Dim j As Integer
        Dim dtNotToUpdate As DataTable
        Dim i, x As Integer
        Dim dr() As DataRow
        Dim sql As System.Text.StringBuilder
        Dim tempTableSuffix As String

        ' The suffix joins the shop ID with the server's thread ID for this connection, so two
        ' connections importing the same shop use different table names.
        tempTableSuffix = fromShopID & "_" & objCnn.ServerThread

        If dtPrepaidHistory.Rows.Count = 0 Then
            Exit Sub
        End If

        strSQL = "Drop Temporary Table If Exists UpdatePrepaidHistory" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If NOT Exists UpdatePrepaidHistory" & tempTableSuffix & "  " & _
        "(HistoryID varchar(50) NOT NULL, HistoryComputerID int NOT NULL, HistoryDateTime datetime NULL) "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        sql = New System.Text.StringBuilder
        Dim cmd As New MySqlCommand()

        j = 0
        ' This uses the same flush-on-extra-step loop with batches of exactly 800. For example,
        ' 1700 rows go out as inserts of 800, 800 and 100.
        For i = 0 To dtPrepaidHistory.Rows.Count
            If i = dtPrepaidHistory.Rows.Count Then
                insertNewRecord = True
            ElseIf j = 800 Then
                insertNewRecord = True
            Else
                insertNewRecord = False
            End If

            If insertNewRecord Then
                strSQL = sql.ToString
                strSQL = "Insert INTO UpdatePrepaidHistory" & tempTableSuffix & "(HistoryID, HistoryComputerID, HistoryDateTime) VALUES" & _
                Mid$(strSQL, 1, Len(strSQL) - 2)
                cmd.CommandText = strSQL
                cmd.Connection = objCnn
                cmd.Transaction = objTrans
                cmd.ExecuteNonQuery()
                sql = New System.Text.StringBuilder
                cmd = New MySqlCommand()
                j = 0
            End If

            If i = dtPrepaidHistory.Rows.Count Then
                Exit For
            End If

            If Not IsDBNull(dtPrepaidHistory.Rows(i)("HistoryDateTime")) Then
                strSQL = FormatDateTimeForMySQL(dtPrepaidHistory.Rows(i)("HistoryDateTime"))
            Else
                strSQL = "NULL"
            End If
            dateTimeString = strSQL

            ' HistoryID and HistoryComputerID are parameters, while the time goes into the SQL
            ' text as a formatted literal or NULL.
            sql.Append("(@HistoryID" & j & ", " & _
            "@HistoryComputerID" & j & "," & _
            dateTimeString & "), ")
            cmd.Parameters.AddWithValue("@HistoryID" & j, dtPrepaidHistory.Rows(i)("HistoryID"))
            cmd.Parameters.AddWithValue("@HistoryComputerID" & j, dtPrepaidHistory.Rows(i)("HistoryComputerID"))

            j += 1
        Next

        strSQL = "Select ph.HistoryID, ph.HistoryComputerID From PrepaidCardHistory ph, UpdatePrepaidHistory" & tempTableSuffix & " ur " & _
                 "Where ph.HistoryID = ur.HistoryID AND ph.HistoryComputerID = ur.HistoryComputerID " & _
                 "AND " & _
                 " ((ur.HistoryDateTime <= ph.HistoryDateTime) OR (ur.HistoryDateTime IS NULL)) " & _
                 "Order By HistoryComputerID, HistoryID "
        dtNotToUpdate = dbUtil.List(strSQL, objCnn, objTrans)


        For i = 0 To dtNotToUpdate.Rows.Count - 1
            ' HistoryID is text, so it is passed through ReplaceSuitableStringForSQL and put in
            ' single quotes inside the DataTable filter. HistoryComputerID is joined in unquoted.
            dr = dtPrepaidHistory.Select("HistoryID = '" & ReplaceSuitableStringForSQL(dtNotToUpdate.Rows(i)("HistoryID")) & "' AND " & _
                                        " HistoryComputerID = " & dtNotToUpdate.Rows(i)("HistoryComputerID"))

            For x = 0 To dr.Length - 1
                dr(x).Delete()
            Next
            ' Detaches the rows marked Deleted so that the caller's table no longer holds them.
            dtPrepaidHistory.AcceptChanges()
        Next

        strSQL = "Drop Temporary Table If Exists UpdatePrepaidHistory" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Sub

    ''' <summary>
    ''' Applies the prepaid history check to dtRewardHistory and RewardPointHistory, using the same
    ''' keys, the same 800-row batches and the same rule. A row is removed when its incoming time is
    ''' null or not later than the stored time, so incoming 09:00 against stored 10:00 is removed.
    ''' </summary>
    Public Shared Sub CheckAndRemoveRewardPointHistoryDataThatNotToBeUpdate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtRewardHistory As DataTable, ByVal fromShopID As Integer)
        Dim strSQL, dateTimeString As String
        Dim insertNewRecord As Boolean
        Dim j As Integer
        Dim dtNotToUpdate As DataTable
        Dim i, x As Integer
        Dim dr() As DataRow
        Dim sql As System.Text.StringBuilder
        Dim tempTableSuffix As String

        tempTableSuffix = fromShopID & "_" & objCnn.ServerThread

        If dtRewardHistory.Rows.Count = 0 Then
            Exit Sub
        End If

        strSQL = "Drop Temporary Table If Exists UpdateRewardHistory" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If NOT Exists UpdateRewardHistory" & tempTableSuffix & "  " & _
        "(HistoryID varchar(50) NOT NULL, HistoryComputerID int NOT NULL, HistoryDateTime datetime NULL) "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        sql = New System.Text.StringBuilder
        Dim cmd As New MySqlCommand()

        j = 0
        ' The extra step at i = Count only flushes the last partial batch. An early exit above
        ' keeps this loop from ever flushing an empty batch.
        For i = 0 To dtRewardHistory.Rows.Count
            If i = dtRewardHistory.Rows.Count Then
                insertNewRecord = True
            ElseIf j = 800 Then
                insertNewRecord = True
            Else
                insertNewRecord = False
            End If

            If insertNewRecord Then
                strSQL = sql.ToString
                strSQL = "Insert INTO UpdateRewardHistory" & tempTableSuffix & "(HistoryID, HistoryComputerID, HistoryDateTime) VALUES" & _
                Mid$(strSQL, 1, Len(strSQL) - 2)
                cmd.CommandText = strSQL
                cmd.Connection = objCnn
                cmd.Transaction = objTrans
                cmd.ExecuteNonQuery()
                sql = New System.Text.StringBuilder
                cmd = New MySqlCommand()
                j = 0
            End If

            If i = dtRewardHistory.Rows.Count Then
                Exit For
            End If

            If Not IsDBNull(dtRewardHistory.Rows(i)("HistoryDateTime")) Then
                strSQL = FormatDateTimeForMySQL(dtRewardHistory.Rows(i)("HistoryDateTime"))
            Else
                strSQL = "NULL"
            End If
            dateTimeString = strSQL

            sql.Append("(@HistoryID" & j & ", " & _
            "@HistoryComputerID" & j & "," & _
            dateTimeString & "), ")
            cmd.Parameters.AddWithValue("@HistoryID" & j, dtRewardHistory.Rows(i)("HistoryID"))
            cmd.Parameters.AddWithValue("@HistoryComputerID" & j, dtRewardHistory.Rows(i)("HistoryComputerID"))

            j += 1
        Next

        strSQL = "Select rw.HistoryID, rw.HistoryComputerID From RewardPointHistory rw, UpdateRewardHistory" & tempTableSuffix & " ur " & _
                 "Where rw.HistoryID = ur.HistoryID AND rw.HistoryComputerID = ur.HistoryComputerID " & _
                 "AND " & _
                 " ((ur.HistoryDateTime <= rw.HistoryDateTime) OR (ur.HistoryDateTime IS NULL)) " & _
                 "Order By HistoryComputerID, HistoryID "
        dtNotToUpdate = dbUtil.List(strSQL, objCnn, objTrans)


        For i = 0 To dtNotToUpdate.Rows.Count - 1
            ' The quoted, processed HistoryID and the numeric HistoryComputerID must match
            ' exactly. Every matching row is marked deleted, not just the first.
            dr = dtRewardHistory.Select("HistoryID = '" & ReplaceSuitableStringForSQL(dtNotToUpdate.Rows(i)("HistoryID")) & "' AND " & _
                                        " HistoryComputerID = " & dtNotToUpdate.Rows(i)("HistoryComputerID"))

            For x = 0 To dr.Length - 1
                dr(x).Delete()
            Next
            dtRewardHistory.AcceptChanges()
        Next

        ' Dropped so that a later call on this connection and shop recreates it from empty.
        strSQL = "Drop Temporary Table If Exists UpdateRewardHistory" & tempTableSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Sub

End Class
