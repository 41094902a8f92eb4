' Gathers data from a MySQL point-of-sale database so it can be exported to head office, a web
' service or individual terminals, and reads the settings that decide how each export behaves.
' Every shared function takes a CDBUtil and an open connection, builds SQL text and runs it
' through dbUtil.List or dbUtil.sqlExecute. Queried rows come back as DataTables that are renamed
' and added to a DataSet the caller supplies, so the table names act as the keys later export
' steps look up. Settings are single rows in ProgramPropertyValue, selected by ProgramTypeID,
' PropertyID and KeyID, and a missing row becomes a fixed default. The sync export must clear its
' staging rows for an export key before refilling them, and the VSmart sale export reads from an
' ExportSaleTransaction table for the login computer that has to be filled beforehand.
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil

Imports pRoMiSe_ManageData_Class.ManageDataMode
Imports pRoMiSe_ManageData_Class.ManageDataFileAndFolderModule
Imports pRoMiSeMySQLBackupAndRestore.pRoMiSeBackupAndRestoreMySQLData

Partial Public Class ExportDataMySQL

    ''' <summary>
    ''' Null and empty input both return an empty string, so callers can wrap the result in quotes
    ''' without a null check. Any other text goes through MySqlHelper.EscapeString so it can sit
    ''' inside single quotes in the SQL text.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(value)
    End Function

    ''' <summary>
    ''' Copies company, product, material and unit master data into dsCopy as one table per source,
    ''' each named after its source table, and returns the same DataSet it was given.
    ''' DataSet.Tables.Add throws if a table with that name is already there, so dsCopy must not
    ''' already hold any of these names. Only the level, group, dept and product queries are ordered
    ''' by ID; the other tables come back in server order.
    ''' </summary>
    Public Shared Function CopyAllProductAndMaterialSet(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal dsCopy As DataSet) As DataSet
        Dim dtCopy As New DataTable
        Dim sqlString As String

        'Retrieve CompanyProfile
        sqlString = "Select * From CompanyProfile "
        ' dbUtil.List hands back a new table each time, so the name is set on that new table
        ' before it is added to the set.
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "CompanyProfile"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve ProductLevel
        sqlString = "Select * From ProductLevel Order by ProductLevelID "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "ProductLevel"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve Inventory View
        sqlString = "Select * From InventoryView "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "InventoryView"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve ProductGroup
        sqlString = "Select * From ProductGroup Order by ProductGroupID "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "ProductGroup"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve ProductDept
        sqlString = "Select * From ProductDept Order by ProductDeptID "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "ProductDept"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve Products
        sqlString = "Select * From Products Order by ProductID "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "Products"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve ProductPrice
        sqlString = "Select * From ProductPrice "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "ProductPrice"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve ProductComponent
        sqlString = "Select * From PComponentGroup "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "PComponentGroup"
        dsCopy.Tables.Add(dtCopy)

        ' PComponentGroup and ProductComponent are copied as a pair under the one
        ' product-component heading.
        sqlString = "Select * From ProductComponent "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "ProductComponent"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve MaterialGroup
        sqlString = "Select * From MaterialGroup "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "MaterialGroup"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve MaterialDept
        sqlString = "Select * From MaterialDept "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "MaterialDept"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve Materials
        sqlString = "Select * From Materials "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "Materials"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve MaterialComponent
        sqlString = "Select * From MaterialComponent "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "MaterialComponent"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve UnitLarge
        sqlString = "Select * From UnitLarge "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "UnitLarge"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve UnitSmall
        sqlString = "Select * From UnitSmall "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "UnitSmall"
        dsCopy.Tables.Add(dtCopy)

        'Retrieve UnitRatio
        sqlString = "Select * From UnitRatio "
        dtCopy = dbUtil.List(sqlString, objCnn)
        dtCopy.TableName = "UnitRatio"
        dsCopy.Tables.Add(dtCopy)



        ' Returns the DataSet it was given, now holding the added tables, not a copy.
        Return dsCopy

    End Function

    ''' <summary>
    ''' Reads a per-shop feature flag from ProgramPropertyValue, with ProgramTypeID 1 and the shop
    ''' as KeyID. A missing row means off. Only a stored value of exactly 1 means on, so a value of
    ''' 2 also returns False.
    ''' </summary>
    Public Shared Function HasAdditionalFeature(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                ByVal objCnn As MySqlConnection, _
                                                ByVal productLevelID As Integer, _
                                                ByVal featureID As Integer) As Boolean
        Dim dt As New DataTable
        Dim sqlString As String

        sqlString = "Select PropertyValue From ProgramPropertyValue Where ProgramTypeID = 1 AND PropertyID = " & featureID & " AND KeyID = " & productLevelID
        dt = dbUtil.List(sqlString, objCnn)

        If dt.Rows.Count = 0 Then
            Return False
        End If

        ' If several rows match, only the first one returned is checked.
        If dt.Rows(0)("PropertyValue") = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Uses the same lookup as HasAdditionalFeature but returns the stored number itself. A missing
    ''' row gives 0, so callers cannot tell a missing row from a stored 0.
    ''' </summary>
    Public Shared Function GetAdditionalFeatureValue(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                     ByVal objCnn As MySqlConnection, _
                                                     ByVal productLevelID As Integer, _
                                                     ByVal featureID As Integer) As Integer
        Dim dt As New DataTable
        Dim sqlString As String

        sqlString = "Select PropertyValue From ProgramPropertyValue Where ProgramTypeID = 1 AND PropertyID = " & featureID & " AND KeyID = " & productLevelID
        dt = dbUtil.List(sqlString, objCnn)

        If dt.Rows.Count = 0 Then
            Return 0
        End If

        ' CInt of a NULL PropertyValue throws InvalidCastException, so a row whose PropertyValue
        ' is NULL fails here.
        Return CInt(dt.Rows(0)("PropertyValue"))

    End Function

    ''' <summary>
    ''' Uses the same per-shop lookup but returns the text column. PropertyValue is selected but
    ''' never read.
    ''' </summary>
    Public Shared Function GetAdditionalFeatureTextValue(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                         ByVal objCnn As MySqlConnection, _
                                                         ByVal productLevelID As Integer, _
                                                         ByVal featureID As Integer) As String
        Dim dt As New DataTable
        Dim sqlString As String

        sqlString = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 1 AND PropertyID = " & featureID & " AND KeyID = " & productLevelID
        dt = dbUtil.List(sqlString, objCnn)

        ' A missing row and a NULL PropertyTextValue both return an empty string, so callers
        ' cannot tell them apart.
        If dt.Rows.Count = 0 Then
            Return ""
        End If

        If IsDBNull(dt.Rows(0)("PropertyTextValue")) Then
            Return ""
        End If

        Return CStr(dt.Rows(0)("PropertyTextValue"))

    End Function

    ''' <summary>
    ''' Builds one sync batch for a shop. It clears the staging rows for exportKey, copies up to 500
    ''' pending log rows (SyncSuccess = 0) into SyncDataForExport under that key, returns the
    ''' distinct sync types of the batch through dtSyncDataType, and adds the full log rows to
    ''' dsSyncData as SyncDataLogFront. The staging rows stay in place after the method returns; the
    ''' next call with the same key deletes them.
    ''' </summary>
    Public Shared Function SyncData_ExportSyncData(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                   ByVal objCnn As MySqlConnection, _
                                                   ByVal exportKey As String, _
                                                   ByVal dsSyncData As DataSet, _
                                                   ByVal fromShopID As Integer, _
                                                   ByRef dtSyncDataType As DataTable) As DataSet

        Dim sqlString As String
        Dim dtTemp As DataTable

        ' Clearing first keeps rows left by an earlier run under the same key out of this batch's
        ' type list and join.
        SyncData_DeleteDataFromSyncDataForExport(dbUtil, objCnn, exportKey)

        ' The batch is capped at 500 rows with no ORDER BY, so the server decides which pending
        ' rows are taken. Nothing here sets SyncSuccess, so calling again without marking rows
        ' elsewhere picks up rows that were already staged.
        sqlString = "Insert INTO SyncDataForExport(ExportID, SyncID, ProductLevelID, SyncType) " & _
                    "Select " & _
                    "'" & EscapeSqlText(exportKey) & "', " & _
                    "SyncID, " & _
                    "ProductLevelID, " & _
                    "SyncType " & _
                    "From SyncDataLogFront " & _
                    "Where " & _
                    "ProductLevelID = " & fromShopID & " AND " & _
                    "SyncSuccess = 0 " & _
                    "Limit 0, 500 "

        dbUtil.sqlExecute(sqlString, objCnn)

        sqlString = "Select Distinct SyncType " & _
                    "From SyncDataForExport " & _
                    "Where ExportID = " & "'" & EscapeSqlText(exportKey) & "' "

        ' This is returned ByRef so the caller learns which sync types are in the batch. It is an
        ' empty table when no rows are pending for the shop.
        dtSyncDataType = dbUtil.List(sqlString, objCnn)

        ' A log row is returned only when both its SyncID and its ProductLevelID match a staged
        ' row, so the result holds exactly this batch's rows for the source shop.
        sqlString = "Select sf.* From " & _
                    "SyncDataForExport se, SyncDataLogFront sf " & _
                    "Where " & _
                    "se.ExportID = '" & EscapeSqlText(exportKey) & "' AND " & _
                    "se.SyncID = sf.SyncID AND " & _
                    "se.ProductLevelID = sf.ProductLevelID "

        dtTemp = dbUtil.List(sqlString, objCnn)
        dtTemp.TableName = "SyncDataLogFront"
        dsSyncData.Tables.Add(dtTemp)

        Return dsSyncData


    End Function

    ''' <summary>
    ''' Removes the staging rows for one export key. No return value is assigned, so callers always
    ''' get the Integer default of 0.
    ''' </summary>
    Public Shared Function SyncData_DeleteDataFromSyncDataForExport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                    ByVal objCnn As MySqlConnection, _
                                                                    ByVal exportKey As String) As Integer

        Dim sqlString As String

        sqlString = "Delete From SyncDataForExport Where ExportID = '" & EscapeSqlText(exportKey) & "' "
        dbUtil.sqlExecute(sqlString, objCnn)


    End Function

    ''' <summary>
    ''' Reads the global sale-export-via-web-service setting (ProgramTypeID 7, KeyID 1). It returns
    ''' True only when PropertyValue is 1. PropertyTextValue sets the two ByRef logging flags: "1"
    ''' turns on the document log only, "2" turns on both logs, and any other number, non-numeric
    ''' text or NULL turns both off.
    ''' </summary>
    Public Shared Function IsExportSaleDataToWebService(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                        ByVal objCnn As MySqlConnection, _
                                                        ByRef saveRecordDocumentLog As Boolean, _
                                                        ByRef saveSQLLog As Boolean) As Boolean
        Dim dt As New DataTable
        Dim sqlString As String
        Dim propertyTextValue As String

        sqlString = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 7 AND PropertyID = " & MANAGEDATA_EXPORTSALEDATA_VIA_WEBSERVICE & " AND KeyID = 1 "
        dt = dbUtil.List(sqlString, objCnn)

        ' This is reset before the early return, so the document-log flag is False even when the
        ' setting row is missing. saveSQLLog is left as the caller passed it in that case.
        saveRecordDocumentLog = False

        If dt.Rows.Count = 0 Then
            Return False
        End If

        If IsDBNull(dt.Rows(0)("PropertyTextValue")) Then
            ' NULL is swapped for "" only in the local DataTable cell, not in the database, so
            ' that the CStr below does not throw.
            dt.Rows(0)("PropertyTextValue") = ""
        End If

        propertyTextValue = CStr(dt.Rows(0)("PropertyTextValue"))

        ' With text "2", both flags become True. With text "abc", IsNumeric fails and both become
        ' False.
        If IsNumeric(propertyTextValue) Then
            Select Case CInt(propertyTextValue)
                Case 1
                    saveRecordDocumentLog = True
                    saveSQLLog = False
                Case 2
                    saveRecordDocumentLog = True
                    saveSQLLog = True
                Case Else
                    saveRecordDocumentLog = False
                    saveSQLLog = False
            End Select
        Else
            saveRecordDocumentLog = False
            saveSQLLog = False
        End If

        ' The on/off result comes from PropertyValue alone and does not depend on the text value
        ' that set the logging flags.
        If dt.Rows(0)("PropertyValue") = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Reads the global "only sale data with AlreadyExportToHQ = 0" web-service setting. A missing
    ''' row or any value other than 1 gives False.
    ''' </summary>
    Public Shared Function IsExportSaleDataOnlyAlreadyExportToHQIs0ToWebService(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                               ByVal objCnn As MySqlConnection) As Boolean
        Dim dt As New DataTable
        Dim sqlString As String

        sqlString = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 7 AND PropertyID = " & MANAGEDATA_EXPORTONLYALREADYEXPORTTOHQ0_WEBSERVICE & " AND KeyID = 1 "
        dt = dbUtil.List(sqlString, objCnn)

        If dt.Rows.Count = 0 Then
            Return False
        End If

        If dt.Rows(0)("PropertyValue") = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' This overload does the same lookup but passes objTrans, so the read runs inside the caller's
    ''' open transaction on objCnn. Its logic must stay the same as the overload without a
    ''' transaction.
    ''' </summary>
    Public Shared Function IsExportSaleDataOnlyAlreadyExportToHQIs0ToWebService(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                               ByVal objCnn As MySqlConnection, _
                                                                               ByVal objTrans As MySqlTransaction) As Boolean
        Dim dt As New DataTable
        Dim sqlString As String

        sqlString = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 7 AND PropertyID = " & MANAGEDATA_EXPORTONLYALREADYEXPORTTOHQ0_WEBSERVICE & " AND KeyID = 1 "
        dt = dbUtil.List(sqlString, objCnn, objTrans)

        If dt.Rows.Count = 0 Then
            Return False
        End If

        If dt.Rows(0)("PropertyValue") = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Reads the back-office product-price-group setting (ProgramTypeID 2). Unlike the checks that
    ''' require exactly 1, any non-zero value counts as on, so 2 returns True.
    ''' </summary>
    Public Shared Function IsExportProductPriceUsingProductPriceGroup(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                      ByVal objCnn As MySqlConnection) As Boolean
        Dim dt As New DataTable
        Dim sqlString As String

        sqlString = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 2 AND PropertyID = " & BACKOFFICE_USEPRODUCTPRICEGROUP & " AND KeyID = 1 "
        dt = dbUtil.List(sqlString, objCnn)

        If dt.Rows.Count = 0 Then
            Return False
        End If

        If dt.Rows(0)("PropertyValue") <> 0 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Of these setting checks, only this one defaults to True when the row is missing. Writing the
    ''' auto-import XML is therefore on unless a row exists with PropertyValue 0.
    ''' </summary>
    Public Shared Function IsWriteXMLForAutoImportDataSet(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                          ByVal objCnn As MySqlConnection) As Boolean

        Dim dt As New DataTable
        Dim sqlString As String

        sqlString = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 7 AND PropertyID = " & MANAGEDATA_WRITEXMLFILEFORAUTOIMPORTDATA & " AND KeyID = 1 "
        dt = dbUtil.List(sqlString, objCnn)

        If dt.Rows.Count = 0 Then
            Return True
        End If

        If dt.Rows(0)("PropertyValue") <> 0 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the stored additional-data-type number as is, or 0 when the setting row is missing.
    ''' A NULL value makes CInt throw.
    ''' </summary>
    Public Shared Function ExportAdditionalDataType(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                       ByVal objCnn As MySqlConnection) As Integer

        Dim dt As DataTable
        Dim sqlString As String

        sqlString = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 7 AND PropertyID = " & MANAGEDATA_EXPORTIMPORTADDITIONALDATATYPE & " AND KeyID = 1 "
        dt = dbUtil.List(sqlString, objCnn)

        If dt.Rows.Count = 0 Then
            Return 0
        End If

        Return CInt(dt.Rows(0)("PropertyValue"))

    End Function

    ''' <summary>
    ''' Despite the Is prefix, this returns the stored Integer rather than a Boolean: 0 when the row
    ''' is missing, otherwise whatever is stored.
    ''' </summary>
    Public Shared Function IsSkipImportInventoryDataFromWebService(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                   ByVal objCnn As MySqlConnection) As Integer

        Dim dt As DataTable
        Dim sqlString As String

        sqlString = "Select PropertyValue, PropertyTextValue From ProgramPropertyValue Where ProgramTypeID = 7 AND PropertyID = " & MANAGEDATA_SKIPIMPORTINVENTORY_FROM_WEBSERVICE & " AND KeyID = 1 "
        dt = dbUtil.List(sqlString, objCnn)

        If dt.Rows.Count = 0 Then
            Return 0
        End If

        Return CInt(dt.Rows(0)("PropertyValue"))

    End Function

    ''' <summary>
    ''' Any exception from the query, such as a missing table, is caught and an empty DataTable with
    ''' no columns is returned. Callers should test Rows.Count before reading columns.
    ''' </summary>
    Public Shared Function GetTableNameForExportDataToEachComputer(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                   ByVal objCnn As MySqlConnection) As DataTable

        Dim dt As DataTable
        Dim sqlString As String

        sqlString = "Select * From TransferDataToComputer_TableName Order By TableName "
        Try
            dt = dbUtil.List(sqlString, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Lists non-deleted computers of ComputerType 0 that have ComputerAccess to the shop. Only
    ''' ComputerName columns are returned. A computer appears once for each matching access row.
    ''' </summary>
    Public Shared Function GetAllComputerInShop(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                ByVal objCnn As MySqlConnection, _
                                                ByVal shopID As Integer) As DataTable

        Dim sqlString As String

        sqlString = "Select c.* " & _
                    "From ComputerAccess ca, ComputerName c " & _
                    "Where " & _
                    "ca.ComputerID = c.ComputerID AND " & _
                    "ca.ProductLevelID = " & shopID & " AND " & _
                    "c.Deleted = 0 AND  " & _
                    "c.ComputerType = 0 "

        Return dbUtil.List(sqlString, objCnn)

    End Function

    ''' <summary>
    ''' Adds the shop's log rows for one LogID that have ExportToComputerID 0, as table
    ''' TransferDataToComputer_Log. The dump file name is attached to every row as the constant
    ''' column DumpConfigDataFileName, so the receiver knows which dump goes with the log.
    ''' </summary>
    Public Shared Function ExportTransferDataToComputerLogDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                 ByVal objCnn As MySqlConnection, _
                                                                 ByVal dsLog As DataSet, _
                                                                 ByVal logID As Integer, _
                                                                 ByVal fromShopID As Integer, _
                                                                 ByVal dumpDataFileName As String) As DataSet
        Dim dt As DataTable
        Dim sqlString As String

        sqlString = "Select td.*, '" & EscapeSqlText(dumpDataFileName) & "' as DumpConfigDataFileName From TransferDataToComputer_Log td Where LogID = " & logID & " AND " & _
                    "FromShopID = " & fromShopID & " AND " & _
                    "ExportToComputerID = 0 "

        dt = dbUtil.List(sqlString, objCnn)
        dt.TableName = "TransferDataToComputer_Log"
        dsLog.Tables.Add(dt)

        Return dsLog

    End Function

    ''' <summary>
    ''' Like GetTableNameForExportDataToEachComputer, a failed query returns an empty table with no
    ''' columns instead of throwing.
    ''' </summary>
    Public Shared Function GetTransferDataToComputerSetting(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                            ByVal objCnn As MySqlConnection) As DataTable
        Dim dt As DataTable
        Dim sqlString As String

        sqlString = "Select * From TransferDataToComputer_Setting "
        Try
            dt = dbUtil.List(sqlString, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try

        Return dt


    End Function

    ''' <summary>
    ''' Dumps the listed config tables into strWriteDataDirectory and returns the full file path;
    ''' the bare file name comes back through configTableDumpFileName. Shop IDs below 10 are padded
    ''' to two digits: shop 7 gives AllConfigTable_07.sql and shop 123 gives AllConfigTable_123.sql.
    ''' dbUtil and objCnn are not used.
    ''' </summary>
    Public Shared Function ExportAllConfigTableToEachTerminalUsingMySQLDump(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                            ByVal objCnn As MySqlConnection, _
                                                                            ByVal ipAddr As String, _
                                                                            ByVal dbName As String, _
                                                                            ByVal mySQLDumpFile As String, _
                                                                            ByVal exportTableName As String, _
                                                                            ByVal shopID As Integer, _
                                                                            ByRef configTableDumpFileName As String) As String

        Dim dumpFilePath As String

        If shopID < 10 Then
            configTableDumpFileName = "0" & shopID
        Else
            configTableDumpFileName = shopID
        End If

        configTableDumpFileName = "AllConfigTable_" & configTableDumpFileName & ".sql"
        ' The directory is joined by plain concatenation, so strWriteDataDirectory must already
        ' end with a path separator.
        dumpFilePath = strWriteDataDirectory & configTableDumpFileName

        MySQLDumpData(mySQLDumpFile, _
                                   ipAddr, _
                                   dbName, _
                                   "", _
                                   exportTableName, _
                                   dumpFilePath, _
                                   strWriteDataDirectory, _
                                   True, _
                                   True, _
                                   True)

        Return dumpFilePath

    End Function

    ''' <summary>
    ''' Returns True only when the shop's ProgramTypeID 1 property 106 is exactly 1 and computer
    ''' comID has a ComputerAccess row for that shop. If either condition fails, the join returns no
    ''' rows.
    ''' </summary>
    Public Shared Function IsExportDataForDatabaseAtTerminal(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                             ByVal objCnn As MySqlConnection, _
                                                             ByVal shopID As Integer, _
                                                             ByVal comID As Integer) As Boolean
        Dim dt As DataTable
        Dim sqlString As String

        sqlString = "Select ca.ComputerID " & _
                    "From ProgramPropertyValue pv, ComputerAccess ca " & _
                    "Where pv.KeyID = " & shopID & " AND " & _
                    "pv.ProgramTypeID = 1 AND " & _
                    "pv.PropertyID = " & 106 & " AND  " & _
                    "pv.PropertyValue = 1 AND " & _
                    "ca.ProductLevelID = pv.KeyID AND " & _
                    "ca.ComputerID = " & comID

        dt = dbUtil.List(sqlString, objCnn)

        If dt.Rows.Count = 0 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds VSmart loyalty and EDC tables to dsSale. It returns dsSale unchanged unless feature 119
    ''' is on for the source shop and dtAllTable lists VSmart_OrderMaster. Transaction-linked tables
    ''' are joined to ExportSaleTransaction for the current LoginComputerID, which must already hold
    ''' the transactions being exported. The generate-info and batch tables are filtered by shop and
    ''' date instead.
    ''' </summary>
    Public Shared Function ExportPTTLoyaltyAndEDCTransactionDetailDataSet(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                        ByVal objCnn As MySqlConnection, _
                                                                        ByVal dsSale As DataSet, _
                                                                        ByVal exportFromDate As String, _
                                                                        ByVal exportToDate As String, _
                                                                        ByVal fromShopID As Integer, _
                                                                        ByVal toShopID As Integer, _
                                                                        ByVal dtAllTable As DataTable, _
                                                                        ByVal manageDataType As ManageDataTypeMode) As DataSet
        Dim sqlString As String
        Dim dt As DataTable
        Dim transferDataDate As Date
        Dim whereDateString As String

        'Additional feature for pttLoyalty only VSmart
        If Not HasAdditionalFeature(dbUtil, objCnn, fromShopID, 119) Then
            Return dsSale
        End If

        If IsTableExist(dtAllTable, "VSmart_OrderMaster") Then
            ' With no dates given, rows updated since the last order-transaction transfer between
            ' the two shops are taken. With explicit dates, both strings are inserted into the SQL
            ' as they are, so they must already be SQL date literals. From F and To T give "((
            ' (UpdateDate >= F)  AND (UpdateDate <= T)) Or (UpdateDate Is NULL))", which also
            ' includes rows with a NULL UpdateDate.
            If exportFromDate = "" And exportToDate = "" Then
                ' Rows with a NULL UpdateDate fail this comparison, so the automatic range leaves
                ' them out, unlike the explicit-date range below.
                transferDataDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.OrderTransaction, manageDataType)
                whereDateString = " UpdateDate >= " & FormatDateForMySQL(transferDataDate)
            Else
                whereDateString = ""
                If exportFromDate <> "" Then
                    whereDateString = " (UpdateDate >= " & exportFromDate & ") "
                End If
                If exportToDate <> "" Then
                    If whereDateString <> "" Then
                        whereDateString = "(" & whereDateString & " AND (UpdateDate <= " & exportToDate & ")) "
                    Else
                        whereDateString = " (UpdateDate <= " & exportToDate & ") "
                    End If
                End If
                If whereDateString <> "" Then
                    whereDateString = " (" & whereDateString & " Or (UpdateDate Is NULL)) "
                Else
                    whereDateString = " (UpdateDate Is NULL)) "
                End If

            End If

            '---------------VSmart_OrderMaster---------------------
            sqlString = "Select ot.* From " & _
                        "VSmart_OrderMaster ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                        "Where ot.POS_TransactionID = est.TransactionID AND " & _
                        "ot.POS_ComputerID = est.ComputerID Order by ot.POS_ComputerID "

            dt = dbUtil.List(sqlString, objCnn)
            dt.TableName = "VSmart_OrderMaster"
            dsSale.Tables.Add(dt)

            '---------------VSmart_OrderDetail---------------------
            sqlString = "Select ot.* From " & _
                        "VSmart_OrderDetail ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                        "Where ot.POS_TransactionID = est.TransactionID AND " & _
                        "ot.POS_ComputerID = est.ComputerID Order by ot.POS_ComputerID "

            dt = dbUtil.List(sqlString, objCnn)
            dt.TableName = "VSmart_OrderDetail"
            dsSale.Tables.Add(dt)

            '---------------VSmart_RedeemInfo---------------------
            sqlString = "Select ot.* From " & _
                        "VSmart_RedeemInfo ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                        "Where ot.TransactionID = est.TransactionID AND " & _
                        "ot.ComputerID = est.ComputerID Order by ot.ComputerID "

            dt = dbUtil.List(sqlString, objCnn)
            dt.TableName = "VSmart_RedeemInfo"
            dsSale.Tables.Add(dt)

            '---------------VSmart_RedeemMaster---------------------
            sqlString = "Select ot.* From " & _
                        "VSmart_RedeemMaster ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                        "Where ot.POS_TransactionID = est.TransactionID AND " & _
                        "ot.POS_ComputerID = est.ComputerID Order by ot.POS_ComputerID "

            dt = dbUtil.List(sqlString, objCnn)
            dt.TableName = "VSmart_RedeemMaster"
            dsSale.Tables.Add(dt)

            '---------------VSmart_RedeemDetail---------------------
            sqlString = "Select ot.* From " & _
                        "VSmart_RedeemDetail ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                        "Where ot.POS_TransactionID = est.TransactionID AND " & _
                        "ot.POS_ComputerID = est.ComputerID Order by ot.POS_ComputerID "

            dt = dbUtil.List(sqlString, objCnn)
            dt.TableName = "VSmart_RedeemDetail"
            dsSale.Tables.Add(dt)

            '---------------VSmart_OrderDiscountData---------------------
            If IsTableExist(dtAllTable, "VSmart_OrderDiscountData") Then
                sqlString = "Select ot.* From " & _
                            "VSmart_OrderDiscountData ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                            "Where ot.POS_TransactionID = est.TransactionID AND " & _
                            "ot.POS_ComputerID = est.ComputerID Order by ot.POS_ComputerID "

                dt = dbUtil.List(sqlString, objCnn)
                dt.TableName = "VSmart_OrderDiscountData"
                dsSale.Tables.Add(dt)

                '---------------VSmart_OrderPaymentData---------------------
                sqlString = "Select ot.* From " & _
                            "VSmart_OrderPaymentData ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                            "Where ot.POS_TransactionID = est.TransactionID AND " & _
                            "ot.POS_ComputerID = est.ComputerID Order by ot.POS_ComputerID "

                dt = dbUtil.List(sqlString, objCnn)
                dt.TableName = "VSmart_OrderPaymentData"
                dsSale.Tables.Add(dt)

                '---------------VSmart_PromotionData---------------------
                sqlString = "Select ot.* From " & _
                            "VSmart_PromotionData ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                            "Where ot.POS_TransactionID = est.TransactionID AND " & _
                            "ot.POS_ComputerID = est.ComputerID Order by ot.POS_ComputerID "

                dt = dbUtil.List(sqlString, objCnn)
                dt.TableName = "VSmart_PromotionData"
                dsSale.Tables.Add(dt)

                '---------------VSmart_SlipAdInfo---------------------
                sqlString = "Select ot.* From " & _
                            "VSmart_SlipAdInfo ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                            "Where ot.POS_TransactionID = est.TransactionID AND " & _
                            "ot.POS_ComputerID = est.ComputerID Order by ot.POS_ComputerID "

                dt = dbUtil.List(sqlString, objCnn)
                dt.TableName = "VSmart_SlipAdInfo"
                dsSale.Tables.Add(dt)

                '---------------VSmart_SlipAdInfoDetail---------------------
                sqlString = "Select ot.* From " & _
                            "VSmart_SlipAdInfoDetail ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                            "Where ot.POS_TransactionID = est.TransactionID AND " & _
                            "ot.POS_ComputerID = est.ComputerID Order by ot.POS_ComputerID "

                dt = dbUtil.List(sqlString, objCnn)
                dt.TableName = "VSmart_SlipAdInfoDetail"
                dsSale.Tables.Add(dt)
            End If

            '---------------OrderLoyaltyCard---------------------
            sqlString = "Select ot.* From " & _
                        "OrderLoyaltyCard ot, ExportSaleTransaction" & LoginComputerID & " est " & _
                        "Where ot.TransactionID = est.TransactionID AND " & _
                        "ot.ComputerID = est.ComputerID Order by ot.ComputerID "

            dt = dbUtil.List(sqlString, objCnn)
            dt.TableName = "OrderLoyaltyCard"
            dsSale.Tables.Add(dt)

            ' These two tables are not tied to transactions; they use the date clause built above,
            ' together with the source shop (ProductLevelID here, ShopID for the batch table).
            sqlString = "Select * From VSmart_GenerateDataInfo " & _
                        "Where " & _
                        "ProductLevelID = " & fromShopID & " AND " & _
                        whereDateString & _
                        " Order by ProductLevelID "

            dt = dbUtil.List(sqlString, objCnn)
            dt.TableName = "VSmart_GenerateDataInfo"
            dsSale.Tables.Add(dt)

            sqlString = "Select * From VSmart_BatchDetail " & _
                        "Where " & _
                        "ShopID = " & fromShopID & " AND " & _
                        whereDateString & _
                        " Order by MID, TID, BatchID "

            dt = dbUtil.List(sqlString, objCnn)
            dt.TableName = "VSmart_BatchDetail"
            dsSale.Tables.Add(dt)

        End If


        Return dsSale

    End Function

    ''' <summary>
    ''' Reads the first Property row and returns BrandID and BrandName through ByRef. brandName
    ''' comes back already escaped and wrapped in single quotes, so it can be spliced directly into
    ''' SQL as a literal. The defaults are 0 and '' when there is no row or no BrandID column.
    ''' BrandName is assumed to exist whenever BrandID does.
    ''' </summary>
    Private Shared Sub RetrieveBrandIDAndNameInProperty(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                        ByVal objCnn As MySqlConnection, _
                                                        ByRef brandID As Integer, _
                                                        ByRef brandName As String)

        Dim sqlString As String
        Dim dt As DataTable
        sqlString = "Select * From Property "
        dt = dbUtil.List(sqlString, objCnn)

        brandID = 0
        brandName = "''"

        If dt.Rows.Count > 0 AndAlso dt.Columns.Contains("BrandID") Then
            brandID = CInt(dt.Rows(0)("BrandID"))

            If Not IsDBNull(dt.Rows(0)("BrandName")) Then
                brandName = "'" & EscapeSqlText(CStr(dt.Rows(0)("BrandName"))) & "'"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds up to 200 of the oldest pending (SyncStatus = 0) voucher sync rows for the shop to
    ''' dsEVoucher as table Voucher_SyncLog. Each row is prefixed with the brand ID and name, and
    ''' one log line is written per exported row.
    ''' </summary>
    Public Shared Function ExportEVoucherSyncLogSet(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                    ByVal objCnn As MySqlConnection, _
                                                    ByVal dtAllTable As DataTable, _
                                                    ByVal dsEVoucher As DataSet, _
                                                    ByVal shopID As Integer) As DataSet

        Dim dt As New DataTable
        Dim i As Integer
        Dim sqlString As String

        Dim logText As String
        Dim blnExistTable As Boolean

        Dim brandID As Integer
        Dim brandName As String

        ' These starting values are overwritten by RetrieveBrandIDAndNameInProperty, which always
        ' assigns both.
        brandID = 0
        brandName = ""

        RetrieveBrandIDAndNameInProperty(dbUtil, objCnn, brandID, brandName)

        '---------------Voucher_SyncLog----------------
        sqlString = "Select " & brandID & " as BrandID, " & brandName & " as BrandName, v.* From Voucher_SyncLogFront v " & _
                        "Where v.SyncStatus = 0 AND ShopID = " & shopID & " " & _
                        "Order by InsertDateTime Limit 0, 200 "

        dt = dbUtil.List(sqlString, objCnn)
        dt.TableName = "Voucher_SyncLog"
        dsEVoucher.Tables.Add(dt)

        blnExistTable = True

        If blnExistTable Then
            ' Each exported row is recorded with its LogUDID and SyncStatus, using the
            ' connection's ServerThread value. An empty result writes nothing.
            For i = 0 To dt.Rows.Count - 1
                logText = "Export SyncLogSet : : LogUDID = " & dt.Rows(i)("LogUDID") & " : SyncStatus = " & dt.Rows(i)("SyncStatus")

                ManageDataFileAndFolderModule.WriteDataToLogFile(logText, "", objCnn.ServerThread, 0)
            Next

        End If

        Return dsEVoucher

    End Function

End Class
