Imports System.Linq

''' <summary>
''' The computer set and program properties of a shop, and applying them at the branch.
''' </summary>
Public Class ComputerSetTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    ' Shop 2 has computers 21 and 22, shop 3 has computer 31; computer 23 is in no shop yet.
    Private Sub SetUpComputers()
        ' Computer 23 has a name but no shop, and only 21 and 31 have printer access.
        db.Exec("Delete From ComputerAccess; Delete From ComputerName; Delete From CheckerAccessPrinter; Delete From TSC_Terminal; Delete From ReceiptHeaderFooter; " &
                "Insert INTO ComputerAccess(ComputerID, ProductLevelID) VALUES (21, 2), (22, 2), (31, 3); " &
                "Insert INTO ComputerName(ComputerID) VALUES (21), (22), (23), (31); Insert INTO CheckerAccessPrinter(ComputerID) VALUES (21), (31); " &
                "Insert INTO TSC_Terminal(ComputerID) VALUES (21), (22), (31); Insert INTO ReceiptHeaderFooter(ProductLevelID) VALUES (2), (3)")
    End Sub

    <Fact>
    Public Sub ComputerSetAndPropertiesOfTheShop()
        SetUpComputers()
        ' For shop 2, computers 21 and 22 come in access, name and terminal. Only 21 has printer
        ' access, and the receipt row is shop 2's. Computers 23 and 31 are left out.
        Dim ds As DataSet = ExportDataMySQL.ExportComputerSet(db.DBUtil, db.Conn, New DataSet, 2, True)
        Assert.Equal("21,22|21,22|21|21,22|2", Keys(ds.Tables("ComputerAccess"), "ComputerID") & "|" & Keys(ds.Tables("ComputerName"), "ComputerID") & "|" &
                     Keys(ds.Tables("CheckerAccessPrinter"), "ComputerID") & "|" & Keys(ds.Tables("TSC_Terminal"), "ComputerID") & "|" &
                     Keys(ds.Tables("ReceiptHeaderFooter"), "ProductLevelID"))
        ' With False, the TSC_Terminal table is left out of the set.
        Assert.False(ExportDataMySQL.ExportComputerSet(db.DBUtil, db.Conn, New DataSet, 2, False).Tables.Contains("TSC_Terminal"))
        ' The tables still come back, only empty.
        ds = ExportDataMySQL.ExportComputerSet(db.DBUtil, db.Conn, New DataSet, 9, True)   ' a shop without computers
        For Each t As DataTable In ds.Tables
            Assert.Equal(0, t.Rows.Count)
        Next

        ' Program properties per level: main (1), shop (2, KeyID = shop), computer (3, KeyID = the shop's computers).
        db.Exec("Delete From ProgramProperty; Delete From ProgramPropertyValue; " &
                "Insert INTO ProgramProperty(ProgramTypeID, PropertyID, KeyTypeID) VALUES (1, 100, 1), (1, 200, 2), (1, 300, 3); " &
                "Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID) VALUES (1, 100, 0), (1, 200, 2), (1, 200, 3), (1, 300, 21), (1, 300, 31)")
        ' One data set passes through all three calls, and each call adds the property and value
        ' tables of its level.
        ds = New DataSet
        For keyType As Integer = 1 To 3
            ds = ExportDataMySQL.ExportProgramPropertySet(db.DBUtil, db.Conn, ds, keyType, 2)
        Next
        Dim got As New List(Of String)
        For Each level As String In {"PropertyLevel", "ShopLevel", "ComputerLevel"}
            got.Add(Keys(ds.Tables("ProgramProperty" & level), "PropertyID") & ":" & Keys(ds.Tables("ProgramPropertyValue" & level), "KeyID"))
        Next
        ' The shop level keeps key 2 but not 3. The computer level keeps 21 but not 31, which is
        ' shop 3's.
        Assert.Equal("100:0|200:2|300:21", String.Join("|", got))
    End Sub

    <Fact>
    Public Sub BranchComputerDataIsClearedForTheIncomingSet()
        Dim dtIn As New DataTable("ComputerAccess")   ' the incoming set lists computers 21 and 23 for shop 2
        dtIn.Columns.Add("ComputerID", GetType(Integer))
        dtIn.Rows.Add(21)
        dtIn.Rows.Add(23)
        Dim ds As New DataSet
        ds.Tables.Add(dtIn)
        ' Each run resets the computer data, then clears shop shopID's data for the incoming rows
        ' dt in a committed transaction.
        Dim run = Sub(shopID As Integer, dt As DataTable)
                      SetUpComputers()
                      Dim tr As MySqlTransaction = db.Conn.BeginTransaction()
                      ImportDataMySQL.DeleteComputerAndReceiptDataOfUpdateShopFromDatabase(db.DBUtil, db.Conn, tr, shopID, dt, ds)
                      tr.Commit()
                  End Sub

        ' Rows of shop 2 (computers 21 and 22) and of incoming computer 23 are cleared from
        ' access, name and printer access, and shop 2's receipt row goes. Shop 3's computer 31
        ' stays.
        run(2, dtIn)   ' no TSC_Terminal table in the set: the terminals stay
        Assert.Equal("31|31|31|3|21,22,31", db.KeysOf("Select ComputerID From ComputerAccess", "ComputerID") & "|" & db.KeysOf("Select ComputerID From ComputerName", "ComputerID") & "|" &
                     db.KeysOf("Select ComputerID From CheckerAccessPrinter", "ComputerID") & "|" & db.KeysOf("Select ProductLevelID From ReceiptHeaderFooter", "ProductLevelID") & "|" &
                     db.KeysOf("Select ComputerID From TSC_Terminal Order by ComputerID", "ComputerID"))
        ' Once the set holds a TSC_Terminal table, even an empty one, shop 2's terminals 21 and 22
        ' are cleared as well.
        ds.Tables.Add(New DataTable("TSC_Terminal"))
        run(2, dtIn)
        Assert.Equal("31", db.KeysOf("Select ComputerID From TSC_Terminal", "ComputerID"))
        run(9, dtIn.Clone())   ' a shop with no computers here or in the set: nothing else is touched
        Assert.Equal("21,22,23,31", db.KeysOf("Select ComputerID From ComputerName Order by ComputerID", "ComputerID"))
        ' The rows of computers 21, 22 and 31 remain.
        Assert.Equal(3, CInt(db.Scalar("Select Count(*) From ComputerAccess")))
    End Sub

    <Fact>
    Public Sub IncomingPrintersKeepLocalDevices()
        ' Printer 1 has local device names. Printer 2 is absent from the incoming set.
        db.Exec("Delete From Printers; Insert INTO Printers(PrinterID, PrinterDeviceName, PrinterDeviceNameFor98, PrinterStatus) VALUES (1, 'LocalDev', 'Local98', 1), (2, 'Dev2', NULL, 0)")
        ' PrinterID -1 matches no row, which yields an empty table with the Printers columns.
        Dim dtIn As DataTable = db.List("Select * From Printers Where PrinterID = -1")
        dtIn.TableName = "Printers"
        dtIn.Rows.Add("HQDev", "HQ98", 1, 0)
        dtIn.Rows.Add("HQDev3", "HQ98", 3, 1)
        Dim tr As MySqlTransaction = db.Conn.BeginTransaction()
        ImportDataMySQL.AddOrUpdatePrintersInDatabase(db.DBUtil, db.Conn, tr, dtIn, False, "")
        tr.Commit()
        Dim dt As DataTable = db.List("Select * From Printers Order by PrinterID")
        ' Printer 2, which is not in the incoming set, is removed, and printer 3 is added.
        Assert.Equal("1,3", Keys(dt, "PrinterID"))
        ' Printer 1 keeps its local device name, and the new printer 3 takes the incoming one.
        Assert.Equal("LocalDev,HQDev3", Keys(dt, "PrinterDeviceName"))
        Assert.Equal("Local98,HQ98", Keys(dt, "PrinterDeviceNameFor98"))
        ' Printer 1 keeps its local status of 1 over the incoming 0.
        Assert.Equal("1,1", Keys(dt, "PrinterStatus"))
    End Sub

    <Fact>
    Public Sub BranchChangeablePropertiesKeepTheirLocalValues()
        ' Properties 10 and 12 can change at the branch and 11 cannot. Shop 2 holds local values
        ' for all three.
        db.Exec("Delete From ProgramProperty; Delete From ProgramPropertyValue; " &
                "Insert INTO ProgramProperty(ProgramTypeID, PropertyID, CanChangeAtBranch) VALUES (1, 10, 1), (1, 11, 0), (1, 12, 1); " &
                "Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue, PropertyDateValue) VALUES " &
                "(1, 10, 2, 5, 'local', NULL), (1, 11, 2, 6, 'local', NULL), (1, 12, 2, 7, NULL, '2024-05-05')")
        Dim dtIn As DataTable = db.List("Select * From ProgramPropertyValue Where KeyID = -1")
        ' The keys are property and shop, and every row brings the text hq, the value 9 and the
        ' same date.
        For Each key As Integer() In {New Integer() {10, 2}, New Integer() {11, 2}, New Integer() {10, 3}, New Integer() {12, 2}}
            dtIn.Rows.Add(1, key(0), key(1), "hq", 9, #6/6/2024#)
        Next
        Dim tr As MySqlTransaction = db.Conn.BeginTransaction()
        ' The asserts read dtIn, so the call writes the local values into the incoming rows.
        ImportDataMySQL.SetProgramPropertyValueThatCanChangeAtBranch(db.DBUtil, db.Conn, tr, dtIn)
        tr.Commit()
        ' 11 cannot change at the branch, key 3 has no local value; a NULL local text gives "", a NULL local date 1/1/0001.
        Assert.Equal("5,9,9,7", Keys(dtIn, "PropertyValue"))
        Assert.Equal("local,hq,hq,", Keys(dtIn, "PropertyTextValue"))
        ' Column 5 holds the dates. The local date of row (12,2) replaces the incoming one.
        Assert.Equal(New Date() {Date.MinValue, #6/6/2024#, #6/6/2024#, #5/5/2024#}, New Date() {CDate(dtIn.Rows(0)(5)), CDate(dtIn.Rows(1)(5)), CDate(dtIn.Rows(2)(5)), CDate(dtIn.Rows(3)(5))})
    End Sub
End Class
