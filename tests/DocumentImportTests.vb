' Import of inventory documents (newer rows kept, receive-by, rollback of a failed import, document log).
Public Class DocumentImportTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' The fixture is shared by this class's tests, and each one deletes and reinserts the document
    ''' rows it needs.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    <Fact>
    Public Sub CheckAndRemove_DropsReceivedDocumentsNotNewerThanTheDatabaseCopy()
        ' Document 3-4 has type 30, which is listed in PaymentTypeMaterialDocument, and no
        ' UpdateDate.
        db.Exec("DELETE FROM Document; DELETE FROM DocDetail; DELETE FROM PaymentTypeMaterialDocument;" &
                "INSERT INTO PaymentTypeMaterialDocument VALUES (30, 31);" &
                "INSERT INTO Document (ShopID, DocumentID, DocumentTypeID, DocumentStatus, ProductLevelID, UpdateDate) VALUES " &
                "(3,1,5,2,3,'2024-03-09'), (3,2,5,2,3,'2024-03-11'), (3,3,5,2,3,'2024-03-11'), (3,4,30,2,3,NULL), (3,5,5,2,3,'2024-03-11');" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID) VALUES (1,1,3),(1,2,3),(2,2,3),(1,3,3),(1,5,3);")
        ' The received tables, as the sender's export gives them; this database then holds older copies of 1 and 2 only.
        Dim doc As DataTable = db.List("SELECT * FROM Document ORDER BY ShopID, DocumentID")
        Dim detail As DataTable = db.List("SELECT * FROM DocDetail ORDER BY ShopID, DocumentID, DocDetailID")
        ' Row 4 is document 5 because of the ORDER BY ShopID, DocumentID.
        doc.Rows(4)("IsUpdateDocDetail") = 0   ' document 5 is sent without its details to update
        ' After this, the database holds documents 1, 2 and 5, all carrying the same date. That
        ' date is later than 1's received date and earlier than those of 2 and 5.
        db.Exec("DELETE FROM Document WHERE DocumentID IN (3, 4); DELETE FROM DocDetail WHERE DocumentID = 3;" &
                "UPDATE Document SET UpdateDate = '2024-03-10'")
        ' The work tables leave the caller's transaction open, and so does their drop after the import.
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CheckAndRemoveDocumentThatNotToBeUpdateAndSetColumnForImportData(db.DBUtil, db.Conn, tr, doc.Copy(), detail.Copy(), 3)))
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.DropNotUpdatedocTempTable(db.DBUtil, db.Conn, tr, 3)))

        Using tran As MySqlTransaction = db.Conn.BeginTransaction()
            ' The received doc and detail tables are changed in place; the assertions below read
            ' them afterwards.
            ImportDataMySQL.CheckAndRemoveDocumentThatNotToBeUpdateAndSetColumnForImportData(db.DBUtil, db.Conn, tran, doc, detail, 3)
            tran.Commit()
        End Using

        ' Document 1 (received 9 March, database 10 March) is dropped with its details; the rest are counted;
        ' document 5 keeps its flag 0 and loses its received details.
        Assert.Equal("3-2-2-1,3-3-1-1,3-4-0-1,3-5-1-0", Keys(doc, "ShopID", "DocumentID", "TotalDocDetailRecord", "IsUpdateDocDetail"))
        ' Document 1's detail went with it, and document 5's detail was removed, as its flag says
        ' not to update details.
        Assert.Equal("3-2-1,3-2-2,3-3-1", Keys(detail, "ShopID", "DocumentID", "DocDetailID"))
        ' No CheckUpdateDocument work table is left after the call.
        Assert.Equal(0, db.List("SHOW TABLES LIKE 'CheckUpdateDocument%'").Rows.Count)

        ' An empty received Document table clears the received details and does nothing else.
        ImportDataMySQL.CheckAndRemoveDocumentThatNotToBeUpdateAndSetColumnForImportData(db.DBUtil, db.Conn, Nothing, doc.Clone(), detail, 3)
        Assert.Equal(0, detail.Rows.Count)
    End Sub

    <Fact>
    Public Sub CheckAndSetReceiveBy_SetsTheApproverOfTheApprovedReceiveDocument()
        ' Form 3 maps type 7 to 8, and form 6 maps type 17 to 18. Transfer 10 is answered by 5-20,
        ' which is approved by 42. Transfer 11 is answered by 5-21, which has status 1. Transfer
        ' 12 has form 1 and is answered by 5-22.
        db.Exec("DELETE FROM Document; DELETE FROM DocumentTypeProperty;" &
                "INSERT INTO DocumentTypeProperty (DocumentFormID, DocumentTypeID, GoToDocumentTypeID) VALUES (3,7,8), (6,17,18), (1,5,6);" &
                "INSERT INTO Document (ShopID, DocumentID, DocumentTypeID, DocumentStatus, ReceiveBy, NewSend, UpdateDate, DocumentIDRef, DocIDRefShopID, ApproveBy) VALUES " &
                "(3,10,7,2,0,1,'2024-01-01',0,0,0), (5,20,8,2,0,0,'2024-01-02',10,3,42), " &
                "(3,11,17,2,0,1,'2024-01-01',0,0,0), (5,21,18,1,0,0,'2024-01-02',11,3,43), " &
                "(3,12,5,2,0,1,'2024-01-01',0,0,0), (5,22,6,2,0,0,'2024-01-02',12,3,44);")

        Using tran As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.CheckAndSetReceiveByForTransferDocument(db.DBUtil, db.Conn, tran)
            tran.Commit()
        End Using

        ' Only the transfer (form 3/6) whose receive document is approved (status 2) gets ReceiveBy.
        Assert.Equal("10-42-0,11-0-1,12-0-1", db.KeysOf("SELECT DocumentID, ReceiveBy, NewSend FROM Document WHERE ShopID = 3 ORDER BY DocumentID", "DocumentID", "ReceiveBy", "NewSend"))
        ' UpdateDate is moved later, past its inserted value.
        Assert.True(CDate(db.Scalar("SELECT UpdateDate FROM Document WHERE ShopID = 3 AND DocumentID = 10")) > New Date(2024, 1, 1))
    End Sub

    <Fact>
    Public Sub DeleteDocumentWhenUnSuccessImport_DeletesTheReceivedDocumentsPerShop()
        db.Exec("DELETE FROM Document; DELETE FROM DocDetail;" &
                "INSERT INTO Document (ShopID, DocumentID, DocumentTypeID) VALUES (3,1,5),(3,2,5),(3,3,5),(4,1,5);" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID) VALUES (1,1,3),(1,2,3),(1,3,3),(1,1,4),(2,1,4);")

        ' Document 3-3 is not in this list, so it survives every deletion below.
        Dim doc As DataTable = db.List("SELECT * FROM Document WHERE NOT (ShopID = 3 AND DocumentID = 3) ORDER BY ShopID, DocumentID")
        doc.TableName = "Document"

        ' A failed import with an empty or no Document table still deletes its SaleDocument documents.
        Dim ds As New DataSet
        Dim sale As DataTable = db.List("SELECT * FROM Document WHERE ShopID = 3 AND DocumentID = 1")
        sale.TableName = "SaleDocument"
        ds.Tables.Add(sale)
        ' With only a SaleDocument table holding 3-1, the call returns 0 and 3-1 is deleted.
        Assert.Equal(0, ImportDataMySQL.DeleteDocumentWhenUnSuccessImport(db.DBUtil, db.Conn, ds, "f.zip"))
        Dim emptyDoc As DataTable = db.List("SELECT * FROM Document WHERE ShopID = 99")
        emptyDoc.TableName = "Document"
        ds.Tables.Add(emptyDoc)
        ' The sale row is changed to document 2, so this call deletes 3-2 while the Document table
        ' it is given is empty.
        sale.Rows(0)("DocumentID") = 2
        ImportDataMySQL.DeleteDocumentWhenUnSuccessImport(db.DBUtil, db.Conn, ds, "f.zip")
        Assert.Equal("3-3,4-1", db.KeysOf("SELECT * FROM Document ORDER BY ShopID, DocumentID", "ShopID", "DocumentID"))

        ds = New DataSet
        ds.Tables.Add(doc)
        ' A Document table listing 3-1, 3-2 and 4-1 leaves 4-1 to delete, because the other two
        ' are already gone.
        ImportDataMySQL.DeleteDocumentWhenUnSuccessImport(db.DBUtil, db.Conn, ds, "f.zip")
        Assert.Equal("3-3", db.KeysOf("SELECT * FROM Document", "ShopID", "DocumentID"))
        ' After this call, only document 3-3's detail is left in DocDetail.
        Assert.Equal("3-3", db.KeysOf("SELECT * FROM DocDetail", "ShopID", "DocumentID"))
    End Sub

    <Fact>
    Public Sub InsertDataToImportTransferUpdateDocumentLog_WritesOneRowPerDocument()
        db.Exec("DELETE FROM TransferDataLogForImportDocument")
        ' Each call builds one row's value text, and the two are joined with ", " into a single
        ' insert. The fifth to seventh arguments become DocumentID, ShopID and DocumentTypeID. The
        ' ninth, tenth and twelfth become TotalDocDetail, TotalDocDetailAfterUpdate and
        ' IsUpdateToDB, so the second row reads 2, 3, 7, 4, 0, 0.
        Dim rows As String = ImportDataMySQL.StringForImportTransferUpdateDocumentLog("'2024-03-10 08:00:00'", 3, 1, "Doc'3.zip", 1, 3, 5, "'2024-03-09 10:00:00'", 2, 2, 1, 1) &
                             ", " & ImportDataMySQL.StringForImportTransferUpdateDocumentLog("'2024-03-10 08:00:00'", 3, 1, "Doc'3.zip", 2, 3, 7, "'2024-03-09 11:00:00'", 4, 0, 1, 0)

        ImportDataMySQL.InsertDataToImportTransferUpdateDocumentLog(db.DBUtil, db.Conn, rows)

        ' The apostrophe in the file name comes back unchanged in FileName for both rows.
        Assert.Equal("1-3-5-2-2-1-Doc'3.zip,2-3-7-4-0-0-Doc'3.zip",
                     db.KeysOf("SELECT * FROM TransferDataLogForImportDocument ORDER BY DocumentID", "DocumentID", "ShopID", "DocumentTypeID",
                               "TotalDocDetail", "TotalDocDetailAfterUpdate", "IsUpdateToDB", "FileName"))
    End Sub

End Class
