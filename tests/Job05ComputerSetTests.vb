''' <summary>
''' Job 5: the computer set and program properties of a shop, and applying them at the branch.
''' </summary>
Public Class Job05Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ' Shop 2 has computers 21 and 22, shop 3 has computer 31; computer 23 is not in any shop yet.
    Private Sub SetUpComputers()
        For Each t As String In {"ComputerAccess", "ComputerName", "CheckerAccessPrinter", "TSC_Terminal", "ReceiptHeaderFooter"}
            db.Exec("Delete From " & t)
        Next
        db.Exec("Insert INTO ComputerAccess(ComputerID, ProductLevelID) VALUES (21, 2), (22, 2), (31, 3)")
        db.Exec("Insert INTO ComputerName(ComputerID, PayTypeAvailable) VALUES (21, '1,2'), (22, '1'), (23, '1'), (31, '1')")
        db.Exec("Insert INTO CheckerAccessPrinter(ComputerID) VALUES (21), (31)")
        db.Exec("Insert INTO TSC_Terminal(ComputerID) VALUES (21), (22), (31)")
        db.Exec("Insert INTO ReceiptHeaderFooter(ProductLevelID) VALUES (2), (3)")
    End Sub

    Private Function IDs(ByVal sqlOrTable As Object, ByVal column As String) As String
        Dim dt As DataTable = If(TypeOf sqlOrTable Is DataTable, CType(sqlOrTable, DataTable), db.List(CStr(sqlOrTable)))
        Dim list As New List(Of String)
        For Each r As DataRow In dt.Rows
            list.Add(CStr(r(column)))
        Next
        Return String.Join(",", list)
    End Function

    <Fact>
    Public Sub ComputerSetHoldsTheShopsComputers()
        SetUpComputers()
        Dim ds As DataSet = ExportDataMySQL.ExportComputerSet(db.DBUtil, db.Conn, New DataSet, 2, True)
        Assert.Equal("21,22", IDs(ds.Tables("ComputerAccess"), "ComputerID"))
        Assert.Equal("21,22", IDs(ds.Tables("ComputerName"), "ComputerID"))
        Assert.Equal("21", IDs(ds.Tables("CheckerAccessPrinter"), "ComputerID"))
        Assert.Equal("21,22", IDs(ds.Tables("TSC_Terminal"), "ComputerID"))
        Assert.Equal("2", IDs(ds.Tables("ReceiptHeaderFooter"), "ProductLevelID"))

        Assert.False(ExportDataMySQL.ExportComputerSet(db.DBUtil, db.Conn, New DataSet, 2, False).Tables.Contains("TSC_Terminal"))

        ' A shop without computers: empty tables.
        ds = ExportDataMySQL.ExportComputerSet(db.DBUtil, db.Conn, New DataSet, 9, True)
        For Each t As String In {"ComputerAccess", "ComputerName", "CheckerAccessPrinter", "TSC_Terminal", "ReceiptHeaderFooter"}
            Assert.Equal(0, ds.Tables(t).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub ProgramPropertySetIsTakenPerLevel()
        SetUpComputers()
        db.Exec("Delete From ProgramProperty; Delete From ProgramPropertyValue")
        db.Exec("Insert INTO ProgramProperty(ProgramTypeID, PropertyID, KeyTypeID) VALUES (1, 100, 1), (1, 200, 2), (1, 300, 3)")
        db.Exec("Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES " &
                "(1, 100, 0, 1), (1, 200, 2, 1), (1, 200, 3, 1), (1, 300, 21, 1), (1, 300, 31, 1)")
        Dim ds As DataSet = New DataSet
        For keyType As Integer = 1 To 3
            ds = ExportDataMySQL.ExportProgramPropertySet(db.DBUtil, db.Conn, ds, keyType, 2)
        Next
        Assert.Equal("100", IDs(ds.Tables("ProgramPropertyPropertyLevel"), "PropertyID"))
        Assert.Equal("200", IDs(ds.Tables("ProgramPropertyShopLevel"), "PropertyID"))
        Assert.Equal("300", IDs(ds.Tables("ProgramPropertyComputerLevel"), "PropertyID"))
        Assert.Equal("0", IDs(ds.Tables("ProgramPropertyValuePropertyLevel"), "KeyID"))
        Assert.Equal("2", IDs(ds.Tables("ProgramPropertyValueShopLevel"), "KeyID"))
        Assert.Equal("21", IDs(ds.Tables("ProgramPropertyValueComputerLevel"), "KeyID"))
    End Sub

    <Fact>
    Public Sub BranchComputerDataIsClearedForTheIncomingSet()
        ' The incoming set lists computers 21 and 23 for shop 2.
        Dim dtIn As New DataTable("ComputerAccess")
        dtIn.Columns.Add("ComputerID", GetType(Integer))
        dtIn.Columns.Add("ProductLevelID", GetType(Integer))
        dtIn.Rows.Add(21, 2)
        dtIn.Rows.Add(23, 2)
        Dim ds As New DataSet
        ds.Tables.Add(dtIn)

        ' Without a TSC_Terminal table in the set, the terminals stay.
        SetUpComputers()
        Dim tr As MySqlTransaction = db.Conn.BeginTransaction()
        ImportDataMySQL.DeleteComputerAndReceiptDataOfUpdateShopFromDatabase(db.DBUtil, db.Conn, tr, 2, dtIn, ds)
        tr.Commit()
        Assert.Equal("31", IDs("Select ComputerID From ComputerAccess", "ComputerID"))
        Assert.Equal("31", IDs("Select ComputerID From ComputerName", "ComputerID"))
        Assert.Equal("31", IDs("Select ComputerID From CheckerAccessPrinter", "ComputerID"))
        Assert.Equal("3", IDs("Select ProductLevelID From ReceiptHeaderFooter", "ProductLevelID"))
        Assert.Equal("21,22,31", IDs("Select ComputerID From TSC_Terminal Order by ComputerID", "ComputerID"))

        SetUpComputers()
        ds.Tables.Add(New DataTable("TSC_Terminal"))
        tr = db.Conn.BeginTransaction()
        ImportDataMySQL.DeleteComputerAndReceiptDataOfUpdateShopFromDatabase(db.DBUtil, db.Conn, tr, 2, dtIn, ds)
        tr.Commit()
        Assert.Equal("31", IDs("Select ComputerID From TSC_Terminal", "ComputerID"))

        ' A shop with no computers here or in the set: nothing else is touched.
        SetUpComputers()
        tr = db.Conn.BeginTransaction()
        ImportDataMySQL.DeleteComputerAndReceiptDataOfUpdateShopFromDatabase(db.DBUtil, db.Conn, tr, 9, dtIn.Clone(), ds)
        tr.Commit()
        Assert.Equal("21,22,23,31", IDs("Select ComputerID From ComputerName Order by ComputerID", "ComputerID"))
        Assert.Equal(3, CInt(db.Scalar("Select Count(*) From ComputerAccess")))
    End Sub

    <Fact>
    Public Sub IncomingPrintersKeepLocalDevices()
        db.Exec("Delete From Printers")
        db.Exec("Insert INTO Printers(PrinterID, PrinterDeviceName, PrinterDeviceNameFor98, PrinterStatus) VALUES (1, 'LocalDev', 'Local98', 1), (2, 'Dev2', NULL, 0)")
        Dim dtIn As DataTable = db.List("Select * From Printers Where PrinterID = -1")
        dtIn.TableName = "Printers"
        dtIn.Rows.Add("HQDev", "HQ98", 1, 0)
        dtIn.Rows.Add("HQDev3", "HQ98", 3, 1)

        Dim tr As MySqlTransaction = db.Conn.BeginTransaction()
        ImportDataMySQL.AddOrUpdatePrintersInDatabase(db.DBUtil, db.Conn, tr, dtIn, False, "")
        tr.Commit()
        Dim dt As DataTable = db.List("Select * From Printers Order by PrinterID")
        Assert.Equal("1,3", IDs(dt, "PrinterID"))
        Assert.Equal("LocalDev", dt.Rows(0)("PrinterDeviceName"))
        Assert.Equal("Local98", dt.Rows(0)("PrinterDeviceNameFor98"))
        Assert.Equal(1, CInt(dt.Rows(0)("PrinterStatus")))
        Assert.Equal("HQDev3", dt.Rows(1)("PrinterDeviceName"))
    End Sub

    <Fact>
    Public Sub BranchChangeablePropertiesKeepTheirLocalValues()
        db.Exec("Delete From ProgramProperty; Delete From ProgramPropertyValue")
        db.Exec("Insert INTO ProgramProperty(ProgramTypeID, PropertyID, CanChangeAtBranch) VALUES (1, 10, 1), (1, 11, 0), (1, 12, 1)")
        db.Exec("Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue, PropertyDateValue) VALUES " &
                "(1, 10, 2, 5, 'local', NULL), (1, 11, 2, 6, 'local', NULL), (1, 12, 2, 7, NULL, '2024-05-05')")
        Dim dtIn As DataTable = db.List("Select * From ProgramPropertyValue Where KeyID = -1")
        For Each key As Integer() In {New Integer() {10, 2}, New Integer() {11, 2}, New Integer() {10, 3}, New Integer() {12, 2}}
            Dim r As DataRow = dtIn.NewRow()
            r("ProgramTypeID") = 1 : r("PropertyID") = key(0) : r("KeyID") = key(1)
            r("PropertyValue") = 9 : r("PropertyTextValue") = "hq" : r("PropertyDateValue") = #6/6/2024#
            dtIn.Rows.Add(r)
        Next

        Dim tr As MySqlTransaction = db.Conn.BeginTransaction()
        ImportDataMySQL.SetProgramPropertyValueThatCanChangeAtBranch(db.DBUtil, db.Conn, tr, dtIn)
        tr.Commit()
        Assert.Equal(5, CInt(dtIn.Rows(0)("PropertyValue")))
        Assert.Equal("local", dtIn.Rows(0)("PropertyTextValue"))
        Assert.Equal(Date.MinValue, CDate(dtIn.Rows(0)("PropertyDateValue")))   ' a NULL local date
        Assert.Equal(9, CInt(dtIn.Rows(1)("PropertyValue")))                     ' not changeable at the branch
        Assert.Equal(9, CInt(dtIn.Rows(2)("PropertyValue")))                     ' no local value for that key
        Assert.Equal(7, CInt(dtIn.Rows(3)("PropertyValue")))
        Assert.Equal("", dtIn.Rows(3)("PropertyTextValue"))                      ' a NULL local text
        Assert.Equal(#5/5/2024#, CDate(dtIn.Rows(3)("PropertyDateValue")))
    End Sub
End Class
