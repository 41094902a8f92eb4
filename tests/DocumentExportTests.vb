' Export of inventory documents (to HQ, to a branch) and of the document setup tables.
Public Class DocumentExportTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' The fixture is shared by this class's tests, so each test first resets the document tables.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ''' <summary>
    ''' Types 30 and 31 are placed in PaymentTypeMaterialDocument. In the tests below, documents of
    ''' these types are left out of the HQ export and of the data-type-9 branch export.
    ''' </summary>
    Private Sub ResetDocuments()
        db.Exec("DELETE FROM Document; DELETE FROM DocDetail; DELETE FROM DocumentBatch; DELETE FROM PaymentTypeMaterialDocument;" &
                "INSERT INTO PaymentTypeMaterialDocument VALUES (30, 31);")
    End Sub

    <Fact>
    Public Sub ExportToHQ_GivesDocumentsOfThePeriodLessExceptedTypes()
        ResetDocuments()
        ' For shop 3 in the period: 3-1 is kept. 9-2 is kept, as shop 9's document with ToInvID 3.
        ' 3-7 is kept despite its NULL date. 3-3 and 3-8 (types 30 and 31) are dropped. 3-4 (type
        ' 20), 3-5 (status 1), 3-6 (before the period) and shop 4's document are dropped too.
        db.Exec("INSERT INTO Document (ShopID, DocumentID, DocumentTypeID, DocumentStatus, ProductLevelID, ToInvID, UpdateDate) VALUES " &
                "(3,1,5,2,3,0,'2024-03-05'), (9,2,7,2,9,3,'2024-03-06'), (3,3,30,2,3,0,'2024-03-05'), (3,4,20,2,3,0,'2024-03-05'), " &
                "(3,5,5,1,3,0,'2024-03-05'), (3,6,5,2,3,0,'2024-02-01'), (3,7,5,2,3,0,NULL), (3,8,31,2,3,0,'2024-03-05'), (4,1,5,2,4,0,'2024-03-05');" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID) VALUES (1,1,3),(2,1,3),(1,2,9),(1,3,3),(1,6,3),(1,1,4);")

        ' Dates are passed as quoted SQL literals.
        Dim ds As DataSet = ExportDataMySQL.ExportDocumentDataToHQ(db.DBUtil, db.Conn, New DataSet, 3, 1, "'2024-03-01'", "'2024-03-31'",
                                                                  ManageDataTypeMode.NormalMode, False)

        Assert.Equal("3-1,3-7,9-2", Keys(ds.Tables("Document"), "ShopID", "DocumentID"))
        ' Only details of exported documents follow. The details of 3-3, 3-6 and shop 4 are left
        ' behind.
        Assert.Equal("3-1-1,3-1-2,9-2-1", Keys(ds.Tables("DocDetail"), "ShopID", "DocumentID", "DocDetailID"))
        ' Own documents without UpdateDate get one; the work table is gone.
        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM Document WHERE ShopID = 3 AND UpdateDate IS NULL")))
        ' The work table's name joins ExportDocumentTemp with the shop and the second argument,
        ' here 3 and 1.
        Assert.Equal(0, db.List("SHOW TABLES LIKE 'ExportDocumentTemp3_1'").Rows.Count)

        ' A shop with no documents gives empty tables.
        ds = ExportDataMySQL.ExportDocumentDataToHQ(db.DBUtil, db.Conn, New DataSet, 5, 1, "'2024-03-01'", "'2024-03-31'", ManageDataTypeMode.NormalMode, False)
        ' A shop with no documents still gets both tables, just with no rows.
        Assert.Equal(0, ds.Tables("Document").Rows.Count)
        Assert.Equal(0, ds.Tables("DocDetail").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportToHQ_FromAlreadyExportBit_FlagsTheCopiesAndKeepsALargeDocumentAlone()
        ResetDocuments()
        ' With the last argument True and no dates, selection goes by the flags. 3-1 and 9-2 have
        ' their flag at 0 and are taken. 3-2 is already flagged for HQ and 9-3 is flagged both
        ' ways, so both are skipped.
        db.Exec("INSERT INTO Document (ShopID, DocumentID, DocumentTypeID, DocumentStatus, ProductLevelID, ToInvID, AlreadyExportToHQ, AlreadyExportToBranch) VALUES " &
                "(3,1,5,2,3,0,0,0), (3,2,5,2,3,0,1,0), (9,2,7,2,9,3,0,0), (9,3,7,2,9,3,1,1);" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID) VALUES (1,1,3),(1,2,9);")

        Dim ds As DataSet = ExportDataMySQL.ExportDocumentDataToHQ(db.DBUtil, db.Conn, New DataSet, 3, 1, "", "", ManageDataTypeMode.NormalMode, True)
        Dim doc As DataTable = ds.Tables("Document")
        Assert.Equal("3-1,9-2", Keys(doc, "ShopID", "DocumentID"))
        ' Row 0 is 3-1 and row 1 is 9-2, in the order the keys assert above.
        Assert.Equal(1, CInt(doc.Rows(0)("AlreadyExportToHQ")))
        Assert.Equal(1, CInt(doc.Rows(1)("AlreadyExportToBranch")))
        ' Only the exported copies are flagged, not the database rows.
        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM Document WHERE (ShopID = 3 AND DocumentID = 1 AND AlreadyExportToHQ = 1) OR (ShopID = 9 AND DocumentID = 2 AND AlreadyExportToBranch = 1)")))

        ' A document with more than 15000 detail rows goes alone.
        db.Exec("INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID) SELECT seq, 2, 9 FROM seq_2_to_15001")
        ds = ExportDataMySQL.ExportDocumentDataToHQ(db.DBUtil, db.Conn, New DataSet, 3, 1, "", "", ManageDataTypeMode.NormalMode, True)
        ' Document 3-1 waits for a later export so that 9-2 goes out alone.
        Assert.Equal("9-2", Keys(ds.Tables("Document"), "ShopID", "DocumentID"))
        Assert.Equal(15001, ds.Tables("DocDetail").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportToBranch_TakesBranchDocumentsNewSendAndReleasedBatches()
        ResetDocuments()
        ' Batch 100 has status 2 and batch 101 status 1. For data type 9: 1-1 is in the period,
        ' 1-2 is old but has NewSend 1, and 3-3 is shop 3's own document. 1-5 is in batch 100. 1-4
        ' (ToInvID 4), 1-6 (batch 101) and 1-7 (type 30) are expected to be left out.
        db.Exec("INSERT INTO DocumentBatch (DocumentBatchID, ShopID, BatchStatus) VALUES (100,1,2), (101,1,1);" &
                "INSERT INTO Document (ShopID, DocumentID, DocumentTypeID, DocumentStatus, ProductLevelID, ToInvID, UpdateDate, NewSend, DocumentBatchID, DocumentBatchShopID) VALUES " &
                "(1,1,7,2,1,3,'2024-03-05',0,0,0), (1,2,7,2,1,3,'2023-01-01',1,0,0), (3,3,5,2,3,0,'2024-03-05',0,0,0), " &
                "(1,4,7,2,1,4,'2024-03-05',0,0,0), (1,5,7,2,1,3,'2024-03-05',0,100,1), (1,6,7,2,1,3,'2024-03-05',0,101,1), " &
                "(1,7,30,2,1,3,'2024-03-05',0,0,0);" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID) VALUES (1,1,1),(2,1,1),(1,5,1),(1,6,1);")

        ' The arguments are branch shop 1, shop 3 and data type 9.
        Dim ds As DataSet = ExportDataMySQL.ExportDocumentDataToBranch(db.DBUtil, db.Conn, New DataSet, 1, 3, "'2024-03-01'", "'2024-03-31'", 9,
                                                                      ManageDataTypeMode.NormalMode, False)
        Assert.Equal("1-1,1-2,1-5,3-3", Keys(ds.Tables("Document"), "ShopID", "DocumentID"))
        ' Details follow only the exported documents, so 1-6 loses its detail row.
        Assert.Equal("1-1-1,1-1-2,1-5-1", Keys(ds.Tables("DocDetail"), "ShopID", "DocumentID", "DocDetailID"))

        ' Data type 28 takes every document of the branch in the period, whatever its type or batch.
        ds = ExportDataMySQL.ExportDocumentDataToBranch(db.DBUtil, db.Conn, New DataSet, 1, 3, "'2024-03-01'", "'2024-03-31'", 28,
                                                        ManageDataTypeMode.NormalMode, False)
        ' With data type 28, 1-6 and 1-7 are now included. 1-2, whose date is outside the period,
        ' is dropped despite NewSend, and 1-4 stays out.
        Assert.Equal("1-1,1-5,1-6,1-7,3-3", Keys(ds.Tables("Document"), "ShopID", "DocumentID"))
    End Sub

    <Fact>
    Public Sub AnEndDateAloneBoundsEachDocumentExport()
        ResetDocuments()
        ' Each document and template dated after the end date must be left out. This holds with no
        ' start date, for all four export calls.
        db.Exec("INSERT INTO Document (ShopID, DocumentID, DocumentTypeID, DocumentStatus, ProductLevelID, ToInvID, UpdateDate, NewSend, DocumentBatchID) VALUES " &
                "(3,1,5,2,3,0,'2024-03-05',0,0), (3,2,5,2,3,0,'2024-04-05',0,0), (1,3,7,2,1,3,'2024-03-05',0,0), (1,4,7,2,1,3,'2024-04-05',0,0);" &
                "DELETE FROM DocumentTemplate; INSERT INTO DocumentTemplate VALUES (1,1,'2024-03-05'), (1,2,'2024-04-05')")
        Dim toDate As String = "'2024-03-31'"
        Dim mode As ManageDataTypeMode = ManageDataTypeMode.NormalMode
        Assert.Equal("1-3,3-1", Keys(ExportDataMySQL.ExportDocumentDataToHQ(db.DBUtil, db.Conn, New DataSet, 3, 1, "", toDate, mode, False).Tables("Document"), "ShopID", "DocumentID"))
        Assert.Equal("1-3,3-1", Keys(ExportDataMySQL.ExportDocumentDataToBranch(db.DBUtil, db.Conn, New DataSet, 1, 3, "", toDate, 9, mode, False).Tables("Document"), "ShopID", "DocumentID"))
        Assert.Equal("1-3,3-1", Keys(ExportDataMySQL.ExportDocumentDataToBranchNew(db.DBUtil, db.Conn, New DataSet, 1, 3, "", toDate, 9, mode, "NOW()").Tables("Document"), "ShopID", "DocumentID"))
        ' ExportDocumentTemplateData takes the DataSet before the table list, the reverse of
        ' ExportDocumentHeaderData.
        Assert.Equal("1-1", Keys(ExportDataMySQL.ExportDocumentTemplateData(db.DBUtil, db.Conn, New DataSet, db.List("SHOW TABLE STATUS"), 1, 3, "", toDate, mode, 29).Tables("DocumentTemplate"), "TemplateShopID", "TemplateID"))
    End Sub

    <Fact>
    Public Sub DocumentHeaderAndTemplate_GiveTheSetupTablesAndSkipAbsentOptionalOnes()
        ' Template 1 is in the period, template 2 is earlier, and template 3 has no date. Shop
        ' links tie inventory 3 to template 1 and inventory 4 to template 2.
        db.Exec("DELETE FROM DocumentType; DELETE FROM Department; DELETE FROM DocumentTemplate; DELETE FROM DocumentTemplateDetail; DELETE FROM DocumentTemplateShopLink;" &
                "INSERT INTO DocumentType VALUES (1),(2); INSERT INTO Department VALUES (5);" &
                "INSERT INTO DocumentTemplate VALUES (1,1,'2024-03-05'), (1,2,'2023-01-01'), (1,3,NULL);" &
                "INSERT INTO DocumentTemplateDetail (TemplateID, TemplateShopID) VALUES (1,1),(2,1),(3,1);" &
                "INSERT INTO DocumentTemplateShopLink (InventoryID, TemplateID, TemplateShopID) VALUES (3,1,1),(4,2,1);")
        Dim allTables As DataTable = db.List("SHOW TABLE STATUS")
        ' The exports read an optional table only when it appears in the table list passed in.
        ' This list leaves out Department and DocumentTemplateShopLink.
        Dim withoutOptional As DataTable = db.List("SHOW TABLE STATUS WHERE Name NOT IN ('Department', 'DocumentTemplateShopLink')")

        Dim ds As DataSet = ExportDataMySQL.ExportDocumentHeaderData(db.DBUtil, db.Conn, allTables, New DataSet, 3)
        ' 9 tables with the full list against 8 without the optional ones, as the Department table
        ' is the only difference for this export.
        Assert.Equal(9, ds.Tables.Count)
        Assert.Equal(2, ds.Tables("DocumentType").Rows.Count)
        Assert.Equal(1, ds.Tables("Department").Rows.Count)
        ds = ExportDataMySQL.ExportDocumentHeaderData(db.DBUtil, db.Conn, withoutOptional, New DataSet, 3)
        Assert.Equal(8, ds.Tables.Count)
        Assert.False(ds.Tables.Contains("Department"))

        ds = ExportDataMySQL.ExportDocumentTemplateData(db.DBUtil, db.Conn, New DataSet, allTables, 1, 3, "'2024-03-01'", "'2024-03-31'",
                                                        ManageDataTypeMode.NormalMode, 29)
        ' Template 3 goes out despite its missing date. Template 2 is dropped for being earlier
        ' than the period, and its detail follows it out.
        Assert.Equal("1-1,1-3", Keys(ds.Tables("DocumentTemplate"), "TemplateShopID", "TemplateID"))
        Assert.Equal("1-1,1-3", Keys(ds.Tables("DocumentTemplateDetail"), "TemplateShopID", "TemplateID"))
        ' DocumentTemplateSetting is exported even though the test put no rows in it.
        Assert.True(ds.Tables.Contains("DocumentTemplateSetting"))
        ' Only the link of inventory 3, the shop given, goes out.
        Assert.Equal("3-1", Keys(ds.Tables("DocumentTemplateShopLink"), "InventoryID", "TemplateID"))
        ds = ExportDataMySQL.ExportDocumentTemplateData(db.DBUtil, db.Conn, New DataSet, withoutOptional, 1, 3, "'2024-03-01'", "'2024-03-31'",
                                                        ManageDataTypeMode.NormalMode, 29)
        Assert.False(ds.Tables.Contains("DocumentTemplateShopLink"))
    End Sub

End Class
