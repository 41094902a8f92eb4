Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports System.Windows.Forms

Partial Public Class ExportDataMySQL
    'Export Document to Branch
    Public Shared Function ExportDocumentDataToBranchNew(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsDoc As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal dataType As Integer, ByVal manageDataType As ManageDataTypeMode, ByVal exportDateTime As String) As DataSet
        Dim dtDoc As New DataTable
        Dim dtDocDetail As DataTable
        Dim dtExcept As DataTable
        Dim i As Integer
        Dim lastestDate As Date
        Dim sql, filterBy, docTypeEx As String
        Dim threadID As Integer

        'tim document khong xuat ra chi nhanh tu HO
        sql = "Select * From PaymentTypeMaterialDocument "
        ' Every row of PaymentTypeMaterialDocument adds its SaleDocumentTypeID and
        ' VoidDocumentTypeID to docTypeEx. That list feeds each DocumentTypeID NOT IN clause
        ' below, except in the dataType 28 branch.
        dtExcept = dbUtil.List(sql, objCnn)
        docTypeEx = ""
        ' Each value is followed by ", ". For example, two rows holding 5/6 and 7/8 build "5, 6,
        ' 7, 8, ".
        For i = 0 To dtExcept.Rows.Count - 1
            docTypeEx = docTypeEx & dtExcept.Rows(i)("SaleDocumentTypeID") & ", " & dtExcept.Rows(i)("VoidDocumentTypeID") & ", "
        Next
        ' The fixed " 20,21 " ends the list, so the string never ends in a dangling comma. The NOT
        ' IN list is also never empty, even when the payment table has no rows.
        docTypeEx = docTypeEx & " 20,21 "

        ' dtExcept now holds the except-export rows for documents. The payment rows are no longer
        ' needed because docTypeEx already holds their IDs.
        dtExcept = GetExceptExportDataTable(dbUtil, objCnn, ManageDataMode.ManageDataType.Document)

        ' In AutoExportToHQ mode, selection goes by the AlreadyExport flags instead of UpdateDate.
        ' The date arguments are then not consulted.
        If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
            filterBy = " d.AlreadyExportToHQ = 0 "
        Else
            ' With neither date given, the window starts at the last transfer date recorded for
            ' this shop pair and the document data kind. Rows whose UpdateDate is NULL are always
            ' let through.
            If exportFromDate = "" And exportToDate = "" Then
                lastestDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.Document, manageDataType)
                filterBy = " ((d.UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(lastestDate) & ") Or (d.UpdateDate Is NULL)) "
            Else
                ' Each bound is used only when its string is non-empty. Both strings are pasted
                ' into the SQL verbatim, so callers must pass them already formatted as MySQL date
                ' literals.
                filterBy = ""
                If exportFromDate <> "" Then
                    filterBy = " (d.UpdateDate >= " & exportFromDate & ") "
                End If
                ' When both bounds exist they are joined with AND. For example, from 'A' and to
                ' 'B' give "(( d.UpdateDate >= 'A') AND (d.UpdateDate <= 'B'))".
                If exportToDate <> "" Then
                    If filterBy <> "" Then
                        filterBy = "(" & filterBy & " AND (d.UpdateDate <= " & exportToDate & ")) "
                    Else
                        filterBy = " (d.UpdateDate <= " & exportToDate & ") "
                    End If
                End If
                ' The NULL alternative is wrapped around the whole range. With the example above,
                ' a row with UpdateDate NULL matches as well as one between 'A' and 'B'.
                If filterBy <> "" Then
                    filterBy = " (" & filterBy & " Or (d.UpdateDate Is NULL)) "
                Else
                    filterBy = " (d.UpdateDate Is NULL) "
                End If
            End If
        End If

        ' The MySQL server thread ID of this connection becomes part of the key in the shared
        ' Export_DocumentData table. Exports on other connections for the same shop pair therefore
        ' neither read nor delete these rows.
        threadID = objCnn.ServerThread

        ' Rows left by an earlier run with the same thread and shop pair are cleared first. If the
        ' delete throws, the catch assumes the table is missing and creates it, and the insert
        ' below then fills it.
        sql = "Delete From Export_DocumentData Where ThreadID = " & threadID & " AND FromShopID = " & fromShopID & " AND ToShopID = " & toShopID
        Try
            dbUtil.sqlExecute(sql, objCnn)
        Catch ex As Exception
            CreateTableFor_ExportDocumentData(dbUtil, objCnn)
        End Try

        ' Auto mode picks at most 10 documents. The first part takes documents headed to the
        ' target (ToInvID) that are not yet sent to a branch or are flagged NewSend. The second
        ' part takes documents whose ProductLevelID is the target and that are not yet exported to
        ' HQ. The trailing ORDER BY and LIMIT apply to the whole UNION, so the 10 are the highest
        ' DocumentIDs within ascending ShopID. exportDateTime is pasted as an SQL expression.
        If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
            sql = "Insert INTO Export_DocumentData(ThreadID, FromShopID, ToShopID, DocumentID, ShopID, ExportDateTime) " & _
                  " Select " & threadID & ", " & fromShopID & ", " & toShopID & ", DocumentID, ShopID, " & exportDateTime & _
                  "  From Document d Where ((d.AlreadyExportToBranch = 0) OR (NewSend = 1)) AND " & _
                  " DocumentStatus NOT IN (0,1) AND ToInvID = " & toShopID & " AND " & _
                  " DocumentTypeID NOT IN (" & docTypeEx & ")" & _
                  " UNION " & _
                  " Select " & threadID & ", " & fromShopID & ", " & toShopID & ", DocumentID, ShopID, " & exportDateTime & _
                  " From Document d Where d.AlreadyExportToHQ = 0 AND DocumentTypeID NOT IN (" & docTypeEx & ") AND " & _
                  " DocumentStatus NOT IN (0,1) AND ProductLevelID = " & toShopID & " Order By ShopID, DocumentID DESC Limit 0, 10 "
        Else
            ' For dataType 28, every document in the date window that goes to or belongs to the
            ' target shop is taken. No type exclusion, batch check or NewSend alternative applies.
            Select Case dataType
                Case 28
                    sql = "Insert INTO Export_DocumentData(ThreadID, FromShopID, ToShopID, DocumentID, ShopID, ExportDateTime) " & _
                          " Select " & threadID & ", " & fromShopID & ", " & toShopID & ", DocumentID, ShopID, " & exportDateTime & _
                      "  From Document d Where " & filterBy & _
                      " AND DocumentStatus NOT IN (0,1) AND " & _
                      " ((ToInvID = " & toShopID & ") OR (ProductLevelID = " & toShopID & " )) "

                ' The other data types use four UNION parts: unbatched documents (DocumentBatchID
                ' = 0) and documents whose DocumentBatch row has BatchStatus outside 0 and 1, each
                ' matched once by ToInvID and once by ProductLevelID. NewSend = 1 bypasses the
                ' date window only on the ToInvID parts. UNION removes the duplicate rows a
                ' document produces when it matches two parts.
                Case Else
                    sql = "Insert INTO Export_DocumentData(ThreadID, FromShopID, ToShopID, DocumentID, ShopID, ExportDateTime) " & _
                          " Select " & threadID & ", " & fromShopID & ", " & toShopID & ", d.DocumentID, d.ShopID, " & exportDateTime & _
                          "  From Document d Where ((" & filterBy & ") OR (NewSend = 1)) AND " & _
                          " DocumentStatus NOT IN (0,1) AND ToInvID = " & toShopID & " AND " & _
                          " DocumentTypeID NOT IN (" & docTypeEx & ") AND DocumentBatchID = 0 " & _
                          " UNION " & _
                          " Select " & threadID & ", " & fromShopID & ", " & toShopID & ", d.DocumentID, d.ShopID, " & exportDateTime & _
                          "  From Document d Where " & filterBy & " AND DocumentTypeID NOT IN (" & docTypeEx & ") AND " & _
                          " DocumentStatus NOT IN (0,1) AND ProductLevelID = " & toShopID & " AND " & _
                          " DocumentBatchID = 0 " & _
                          " UNION " & _
                          " Select " & threadID & ", " & fromShopID & ", " & toShopID & ", d.DocumentID, d.ShopID, " & exportDateTime & _
                          "  From Document d, DocumentBatch db Where ((" & filterBy & ") OR (NewSend = 1)) AND " & _
                          " DocumentStatus NOT IN (0,1) AND ToInvID = " & toShopID & " AND " & _
                          " DocumentTypeID NOT IN (" & docTypeEx & ") AND d.DocumentBatchID = db.DocumentBatchID AND " & _
                          " d.DocumentBatchShopID = db.ShopID AND db.BatchStatus NOT IN (0,1) " & _
                          " UNION " & _
                          " Select " & threadID & ", " & fromShopID & ", " & toShopID & ", d.DocumentID, d.ShopID, " & exportDateTime & _
                          " From Document d, DocumentBatch db Where " & filterBy & " AND DocumentTypeID NOT IN (" & docTypeEx & ") AND " & _
                          " DocumentStatus NOT IN (0,1) AND ProductLevelID = " & toShopID & " AND " & _
                          " d.DocumentBatchID = db.DocumentBatchID AND d.DocumentBatchShopID = db.ShopID AND  db.BatchStatus NOT IN (0,1) "
            End Select
        End If

        ' The work table is filled here. Every following select reads documents back by joining on
        ' its (DocumentID, ShopID) keys for this thread and shop pair.
        dbUtil.sqlExecute(sql, objCnn)


        'Select Master
        sql = "Select d.* From Document d, Export_DocumentData ed Where d.DocumentID = ed.DocumentID AND d.ShopID = ed.ShopID" & _
              " AND ed.FromShopID = " & fromShopID & " AND  ed.ToShopID = " & toShopID & " AND ed.ThreadID = " & threadID & " Order by d.ShopID, d.DocumentID "
        ' Headers are read back for the collected keys, ordered by shop and then document.
        dtDoc = dbUtil.List(sql, objCnn)

        ' Only the returned DataTable rows get their flags set to 1, so the receiving side stores
        ' them as already exported. This method writes nothing back to Document. For example, a
        ' row with ProductLevelID = toShopID and a different ToInvID gets AlreadyExportToHQ = 1
        ' only.
        If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
            For i = 0 To dtDoc.Rows.Count - 1
                If dtDoc.Rows(i)("ProductLevelID") = toShopID Then
                    dtDoc.Rows(i)("AlreadyExportToHQ") = 1
                End If
                If dtDoc.Rows(i)("ToInvID") = toShopID Then
                    dtDoc.Rows(i)("AlreadyExportToBranch") = 1
                End If
            Next
        End If

        ' The table names set here are the names the receiver sees. Adding a second table named
        ' "Document" to a dsDoc that already holds one makes Tables.Add throw.
        dtDoc.TableName = "Document"
        dsDoc.Tables.Add(dtDoc)

        'Select Detail
        sql = "Select dd.* From Export_DocumentData d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & _
              " d.FromShopID = " & fromShopID & " AND d.ToShopID = " & toShopID & " AND d.ThreadID = " & threadID & " Order by dd.ShopID, dd.DocumentID, dd.DocDetailID "
        ' Detail lines are fetched for the same keys, ordered by DocDetailID within each document,
        ' so they line up with the header order above.
        dtDocDetail = dbUtil.List(sql, objCnn)
        dtDocDetail.TableName = "DocDetail"
        dsDoc.Tables.Add(dtDocDetail)

        ''Select StockHistory
        sql = "Select sh.* From Export_DocumentData d, StockHistory sh Where d.DocumentID = sh.DocumentID AND d.ShopID = sh.ShopID AND " & _
              " d.FromShopID = " & fromShopID & " AND d.ToShopID = " & toShopID & " AND d.ThreadID = " & threadID & " Order by sh.ShopID, sh.DocumentID, sh.HistoryID "
        sql = "Select sd.* From Export_DocumentData d, StockDetailHistory sd Where d.DocumentID = sd.DocumentID AND d.ShopID = sd.ShopID AND " & _
              " d.FromShopID = " & fromShopID & " AND d.ToShopID = " & toShopID & " AND d.ThreadID = " & threadID & " Order by sd.ShopID, sd.DocumentID, sd.HistoryID, sd.MaterialID "
        ' The work rows for this thread and shop pair are removed before returning, so the shared
        ' table holds nothing from this call afterwards.
        sql = "Delete From Export_DocumentData Where ThreadID = " & threadID & " AND FromShopID = " & fromShopID & " AND  ToShopID = " & toShopID
        dbUtil.sqlExecute(sql, objCnn)

        ' The same DataSet the caller passed in is returned, now with Document and DocDetail
        ' added.
        Return dsDoc
    End Function

    'Export Document to Branch
    Public Shared Function ExportDocumentDataToBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsDoc As DataSet, ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal dataType As Integer, ByVal manageDataType As ManageDataTypeMode, ByVal exportDataFromAlreadyExportBit As Boolean) As DataSet
        ' This builds the same selection as ExportDocumentDataToBranchNew, but it stages keys in a
        ' per-shop-pair table that is dropped and recreated each call instead of the shared
        ' thread-keyed table. Flag mode can also be requested by the caller here.
        Dim dtDoc As New DataTable
        Dim dtDocDetail, dtStockHistory, dtExcept As DataTable
        Dim i As Integer
        Dim lastestDate As Date
        Dim sql, filterBy, docTypeEx As String
        Dim tempTableSuffix As String
        Dim blnExportFromAlreadyExportBit As Boolean

        ' The staging table name ends with the shop pair; for example, shops 3 and 12 use
        ' ExportDocumentTemp3_12. Different pairs never collide, while two concurrent runs for the
        ' same pair would share one table.
        tempTableSuffix = CStr(fromShopID) & "_" & CStr(toShopID)

        'tim document khong xuat ra chi nhanh tu HO
        sql = "Select * From PaymentTypeMaterialDocument "
        ' This collects the sale and void document type IDs to exclude, in the same way and with
        ' the same trailing " 20,21 " as the method above.
        dtExcept = dbUtil.List(sql, objCnn)
        docTypeEx = ""
        For i = 0 To dtExcept.Rows.Count - 1
            docTypeEx = docTypeEx & dtExcept.Rows(i)("SaleDocumentTypeID") & ", " & dtExcept.Rows(i)("VoidDocumentTypeID") & ", "
        Next
        docTypeEx = docTypeEx & " 20,21 "

        ' dtExcept is reloaded with the except-export rows for documents once the payment rows
        ' have been turned into docTypeEx.
        dtExcept = GetExceptExportDataTable(dbUtil, objCnn, ManageDataMode.ManageDataType.Document)

        ' AutoExportToHQ always forces the flag-based selection. Any other mode uses it only when
        ' exportDataFromAlreadyExportBit is True.
        Select Case manageDataType
            Case ManageDataTypeMode.AutoExportToHQ
                blnExportFromAlreadyExportBit = True
            Case Else
                blnExportFromAlreadyExportBit = exportDataFromAlreadyExportBit
        End Select

        ' In flag mode the dates are ignored. Otherwise the UpdateDate window is built exactly as
        ' in ExportDocumentDataToBranchNew, NULL dates included.
        If blnExportFromAlreadyExportBit = True Then
            filterBy = " d.AlreadyExportToHQ = 0 "
        Else
            If exportFromDate = "" And exportToDate = "" Then
                lastestDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.Document, manageDataType)
                filterBy = " ((d.UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(lastestDate) & ") Or (d.UpdateDate Is NULL)) "
            Else
                filterBy = ""
                If exportFromDate <> "" Then
                    filterBy = " (d.UpdateDate >= " & exportFromDate & ") "
                End If
                If exportToDate <> "" Then
                    If filterBy <> "" Then
                        filterBy = "(" & filterBy & " AND (d.UpdateDate <= " & exportToDate & ")) "
                    Else
                        filterBy = " (d.UpdateDate <= " & exportToDate & ") "
                    End If
                End If
                If filterBy <> "" Then
                    filterBy = " (" & filterBy & " Or (d.UpdateDate Is NULL)) "
                Else
                    filterBy = " (d.UpdateDate Is NULL) "
                End If
            End If
        End If

        ' The table is dropped before creation so that no rows from an earlier run for this pair
        ' remain. The Create's If Not Exists then always creates a fresh, empty table.
        sql = "Drop Table If Exists ExportDocumentTemp" & tempTableSuffix & ";"
        dbUtil.sqlExecute(sql, objCnn)
        sql = "Create Table If Not Exists ExportDocumentTemp" & tempTableSuffix & _
              " (DocumentID int Not Null, ShopID int Not Null, DocumentDate date NULL, UpdateDate datetime NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' Flag mode takes documents whose ToInvID is the target and AlreadyExportToBranch is 0,
        ' plus documents whose ProductLevelID is the target and AlreadyExportToHQ is 0. Unlike the
        ' auto branch of ExportDocumentDataToBranchNew, NewSend is not considered. The whole UNION
        ' is capped at 10 rows, newest UpdateDate first.
        If blnExportFromAlreadyExportBit = True Then
            sql = "Insert INTO ExportDocumentTemp" & tempTableSuffix & _
                  "(DocumentID,ShopID,DocumentDate,UpdateDate) " & _
                  " Select DocumentID, ShopID, DocumentDate, UpdateDate From Document d Where d.AlreadyExportToBranch = 0 AND DocumentStatus NOT IN (0,1) AND" & _
                  " ToInvID = " & toShopID & " AND " & _
                  " DocumentTypeID NOT IN (" & docTypeEx & ") " & _
                  " UNION " & _
                  " Select DocumentID, ShopID, DocumentDate, UpdateDate From Document d Where d.AlreadyExportToHQ = 0 AND DocumentTypeID NOT IN (" & docTypeEx & ") AND " & _
                  " DocumentStatus NOT IN (0,1) AND ProductLevelID = " & toShopID & " Order By UpdateDate DESC, DocumentDate, ShopID, DocumentID Limit 0, 10 "
        Else
            ' dataType 28 takes every in-window document going to or belonging to the target, with
            ' no type exclusion and no batch check.
            Select Case dataType
                Case 28
                    sql = "Insert INTO ExportDocumentTemp" & tempTableSuffix & "(DocumentID, ShopID, DocumentDate, UpdateDate) " & _
                          " Select DocumentID, ShopID, DocumentDate, UpdateDate From Document d Where " & filterBy & " AND DocumentStatus NOT IN (0,1) AND " & _
                          " ((ToInvID = " & toShopID & ") OR (ProductLevelID = " & toShopID & " )) "

                Case Else
                    ' These are the same four UNION parts as in ExportDocumentDataToBranchNew:
                    ' unbatched documents and documents in batches whose BatchStatus is not 0 or
                    ' 1, matched by ToInvID (with the NewSend bypass) and by ProductLevelID.
                    sql = "Insert INTO ExportDocumentTemp" & tempTableSuffix & "(DocumentID, ShopID, DocumentDate, UpdateDate) " & _
                          "Select DocumentID, ShopID, DocumentDate, UpdateDate From Document d Where ((" & filterBy & ") OR (NewSend = 1)) AND " & _
                          " DocumentStatus NOT IN (0,1) AND ToInvID = " & toShopID & " AND " & _
                          " DocumentTypeID NOT IN (" & docTypeEx & ") AND" & _
                          " DocumentBatchID = 0 " & _
                          " UNION " & _
                          " Select DocumentID, ShopID, DocumentDate, UpdateDate From Document d Where " & filterBy & " AND DocumentTypeID NOT IN (" & docTypeEx & ") AND " & _
                          " DocumentStatus NOT IN (0,1) AND ProductLevelID = " & toShopID & " AND " & _
                          " DocumentBatchID = 0 " & _
                          " UNION " & _
                          " Select d.DocumentID, d.ShopID, d.DocumentDate, d.UpdateDate From Document d, DocumentBatch db Where ((" & filterBy & ") OR (NewSend = 1)) AND " & _
                          " DocumentStatus NOT IN (0,1) AND ToInvID = " & toShopID & " AND " & _
                          " DocumentTypeID NOT IN (" & docTypeEx & ") AND" & _
                          " d.DocumentBatchID = db.DocumentBatchID AND " & _
                          " d.DocumentBatchShopID = db.ShopID AND" & _
                          " db.BatchStatus NOT IN (0,1) " & _
                          " UNION " & _
                          " Select d.DocumentID, d.ShopID, d.DocumentDate, d.UpdateDate From Document d, DocumentBatch db Where " & filterBy & " AND DocumentTypeID NOT IN (" & docTypeEx & ") AND " & _
                          " DocumentStatus NOT IN (0,1) AND ProductLevelID = " & toShopID & " AND " & _
                          " d.DocumentBatchID = db.DocumentBatchID AND d.DocumentBatchShopID = db.ShopID AND " & _
                          " db.BatchStatus NOT IN (0,1) "
            End Select
        End If

        ' The staging table now holds the keys that the three reads below join against.
        dbUtil.sqlExecute(sql, objCnn)


        'Select Master
        sql = "Select d.* From Document d, ExportDocumentTemp" & tempTableSuffix & " ed Where d.DocumentID = ed.DocumentID AND d.ShopID = ed.ShopID Order by d.ShopID, d.DocumentID "
        ' Headers are read for the staged keys, ordered by shop and document.
        dtDoc = dbUtil.List(sql, objCnn)

        ' In flag mode the returned rows are marked exported for the side that matched the target.
        ' For example, a document with ToInvID = toShopID gets AlreadyExportToBranch = 1 in dtDoc
        ' only, not in the database.
        If blnExportFromAlreadyExportBit = True Then
            For i = 0 To dtDoc.Rows.Count - 1
                If dtDoc.Rows(i)("ProductLevelID") = toShopID Then
                    dtDoc.Rows(i)("AlreadyExportToHQ") = 1
                End If
                If dtDoc.Rows(i)("ToInvID") = toShopID Then
                    dtDoc.Rows(i)("AlreadyExportToBranch") = 1
                End If
            Next
        End If

        dtDoc.TableName = "Document"
        dsDoc.Tables.Add(dtDoc)

        'Select Detail
        sql = "Select dd.* From ExportDocumentTemp" & tempTableSuffix & " d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID Order by dd.ShopID, dd.DocumentID, dd.DocDetailID "
        ' Detail rows for the staged documents are read, ordered by DocDetailID inside each
        ' document.
        dtDocDetail = dbUtil.List(sql, objCnn)
        dtDocDetail.TableName = "DocDetail"
        dsDoc.Tables.Add(dtDocDetail)

        ''Select StockHistory
        sql = "Select sh.* From ExportDocumentTemp" & tempTableSuffix & " d, StockHistory sh Where d.DocumentID = sh.DocumentID AND d.ShopID = sh.ShopID Order by sh.ShopID, sh.DocumentID, sh.HistoryID "
        sql = "Select sd.* From ExportDocumentTemp" & tempTableSuffix & " d, StockDetailHistory sd Where d.DocumentID = sd.DocumentID AND d.ShopID = sd.ShopID Order by sd.ShopID, sd.DocumentID, sd.HistoryID, sd.MaterialID "
        ' The staging table is dropped at the end, so the per-pair table exists only while this
        ' method runs.
        sql = "Drop Table If Exists ExportDocumentTemp" & tempTableSuffix & ";"
        dbUtil.sqlExecute(sql, objCnn)


        Return dsDoc
    End Function


End Class
