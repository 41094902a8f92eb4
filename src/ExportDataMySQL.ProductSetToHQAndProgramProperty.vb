Imports System.Data.SqlClient
Imports System.Windows.Forms

Imports MySql.Data.MySqlClient
Imports POSDBSQLFront.POSDBInspector

Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl

Imports AMS.Profile

Imports ComponentAce.Compression.Archiver.BaseArchiver
Imports ComponentAce.Compression.Archiver.ArchiveErrorEventArgs
Imports ComponentAce.Compression.Archiver.ProcessFileEventArgs

Partial Public Class ExportDataMySQL

    REM *****************************************************************************
    Public Shared Function ExportProductSetToBranchOldVersion(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsProduct As DataSet, ByVal shopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal strGroupOfSelectedProductID As String, ByVal dtAllTable As DataTable, ByVal manageDataType As ManageDataTypeMode) As DataSet
        ' Builds the product set sent to the branch shopID: company and level rows, then groups,
        ' departments, products, prices and components. Each step reads the IDs collected from the
        ' table before it. Every table goes into dsProduct under a fixed name, and
        ' DataSet.Tables.Add throws on a duplicate name, so a data set can pass through here only
        ' once.
        Dim dtProduct As New DataTable
        Dim i As Integer

        Dim transferDataDate As DateTime

        Dim strIDList As String
        Dim strSQL As String
        Dim strOtherCondition As String
        ' With neither date given, the product filter starts from the date
        ' GetLastestTransferDataDate returns. Otherwise the given bounds are pasted in as raw SQL,
        ' so each must already be a quoted MySQL date expression. The condition is used only for
        ' Products and CashOutProducts, and every other table is read in full for the shop.
        If exportFromDate = "" And exportToDate = "" Then
            transferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, 1, shopID, 1, manageDataType)
            strOtherCondition = " AND UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(transferDataDate) & " "
        Else
            strOtherCondition = ""
            If Not exportFromDate = "" Then
                strOtherCondition = " AND (UpdateDate >= " & exportFromDate & ") "
            End If
            If Not exportToDate = "" Then
                strOtherCondition = strOtherCondition & " AND (UpdateDate <= " & exportToDate & ") "
            End If
            If strOtherCondition = "" Then
                strOtherCondition = " AND (UpdateDate Is NOT NULL)) "
            End If
        End If

        REM Export CompanyProfile
        strSQL = "Select * From CompanyProfile Where CompanyID = " & shopID
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "CompanyProfile"
        dsProduct.Tables.Add(dtProduct)

        REM Export ProductLevel
        strSQL = "Select * From ProductLevel Where (ProductLevelID = " & shopID & " OR ProductLevelID = 1) Order by ProductLevelID "
        ' ProductLevel rows for both shopID and ID 1 are sent, ordered by ID.
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "ProductLevel"
        dsProduct.Tables.Add(dtProduct)

        REM Export SaleModeProductLevelProperty
        strSQL = "Select * From SaleModeProductLevelProperty Where ProductLevelID = " & shopID
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "SaleModeProductLevelProperty"
        dsProduct.Tables.Add(dtProduct)

        REM Export InventoryView
        strSQL = "Select * From InventoryView Where ViewFromProductLevelID = " & shopID
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "InventoryView"
        dsProduct.Tables.Add(dtProduct)

        REM Export ProductGroup
        strSQL = "Select * From ProductGroup Where ProductLevelID = " & shopID & " AND AddingFromBranch = 0 Order by ProductGroupID "
        ' Only groups with AddingFromBranch 0 are exported here. ExportProductSetToHQ reads the
        ' other side, the groups whose AddingFromBranch equals the shop.
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "ProductGroup"
        dsProduct.Tables.Add(dtProduct)

        ' Collects group IDs as "3, 7, ", and the Mid call below drops the trailing comma and
        ' space, giving "(3, 7)" for the IN list.
        strIDList = ""
        For i = 0 To dtProduct.Rows.Count - 1
            strIDList = strIDList & dtProduct.Rows(i)("ProductGroupID") & ", "
        Next
        ' An empty IN list is rejected by MySQL, so with no groups an ID = -1 query is run
        ' instead, and a ProductDept table with its columns is still added.
        If strIDList = "" Then
            strSQL = "Select * From ProductDept Where ProductDeptID = -1 "
        Else
            strIDList = "(" & Mid(strIDList, 1, Len(strIDList) - 2) & ")"
            strSQL = "Select * From ProductDept Where ProductGroupID IN " & strIDList & " AND AddingFromBranch = 0 Order by ProductDeptID "
        End If
        REM Export ProductDept
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "ProductDept"
        dsProduct.Tables.Add(dtProduct)


        strIDList = ""
        For i = 0 To dtProduct.Rows.Count - 1
            strIDList = strIDList & dtProduct.Rows(i)("ProductDeptID") & ", "
        Next
        ' With an empty strGroupOfSelectedProductID, every product of the collected departments
        ' that passes the date condition is exported. Otherwise only the listed products are sent,
        ' with no date or department filter. Both branches leave strIDList as a parenthesised
        ' product ID list for the price, package and component queries.
        If strGroupOfSelectedProductID = "" Then
            If strIDList = "" Or strIDList = ", " Then
                strSQL = "Select * From Products Where ProductID = -1 "
            Else
                strIDList = "(" & Mid(strIDList, 1, Len(strIDList) - 2) & ")"
                strSQL = "Select * From Products Where ProductDeptID IN " & strIDList & strOtherCondition & " AND AddingFromBranch = 0 Order by ProductID "

            End If
            dtProduct = dbUtil.List(strSQL, objCnn)
            dtProduct.TableName = "Products"
            dsProduct.Tables.Add(dtProduct)

            strIDList = ""
            For i = 0 To dtProduct.Rows.Count - 1
                strIDList = strIDList & dtProduct.Rows(i)("ProductID") & ", "
            Next
            If strIDList = "" Or strIDList = ", " Then
                ' (-1) keeps the later IN clauses valid when no products were found.
                strIDList = "(-1)"
            Else
                strIDList = "(" & Mid(strIDList, 1, Len(strIDList) - 2) & ")"
            End If
        Else
            ' strGroupOfSelectedProductID must be bare comma-separated IDs such as "5, 9". The
            ' parentheses are added here, and the text goes into the SQL as it stands.
            strIDList = "(" & strGroupOfSelectedProductID & ") "

            ' The selected products get the current time as UpdateDate before they are read, so
            ' both the exported rows and the database carry that stamp.
            strSQL = " Update Products " & _
                      "Set UpdateDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now) & _
                      " Where ProductID IN " & strIDList & " "
            dbUtil.sqlExecute(strSQL, objCnn)


            strSQL = "Select * From Products Where ProductID IN " & strIDList & "Order by ProductID "
            dtProduct = dbUtil.List(strSQL, objCnn)
            dtProduct.TableName = "Products"
            dsProduct.Tables.Add(dtProduct)
        End If

        REM Export ProductPrice
        strSQL = "Select * From ProductPrice Where ProductID IN " & strIDList 'In List of ProductID
        ' ProductPrice rows follow the product ID list from either branch and have no date
        ' condition of their own.
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "ProductPrice"
        dsProduct.Tables.Add(dtProduct)

        REM Exporting (PackageSessionComponent, PackageSessionProductDetail) if Exist
        If strIDList <> "" Then
            ' Package components are matched by ProductCode, not by ID, and only through products
            ' not marked Deleted. Distinct drops copies when several listed products share a code.
            strSQL = "Select Distinct ps.* From PackageSessionComponent ps, Products p Where p.ProductID IN " & strIDList & " AND ps.PackageProductCode = p.ProductCode AND  p.Deleted = 0 "
        Else
            strSQL = "Select * From PackageSessionComponent Where PackageProductCode = '' "
        End If
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "PackageSessionComponent"
        ' Both package tables are added only when they have rows, so whoever reads the data set
        ' must allow for them being absent.
        If Not dtProduct.Rows.Count = 0 Then
            dsProduct.Tables.Add(dtProduct)
        End If

        If strIDList <> "" Then
            strSQL = "Select * From PackageSessionProductDetail Where PackageProductID IN " & strIDList
        Else
            strSQL = "Select * From PackageSessionProductDetail Where PackageProductID = -1 "
        End If
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "PackageSessionProductDetail"
        If Not dtProduct.Rows.Count = 0 Then
            dsProduct.Tables.Add(dtProduct)
        End If

        REM Export PComponentGroup
        If strIDList <> "" Then
            strSQL = "Select * From PComponentGroup Where ProductID IN " & strIDList
        Else
            strSQL = "Select * From PComponentGroup Where ProductID = -1 "
        End If
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "PComponentGroup"
        dsProduct.Tables.Add(dtProduct)

        REM Export ProductComponent
        strIDList = ""
        For i = 0 To dtProduct.Rows.Count - 1
            strIDList = strIDList & dtProduct.Rows(i)("PGroupID") & ", "
        Next
        If strIDList = "" Or strIDList = ", " Then
            strSQL = "Select * From ProductComponent Where PGroupID = -1 "
        Else
            strIDList = "(" & Mid(strIDList, 1, Len(strIDList) - 2) & ")"
            strSQL = "Select * From ProductComponent Where PGroupID IN " & strIDList
        End If
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "ProductComponent"
        dsProduct.Tables.Add(dtProduct)

        REM Export CashOutProductDept to Branch
        If HasAdditionalFeature(dbUtil, objCnn, shopID, 23) = True Then
            strSQL = "Select * From CashOutProductDept Order by ProductDeptID "
            dtProduct = dbUtil.List(strSQL, objCnn)
            dtProduct.TableName = "CashOutProductDept"
            dsProduct.Tables.Add(dtProduct)

            REM Export Cash out products to branch
            strIDList = ""
            For i = 0 To dtProduct.Rows.Count - 1
                strIDList = strIDList & dtProduct.Rows(i)("ProductDeptID") & ", "
            Next
            If strIDList = "" Or strIDList = ", " Then
                strIDList = "(-1)"
            Else
                strIDList = "(" & Mid(strIDList, 1, Len(strIDList) - 2) & ")"
            End If
            strSQL = "Select * From CashOutProducts Where ProductDeptID IN " & strIDList & strOtherCondition & "Order by ProductID "
            dtProduct = dbUtil.List(strSQL, objCnn)
            dtProduct.TableName = "CashOutProducts"
            dsProduct.Tables.Add(dtProduct)
        End If


        REM Export ProductFixCommentData
        If IsTableExist(dtAllTable, "ProductFixCommentData") = True Then
            strSQL = "Select * From ProductFixCommentData "
            dtProduct = dbUtil.List(strSQL, objCnn)
            dtProduct.TableName = "ProductFixCommentData"
            dsProduct.Tables.Add(dtProduct)
        End If

        REM Export ProductGroupByComputer
        If IsTableExist(dtAllTable, "ProductGroupByComputer") = True Then
            ' Per-computer groups are limited to computers that ComputerAccess assigns to shopID.
            strSQL = "Select pg.* From ProductGroupByComputer pg, ComputerAccess ca Where pg.ComputerID = ca.ComputerID AND ca.ProductLevelID = " & shopID & " Order by pg.ComputerID "
            dtProduct = dbUtil.List(strSQL, objCnn)
            dtProduct.TableName = "ProductGroupByComputer"
            dsProduct.Tables.Add(dtProduct)
        End If


        REM Export ProductEndBillDetail
        If IsTableExist(dtAllTable, "ProductEndBillDetail") = True Then
            strSQL = "Select * From ProductEndBillDetail  Order by EndBillProductID "
            dtProduct = dbUtil.List(strSQL, objCnn)
            dtProduct.TableName = "ProductEndBillDetail"
            dsProduct.Tables.Add(dtProduct)
        End If

        ' The returned data set is dsProduct itself, with the new tables added.
        Return dsProduct
    End Function

    ''' <summary>
    ''' Sends back the groups, departments and products that the branch itself added, marked by
    ''' AddingFromBranch equal to shopID, together with their prices and components. Unlike
    ''' ExportProductSetToBranchOldVersion, it adds no company, level, package or cash-out tables.
    ''' The date condition again applies only to Products.
    ''' </summary>
    Public Shared Function ExportProductSetToHQ(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsProduct As DataSet, ByVal shopID As Integer, ByVal exportFromDate As String, ByVal exportToDate As String, ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim dtProduct As New DataTable
        Dim i As Integer

        Dim transferDataDate As DateTime

        Dim strIDList As String
        Dim strSQL As String
        Dim strOtherCondition As String
        If exportFromDate = "" And exportToDate = "" Then
            transferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, 1, shopID, 1, manageDataType)
            strOtherCondition = " AND UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(transferDataDate)
        Else
            strOtherCondition = ""
            If Not exportFromDate = "" Then
                strOtherCondition = " AND (UpdateDate >= " & exportFromDate & ") "
            End If
            If Not exportToDate = "" Then
                strOtherCondition = strOtherCondition & " AND (UpdateDate <= " & exportToDate & ") "
            End If
            If strOtherCondition = "" Then
                strOtherCondition = " AND (UpdateDate Is NOT NULL)) "
            End If
        End If

        REM Export ProductGroup
        strSQL = "Select * From ProductGroup Where ProductLevelID = " & shopID & " AND AddingFromBranch = " & shopID & " Order by ProductGroupID "
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "ProductGroup"
        dsProduct.Tables.Add(dtProduct)

        strIDList = ""
        For i = 0 To dtProduct.Rows.Count - 1
            strIDList = strIDList & dtProduct.Rows(i)("ProductGroupID") & ", "
        Next

        'Export ProductDept
        If strIDList = "" Then
            strSQL = "Select * From ProductDept Where ProductDeptID = -1 "
        Else
            strIDList = "(" & Mid(strIDList, 1, Len(strIDList) - 2) & ")"
            strSQL = "Select * From ProductDept Where ProductGroupID IN " & strIDList & " AND AddingFromBranch = " & shopID & " Order by ProductDeptID "
        End If
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "ProductDept"
        dsProduct.Tables.Add(dtProduct)

        strIDList = ""
        For i = 0 To dtProduct.Rows.Count - 1
            strIDList = strIDList & dtProduct.Rows(i)("ProductDeptID") & ", "
        Next
        'Export Products
        If strIDList = "" Or strIDList = ", " Then
            strSQL = "Select * From Products Where ProductID = -1 "
        Else
            strIDList = "(" & Mid(strIDList, 1, Len(strIDList) - 2) & ")"
            strSQL = "Select * From Products Where ProductDeptID IN " & strIDList & strOtherCondition & " AND AddingFromBranch = " & shopID & " Order by ProductID "
        End If
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "Products"
        dsProduct.Tables.Add(dtProduct)

        strIDList = ""
        For i = 0 To dtProduct.Rows.Count - 1
            strIDList = strIDList & dtProduct.Rows(i)("ProductID") & ", "
        Next

        'Export ProductPrice
        If strIDList = "" Or strIDList = ", " Then
            ' strIDList is cleared here rather than set to (-1), and that empty value is what
            ' sends the PComponentGroup query below to its ProductID = -1 branch.
            strIDList = ""
            strSQL = "Select * From ProductPrice Where ProductID = -1 "
        Else
            strIDList = "(" & Mid(strIDList, 1, Len(strIDList) - 2) & ")"
            strSQL = "Select * From ProductPrice Where ProductID IN " & strIDList 'In List of ProductID
        End If
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "ProductPrice"
        dsProduct.Tables.Add(dtProduct)

        REM Export PComponentGroup
        If strIDList <> "" Then
            strSQL = "Select * From PComponentGroup Where ProductID IN " & strIDList
        Else
            strSQL = "Select * From PComponentGroup Where ProductID = -1 "
        End If
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "PComponentGroup"
        dsProduct.Tables.Add(dtProduct)

        REM Export ProductComponent
        strIDList = ""
        For i = 0 To dtProduct.Rows.Count - 1
            strIDList = strIDList & dtProduct.Rows(i)("PGroupID") & ", "
        Next
        If strIDList = "" Or strIDList = ", " Then
            strSQL = "Select * From ProductComponent Where PGroupID = -1 "
        Else
            strIDList = "(" & Mid(strIDList, 1, Len(strIDList) - 2) & ")"
            strSQL = "Select * From ProductComponent Where PGroupID IN " & strIDList
        End If
        dtProduct = dbUtil.List(strSQL, objCnn)
        dtProduct.TableName = "ProductComponent"
        dsProduct.Tables.Add(dtProduct)

    

        Return dsProduct
    End Function
    REM *****************************************************************************
    Public Shared Function ExportProgramPropertySet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsProperty As DataSet, ByVal keyType As Integer, ByVal shopID As Integer) As DataSet
        ' Exports the property definitions of one key level and their values. keyType picks both
        ' the table names and the value filter: 1 takes all values, 2 only those whose KeyID is
        ' shopID, and 3 those whose KeyID is a computer that ComputerAccess links to the shop.
        Dim dtProperty As DataTable
        Dim strSQL As String
        Dim strOtherCondition As String
        Dim i As Integer
        REM Export ProgramProperty
        strSQL = "Select * From ProgramProperty Where KeyTypeID = " & keyType & " Order by ProgramTypeID, PropertyID "
        dtProperty = dbUtil.List(strSQL, objCnn)
        ' Any keyType other than 1, 2 or 3 leaves the table name as dbUtil.List set it.
        Select Case keyType
            Case 1
                dtProperty.TableName = "ProgramPropertyPropertyLevel"
            Case 2
                dtProperty.TableName = "ProgramPropertyShopLevel"
            Case 3
                dtProperty.TableName = "ProgramPropertyComputerLevel"
        End Select

        ' The key level is part of each table name, so one data set can hold the definitions and
        ' values of all three levels from three calls.
        dsProperty.Tables.Add(dtProperty)

        REM Export ProgramPropertyValue
        Select Case keyType
            Case 1
                strOtherCondition = ""
            Case 2
                strOtherCondition = " AND ppv.KeyID = " & shopID
            Case 3
                strSQL = "Select ComputerID From ComputerAccess Where ProductLevelID = " & shopID
                dtProperty = dbUtil.List(strSQL, objCnn)

                strOtherCondition = ""
                ' For computers 11 and 12 this builds "11, 12, ", which is trimmed to " AND
                ' ppv.KeyID IN (11, 12) ".
                For i = 0 To dtProperty.Rows.Count - 1
                    strOtherCondition = strOtherCondition & dtProperty.Rows(i)("ComputerID") & ", "
                Next
                If Not strOtherCondition = "" Then
                    strOtherCondition = " AND ppv.KeyID IN (" & Mid(strOtherCondition, 1, Len(strOtherCondition) - 2) & ") "
                Else
                    ' With no computers the IN list would be empty, which MySQL rejects, so KeyID
                    ' = -1 is used instead.
                    strOtherCondition = " AND ppv.KeyID = -1 "
                End If

            Case Else
                strOtherCondition = ""
        End Select
        ' Values are joined to definitions of the same key type on ProgramTypeID and PropertyID.
        ' Distinct keeps one copy of a value row that matches more than one definition.
        strSQL = "Select Distinct ppv.* From ProgramProperty pp, ProgramPropertyValue ppv Where pp.KeyTypeID = " & keyType & " AND pp.ProgramTypeID = ppv.ProgramTypeID AND  pp.PropertyID = ppv.PropertyID " & strOtherCondition & " Order by ppv.ProgramTypeID, ppv.PropertyID, ppv.KeyID "
        dtProperty = dbUtil.List(strSQL, objCnn)

        Select Case keyType
            Case 1
                dtProperty.TableName = "ProgramPropertyValuePropertyLevel"
            Case 2
                dtProperty.TableName = "ProgramPropertyValueShopLevel"
            Case 3
                dtProperty.TableName = "ProgramPropertyValueComputerLevel"
        End Select

        dsProperty.Tables.Add(dtProperty)

        Return dsProperty
    End Function
    REM XXXXXXXXXXXXXXXXXXXXXXXXXXX Create All Product of Master Shop Level to Check Dept of Shop XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
    Public Shared Function CreateTempTableForAllProductInMasterShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal masterShopID As Integer) As Integer
        ' Fills the work table ProductInShop with the ID and Deleted flag of every product whose
        ' department's group belongs to masterShopID. The name has no per-computer suffix, and the
        ' table stays in the database until DropTempTableForAllProductInMasterShop removes it.
        Dim strSQL As String
        REM Creating temp table 
        strSQL = "Drop Table If Exists ProductInShop; "
        ' Dropping first clears rows left by an earlier master shop, so the Create always starts
        ' from an empty table.
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists ProductInShop (ProductID int NOT NULL, Deleted tinyint); "
        dbUtil.sqlExecute(strSQL, objCnn)

        REM Insert Data into Temp Table
        strSQL = "Insert INTO ProductInShop(ProductID, Deleted) " & _
                 "Select p.ProductID, p.Deleted From Products p, ProductDept pd, ProductGroup pg " & _
                 "Where p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND  pg.ProductLevelID = " & masterShopID
        ' Products reach the table only through ProductDept and ProductGroup, so a product whose
        ' department or group row is missing is left out.
        dbUtil.sqlExecute(strSQL, objCnn)

    End Function
    REM XXXXXXXXXXXXXXXXXXXXXXXXXXX Drop Temp Table of Master Shop Level to Check Dept of Shop XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
    Public Shared Function DropTempTableForAllProductInMasterShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim strSQL As String
        ' Drop If Exists lets this run even when the table was never created.
        strSQL = "Drop Table If Exists ProductInShop; "
        dbUtil.sqlExecute(strSQL, objCnn)
    End Function

    REM *****************************************************************************
    Public Shared Function ExportQuestionDefineStructureData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsUDD As DataSet, ByVal toShopID As Integer) As DataSet
        ' Question definitions, groups and options are exported whole. Only QuestionShopLink is
        ' limited to toShopID.
        Dim dtQuestion As New DataTable
        Dim strSQL As String
        REM Export QuestionDefineData
        strSQL = "Select * From QuestionDefineData "
        dtQuestion = dbUtil.List(strSQL, objCnn)
        dtQuestion.TableName = "QuestionDefineData"
        dsUDD.Tables.Add(dtQuestion)

        REM Export QuestionDefineDataGroup
        strSQL = "Select * From QuestionDefineDataGroup "
        dtQuestion = dbUtil.List(strSQL, objCnn)
        dtQuestion.TableName = "QuestionDefineDataGroup"
        dsUDD.Tables.Add(dtQuestion)

        REM Export QuestionDefineOption
        strSQL = "Select * From QuestionDefineOption "
        dtQuestion = dbUtil.List(strSQL, objCnn)
        dtQuestion.TableName = "QuestionDefineOption"
        dsUDD.Tables.Add(dtQuestion)

        REM Export QuestionShopLink
        strSQL = "Select * From QuestionShopLink Where ShopID = " & toShopID
        dtQuestion = dbUtil.List(strSQL, objCnn)
        dtQuestion.TableName = "QuestionShopLink"
        dsUDD.Tables.Add(dtQuestion)

        Return dsUDD
    End Function

End Class
