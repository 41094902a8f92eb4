''' <summary>
''' Import product-set specifics at a branch (over-write tables, out-of-stock, per-computer groups, package components).
''' </summary>
Public Class ProductSetBranchTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' The class fixture is shared by every test in the class, so each test that reads database
    ''' tables deletes or overwrites their rows before it asserts.
    ''' </summary>
    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        ' xUnit passes the same fixture instance to each test's constructor call, so the
        ' connection and the data in it live across the tests.
        db = fixture
    End Sub

    ''' <summary>
    ''' Builds a one-column integer table with the given table and column names and one row per id.
    ''' With no ids it gives an empty table that still has the schema, which the shop-7 call in the
    ''' computer-group test relies on.
    ''' </summary>
    Private Shared Function IdTable(ByVal name As String, ByVal column As String, ByVal ParamArray ids As Integer()) As DataTable
        Dim dt As New DataTable(name)
        dt.Columns.Add(column, GetType(Integer))
        For Each id As Integer In ids
            dt.Rows.Add(id)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Only the over-write tables are cut down to the updated products. ProductShopOverWrite holds
    ''' 1 to 4 and keeps 1 and 3. productpriceoverwrite holds 2 and 4, so it keeps nothing.
    ''' ProductComponent keeps 2 and 4 although neither product was updated.
    ''' </summary>
    <Fact>
    Public Sub RemoveNotUpdateProduct_DropsOverWriteRowsOfProductsNotImported()
        Dim ds As New DataSet
        ds.Tables.Add(IdTable("ProductShopOverWrite", "ProductID", 1, 2, 3, 4))
        ds.Tables.Add(IdTable("productpriceoverwrite", "ProductID", 2, 4))
        ds.Tables.Add(IdTable("ProductComponent", "ProductID", 2, 4))
        ' Products 1 and 3 stand for what this import updated. Over-write rows for any other
        ' product ID are expected to be dropped.
        Dim updatedProducts As DataTable = IdTable("Products", "ProductID", 1, 3)

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.RemoveNotUpdateProductInOverWriteDataTable(db.DBUtil, db.Conn, tr, updatedProducts, ds)
            tr.Commit()
        End Using

        Assert.Equal("1,3", Keys(ds.Tables("ProductShopOverWrite"), "ProductID"))
        Assert.Equal(0, ds.Tables("productpriceoverwrite").Rows.Count)
        Assert.Equal("2,4", Keys(ds.Tables("ProductComponent"), "ProductID"))   ' not an over-write table
    End Sub

    ''' <summary>
    ''' The branch's own Products flag replaces the received one for each product the branch has.
    ''' Product 1 arrives as 0 and becomes 1, product 2 arrives as 1 and becomes 0, and product 9,
    ''' which the branch lacks, keeps its 1.
    ''' </summary>
    <Fact>
    Public Sub SetIsOutOfStock_CopiesTheBranchFlagIntoReceivedRows()
        db.Exec("Delete From Products; Insert INTO Products(ProductID, IsOutOfStock) VALUES (1, 1), (2, 0)")
        Dim overWrite As New DataTable("ProductShopOverWrite")
        overWrite.Columns.Add("ProductID", GetType(Integer))
        overWrite.Columns.Add("IsOutOfStock", GetType(Integer))
        overWrite.Rows.Add(1, 0)
        overWrite.Rows.Add(2, 1)
        overWrite.Rows.Add(9, 1)
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' "0" is the result string the test expects from a successful call.
            Assert.Equal("0", ImportDataMySQL.SetIsOutOfStockForProductOverWrite(db.DBUtil, db.Conn, tr, overWrite, False, ""))
            ' The clone has the columns but no rows, and the call must still return "0", so an
            ' empty received table is accepted.
            Assert.Equal("0", ImportDataMySQL.SetIsOutOfStockForProductOverWrite(db.DBUtil, db.Conn, tr, overWrite.Clone(), False, ""))
            tr.Commit()
        End Using
        Assert.Equal("1,0,1", Keys(overWrite, "IsOutOfStock"))   ' product 9 is not at the branch and keeps its value
    End Sub

    ''' <summary>
    ''' This is a full round trip: HQ exports shop 2's product set into a dataset, the branch
    ''' changes its own row, and the dataset is then imported as a branch.
    ''' </summary>
    <Fact>
    Public Sub ProductSetImportedAtTheBranchTakesTheShopsProductRowAndKeepsItsOutOfStockFlag()
        For Each t As String In {"ProductLevel", "ProductGroup", "ProductDept", "Products", "ProductShopOverWrite", "TransferDataLog", "TransferDataType"}
            db.Exec("Delete From " & t)
        Next
        ' Level 1 is master shop 5 and level 2 links to it through MasterShopLink 5. Level 2's
        ' over-write row gives product 1000 the code B1000 in place of the master's A1000.
        db.Exec("Insert INTO ProductLevel(ProductLevelID, MasterShop, MasterShopLink) VALUES (1, 5, 0), (2, 0, 5); " &
                "Insert INTO ProductGroup(ProductGroupID, ProductLevelID, AddingFromBranch) VALUES (10, 1, 0); " &
                "Insert INTO ProductDept(ProductDeptID, ProductGroupID, AddingFromBranch) VALUES (100, 10, 0); " &
                "Insert INTO Products(ProductID, ProductCode, ProductDeptID, AddingFromBranch, IsOutOfStock, UpdateDate) VALUES (1000, 'A1000', 100, 0, 0, NOW()); " &
                "Insert INTO ProductShopOverWrite(ProductLevelID, ProductID, ProductCode, ProductDeptID, AddingFromBranch, IsOutOfStock, UpdateDate) VALUES (2, 1000, 'B1000', 100, 0, 0, NOW()); " &
                "Insert INTO TransferDataLog(LogID, GroupType, DataType, FromShopID, DestinationShopID, StaffID, LogDateTime, IsFromLastUpdate, ResultCode, FileName) VALUES (1, 1, 1, 1, 2, 0, NOW(), 1, 1, '')")
        ' Seeds the dataset with the detail of transfer log 1 before the product set is added to
        ' the same dataset.
        Dim ds As DataSet = ExportDataMySQL.ExportTransferLogDetail(db.DBUtil, db.Conn, New DataSet, 1, 1, 1, 0, ProgramFor.HeadQuarter, ManageDataTypeMode.NormalMode)
        ' Empty date and selection strings are passed for shop 2, together with the list of all
        ' table names.
        ds = ExportDataMySQL.ExportProductSetToBranch(db.DBUtil, db.Conn, ds, 2, "", "", "", ExportDataMySQL.ListAllTableName(db.DBUtil, db.Conn), ManageDataTypeMode.NormalMode)

        ' The branch marked the product out of stock; the import keeps that and takes the shop's own code.
        db.Exec("Update Products Set IsOutOfStock = 1")
        ' Creates the temporary transfer-log table for the current import before the dataset is
        ' written.
        ManageTransferLogMySQL.CreateTransferLogTempForCurrentImport(db.DBUtil, db.Conn)
        Dim r As String = ""
        ' r receives the import's message and is shown if the call returns False.
        Assert.True(UpdateDataSetInToDatabase(db.Conn, "", ds, ProgramFor.Branch, 0, 0, False, False, r), r)
        ' The expected row reads as ID:code:department:flag. It takes B1000 from the shop's
        ' over-write row and keeps IsOutOfStock 1 from the branch.
        Assert.Equal("1000:B1000:100:1", db.Sets("Products.ProductID.ProductCode.ProductDeptID.IsOutOfStock"))
    End Sub

    ''' <summary>
    ''' Before the call the counts are 10x1, 11x1, 20x1 and 30x3. Shop 5 owns computers 10 and 11,
    ''' and the received rows are 10, 10 and 30. Computer 10 ends with two rows, 11 with none, and
    ''' 30 with one, because 30 was received even though no shop owns it. Computer 20 belongs to
    ''' shop 6 and is left alone.
    ''' </summary>
    <Fact>
    Public Sub UpdateDataForComputerByProductGroup_ReplacesGroupsOfShopAndReceivedComputers()
        db.Exec("Delete From ComputerAccess; Delete From ProductGroupByComputer;" &
                "Insert INTO ComputerAccess(ComputerID, ProductLevelID) VALUES (10, 5), (11, 5), (20, 6);" &
                "Insert INTO ProductGroupByComputer(ComputerID) VALUES (10), (11), (20), (30), (30), (30)")
        ' Gives one "IDxN" item per computer, in ComputerID order, so deletions and inserts both
        ' show up in a single string.
        Dim counts As String = "Select Group_Concat(Concat(ComputerID, 'x', n) Order by ComputerID) From " &
                               "(Select ComputerID, Count(*) n From ProductGroupByComputer Group by ComputerID) c"
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdateDataForComputerByProductGroup(db.DBUtil, db.Conn, tr, IdTable("ProductGroupByComputer", "ComputerID", 10, 10, 30), 5, False, "")
            ' Computer 11 of shop 5 had no received rows and lost its groups; 20 is another shop's.
            Assert.Equal("10x2,20x1,30x1", CStr(db.Scalar(counts)))

            ' A shop with no computers and no received rows changes nothing.
            ImportDataMySQL.UpdateDataForComputerByProductGroup(db.DBUtil, db.Conn, tr, IdTable("ProductGroupByComputer", "ComputerID"), 7, False, "")
            tr.Commit()
        End Using
        ' After the commit the counts are unchanged, so the call for shop 7 with no received rows
        ' neither deleted nor inserted anything.
        Assert.Equal("10x2,20x1,30x1", CStr(db.Scalar(counts)))
    End Sub

    ''' <summary>
    ''' The components of each received package code are replaced by the received rows. A goes from
    ''' three rows to two, B'1 stays at one, and C, which was not received, is kept.
    ''' </summary>
    <Fact>
    Public Sub UpdatePackageSessionComponent_ReplacesComponentsOfReceivedPackages()
        ' The doubled quote in SQL stores the code B'1. The received table uses the same code, so
        ' the import has to handle a quote inside a package code.
        db.Exec("Delete From PackageSessionComponent; Insert INTO PackageSessionComponent(PackageProductCode) VALUES ('A'), ('A'), ('A'), ('B''1'), ('C')")
        Dim received As New DataTable("PackageSessionComponent")
        received.Columns.Add("PackageProductCode", GetType(String))
        For Each code As String In {"A", "A", "B'1"}
            received.Rows.Add(code)
        Next
        Dim codes As String = "Select Group_Concat(PackageProductCode Order by PackageProductCode) From PackageSessionComponent"
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ImportDataMySQL.UpdatePackageSessionComponentIntoDatabase(db.DBUtil, db.Conn, tr, received, False, "")
            Assert.Equal("A,A,B'1,C", CStr(db.Scalar(codes)))

            ' No received rows: nothing is deleted.
            Assert.Equal("", ImportDataMySQL.UpdatePackageSessionComponentIntoDatabase(db.DBUtil, db.Conn, tr, received.Clone(), False, ""))
            tr.Commit()
        End Using
        Assert.Equal("A,A,B'1,C", CStr(db.Scalar(codes)))
    End Sub

End Class
