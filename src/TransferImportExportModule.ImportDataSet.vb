' Imports a data set of exported tables into the local MySQL database inside one serializable
' transaction, and reports the outcome through a Boolean result and ByRef text.
' UpdateDataSetInToDatabase makes two passes over the tables. The first pass reads the header log
' table to learn the source shop, the target shop and the data types, and writes the transfer or
' sync log. The second pass routes every other table, by its upper-cased name, to an
' ImportDataMySQL writer. Follow-up steps chosen by data type then run, followed by an optional
' sale-summary rebuild and the commit; the module-level manageDBUtil and POSManageDataType are
' read throughout.
Imports MySql.Data.MySqlClient

Partial Module TransferImportExportModule

#Region "Update Data Set Into Database"

    ''' <summary>
    ''' Returns True after committing every table and the follow-up steps, and False after rolling
    ''' back. transConn must already be open, because BeginTransaction is called on it. On success
    ''' resultText is set to "" and isRestartProgram comes from the collected data types. On failure
    ''' resultText holds the table being processed, the file name and the error text,
    ''' isRestartProgram is left as the caller passed it, and dsUpdate is disposed. staffID reaches
    ''' only the first-pass log writers; threadNo is passed on to the log writers and the summary
    ''' helpers.
    ''' </summary>
    Friend Function UpdateDataSetInToDatabase(ByVal transConn As MySqlConnection, _
                                              ByVal fileName As String, _
                                              ByVal dsUpdate As DataSet, _
                                              ByVal importFor As ProgramFor, _
                                              ByVal staffID As Integer, _
                                              ByVal threadNo As Integer, _
                                              ByVal isWriteSQLStatementLog As Boolean, _
                                              ByRef isRestartProgram As Boolean, _
                                              ByRef resultText As String) As Boolean


        ' Only the first-pass header tables (TransferLogDetailForExport, SyncDataLogFront,
        ' TransferSyncDataLog) set sourceID and targetID. If the set holds none of them, both stay
        ' at the Integer default 0. Every later call that takes a shop ID, such as the shop-scoped
        ' deletes and the summary writers, then receives 0.
        Dim sourceID As Integer
        Dim targetID As Integer
        Dim haveDocument As Boolean
        ' True only while the additional-data import in the second pass is running. It is set just
        ' before ImportAdditionalDataFromDataSet and reset after that call returns True. The error
        ' handler uses it to choose between that import's own result text and the exception text.
        Dim haveOotoyaData As Boolean
        Dim transferUserID As Integer

        ' Set by the SummarySaleByDate case. When True, that table's rows are not written on their
        ' own. Instead ReCalculateSummarySaleByDateAtImportSide rebuilds the summary once all
        ' tables and follow-up steps have run. If the table appears more than once in the set, its
        ' last evaluation decides.
        Dim recalculateSummarySaleAfterImport As Boolean
        recalculateSummarySaleAfterImport = False

        ' Holds the name of the table being processed, and the error handler reads it to say where
        ' the import stopped. Besides data-set names it is switched to "Document" or "DocDetail"
        ' for the sale document tables, and to a fixed label for the follow-up steps. The error
        ' text then shows those names.
        Dim tableName As String
        tableName = ""

        ' Filled by the MemberGroupAccess case (branch imports) and by the StaffAccess case, then
        ' handed to the member group, staff access and staff role writers. It holds whichever of
        ' those two reads ran last. It stays "" if the role tables come earlier in the set than
        ' either reader.
        Dim staffRoleAdding As String
        staffRoleAdding = ""

        ' Suffix added to sale table names so that sale rows can land in a copy table instead of
        ' the base table. Each OrderTransaction or DepositTransaction table sets it. The sale
        ' detail tables and the OrderTransaction follow-up step then reuse it. Example: copy type
        ' 1 with sourceID 12 gives "0012", so OrderTransaction rows go to OrderTransaction0012.
        Dim copySaleTableSuffix As String
        copySaleTableSuffix = ""

        ' Passed to the sale-data delete call; the error handler adds it to resultText only when
        ' it is no longer empty.
        Dim deleteSaleDataErrorStep As String
        deleteSaleDataErrorStep = ""

        ' Result text of the additional-data import. When that import fails, the error handler
        ' reports this text in place of the exception text.
        Dim resultTextAdditionalManageData As String
        resultTextAdditionalManageData = ""


        haveOotoyaData = False

        Dim allTableNameList As DataTable
        ' Read once, before the transaction begins. It is then handed to the sale delete, to the
        ' copy-table move into the real tables, and to the offline-member update.
        allTableNameList = ExportDataMySQL.ListAllTableName(manageDBUtil, transConn)

        ' Starts as a zero-length array (upper bound -1), so every loop over it does nothing until
        ' a header table fills it. It gathers the data types carried by this import. They drive
        ' the follow-up steps, the cleanup on failure and the final IsDataTypeRestartProgram
        ' check.
        Dim restartTypeList(-1) As Integer

        Dim serverTime As Date
        ' The server clock is read once, so every time stamp written by this import comes from one
        ' moment: HQ history rows, log entries and the e-voucher sync. The MySQL-formatted string
        ' is the form the log and summary writers take.
        serverTime = ImportDataMySQL.GetServerCurrentDateTime(manageDBUtil, transConn)
        Dim serverTimeString As String
        serverTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(serverTime)

        Dim transTrans As MySqlTransaction
        ' Serializable isolation. Every write in the Try block passes transTrans, so a failure in
        ' any table rolls back all tables of the set together. The table-list read and the
        ' server-time read above run before the transaction starts.
        transTrans = transConn.BeginTransaction(IsolationLevel.Serializable)

        Try
            Dim i As Integer
            Dim haveMerchantConfig As Boolean

            ' First pass: only the header tables are acted on. The shop IDs and the data-type list
            ' are therefore known before any data table is written, whatever the order of tables
            ' in the set.
            For i = 0 To dsUpdate.Tables.Count - 1

                tableName = dsUpdate.Tables(i).TableName

                Select Case UCase(tableName)
                    Case UCase("TransferLogDetailForExport")
                        ' Only the first row of the header table is read. On an empty header table
                        ' Rows(0) throws, the Catch takes over and the import rolls back. The Item
                        ' values are Objects, converted implicitly to Integer.
                        sourceID = dsUpdate.Tables(i).Rows(0).Item("FromShopID")
                        targetID = dsUpdate.Tables(i).Rows(0).Item("DestinationShopID")
                        transferUserID = dsUpdate.Tables(i).Rows(0).Item("StaffID")
                        Dim transferGroupType As Integer
                        transferGroupType = dsUpdate.Tables(i).Rows(0).Item("GroupType")
                        ' The list is replaced, not extended, with the single DataType of the
                        ' header row; a later header table in the same set would replace it again.
                        ReDim restartTypeList(0)
                        restartTypeList(0) = dsUpdate.Tables(i).Rows(0).Item("DataType")
                        Dim transferLogID As Integer
                        transferLogID = dsUpdate.Tables(i).Rows(0).Item("LogID")

                        ' The module-wide mode picks which transfer log is written. CentralizeMode
                        ' and DirectImportDataSetToHQ write none in this pass. Both writers
                        ' receive transTrans, so the log entry is rolled back with the data if a
                        ' later table fails.
                        Select Case POSManageDataType
                            Case ManageDataTypeMode.NormalMode
                                ImportDataMySQL.UpdateImportLogAndInsertExportLog(manageDBUtil, _
                                                                                  transConn, _
                                                                                  transTrans, _
                                                                                  dsUpdate.Tables(i), _
                                                                                  staffID, _
                                                                                  serverTimeString)
                            Case ManageDataTypeMode.CentralizeMode
                            Case ManageDataTypeMode.AutoExportToHQ
                                ImportDataMySQL.InsertExportLogForAutoExportToHQ(manageDBUtil, _
                                                                                 transConn, _
                                                                                 transTrans, _
                                                                                 dsUpdate.Tables(i), _
                                                                                 staffID, _
                                                                                 serverTimeString, _
                                                                                 dsUpdate.Tables(i).Rows(0).Item("IsExportToHQ"), _
                                                                                 dsUpdate.Tables(i).Rows(0).Item("DataType"))
                            Case ManageDataTypeMode.DirectImportDataSetToHQ
                        End Select
                    ' Front sync header. The source ID comes from the ProductLevelID column. The
                    ' target ID, the user ID and the single data-type entry are fixed values, not
                    ' read from the table.
                    Case UCase("SyncDataLogFront")
                        sourceID = dsUpdate.Tables(i).Rows(0).Item("ProductLevelID")
                        targetID = 1
                        transferUserID = 2
                        Dim transferGroupType As Integer
                        transferGroupType = 0
                        ReDim restartTypeList(0)
                        restartTypeList(0) = -96
                        Dim transferLogID As Integer
                        transferLogID = 0
                    ' Sync-between-databases header. The data-type list is rebuilt from every row
                    ' of TransferSyncDataLogDetail. Each ReDim Preserve grows the array by one and
                    ' fills the new last slot with that row's DataType, so three detail rows give
                    ' lengths 1, 2 and 3 in turn. Without the detail table the list stays empty.
                    Case UCase("TransferSyncDataLog")
                        sourceID = dsUpdate.Tables(i).Rows(0).Item("FromShopID")
                        targetID = dsUpdate.Tables(i).Rows(0).Item("DestinationShopID")
                        transferUserID = 2
                        Dim transferGroupType As Integer
                        transferGroupType = 0
                        ReDim restartTypeList(-1)
                        If dsUpdate.Tables.Contains("TransferSyncDataLogDetail") Then
                            Dim iDetail As Integer
                            For iDetail = 0 To dsUpdate.Tables("TransferSyncDataLogDetail").Rows.Count - 1
                                ReDim Preserve restartTypeList(restartTypeList.Length)
                                restartTypeList(restartTypeList.Length - 1) = dsUpdate.Tables("TransferSyncDataLogDetail").Rows(iDetail).Item("DataType")
                            Next
                        End If
                        Dim transferLogID As Integer
                        transferLogID = 0

                        ' The header row gets the import-success code before the sync log is
                        ' inserted, so the stored log reads as success. The insert uses
                        ' transTrans, so it only persists if the final Commit runs.
                        dsUpdate.Tables(i).Rows(0).Item("LogResult") = LOG_RESULTCODE_IMPORTSUCCESS
                        ' Tables("TransferSyncDataLogDetail") returns Nothing when that table is
                        ' absent, and InsertNewTransferSyncLog receives that Nothing as the detail
                        ' table.
                        ManageTransferLogMySQL.InsertNewTransferSyncLog(manageDBUtil, _
                                                                        transConn, _
                                                                        transTrans, _
                                                                        dsUpdate.Tables(i), _
                                                                        dsUpdate.Tables("TransferSyncDataLogDetail"), _
                                                                        serverTimeString)
                End Select

                Dim x As Integer
                For x = 0 To restartTypeList.Length - 1
                    Select Case restartTypeList(x)
                        Case ManageDataType.OrderTransaction
                    End Select
                Next

            Next

            ' Second pass: each table is dispatched by name. Several cases depend on an
            ' earlier table in the same set having already run. Examples are staffRoleAdding,
            ' copySaleTableSuffix and recalculateSummarySaleAfterImport. Reordering the tables in the data
            ' set can therefore change where rows land.
            For i = 0 To dsUpdate.Tables.Count - 1

                ' tableName is updated before dispatch so that an exception from any writer below
                ' is reported under this table's name.
                tableName = dsUpdate.Tables(i).TableName
                Select Case UCase(tableName)
                    ' The header tables were fully handled in the first pass. Skipping them here
                    ' keeps them out of Case Else, which would otherwise append them as data.
                    Case UCase("TransferLogDetailForExport")
                        Continue For
                    Case UCase("SyncDataLogFront")
                        Continue For
                    Case UCase("TransferSyncDataLog")
                        Continue For
                    Case UCase("TransferSyncDataLogDetail")
                        Continue For
                    Case UCase("UpdateExportLogStatus")
                        Continue For
                    Case UCase("ProductLevel")
                        ' AddNewOrUpdateDataToDatabase takes the destination table name and the
                        ' single key column its rows are matched on. Here the data-set name and
                        ' the destination name are the same.
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevel", "ProductLevelID", isWriteSQLStatementLog, fileName)
                    Case UCase("ProductGroup")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductGroup", "ProductGroupID", isWriteSQLStatementLog, fileName)
                    Case UCase("ProductDept")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductDept", "ProductDeptID", isWriteSQLStatementLog, fileName)
                    ' Overwrite variants write the same rows twice. They go first into the base
                    ' ProductGroup table, matched on ProductGroupID. They then go into the
                    ' overwrite table named after the data-set table, replacing rows that match
                    ' ProductLevelID plus ProductGroupID.
                    Case UCase("ProductGroupOverWrite")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductGroup", "ProductGroupID", isWriteSQLStatementLog, fileName)
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevelID", "ProductGroupID", dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ProductDeptOverWrite")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductDept", "ProductDeptID", isWriteSQLStatementLog, fileName)
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevelID", "ProductDeptID", dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("CompanyProfile")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "CompanyProfile", "CompanyID", isWriteSQLStatementLog, fileName)
                    Case UCase("ShopExtData")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopExtData", "ShopID", isWriteSQLStatementLog, fileName)
                    ' Full-replace writer. The data-set table name is also the destination table
                    ' name, which is the pattern for every
                    ' DeleteAllDataInDatabaseAndAddDataToDatabase call below that passes
                    ' TableName.
                    Case UCase("AccountData")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("SaleModeProductLevelProperty")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "SaleModeProductLevelProperty", "ProductLevelID", isWriteSQLStatementLog, fileName)
                    Case UCase("ProductLevelLinkProductGroup")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevelLinkProductGroup", "ProductLevelID", isWriteSQLStatementLog, fileName)
                    Case UCase("ProductStockToInvSetting")
                        ' Unlike most cases, this writer receives the whole data set and targetID
                        ' besides the table itself.
                        ImportDataMySQL.DeleteProductStockToInvSettingAndAddDataToDatabaseForBranch(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate, targetID, isWriteSQLStatementLog, fileName)
                    Case UCase("FavoriteProducts")
                        ' The target shop's favourites are deleted first and the incoming rows are
                        ' then appended. FavoriteProductPageIndex in the next case only appends,
                        ' with no delete of its own.
                        ImportDataMySQL.DeleteFavoriteProductOfUpdateShopFromDatabase(manageDBUtil, transConn, transTrans, targetID)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("FavoriteProductPageIndex")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("FavoriteProductComputerUsingType")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "ComputerID", isWriteSQLStatementLog, fileName)
                    Case UCase("FavoriteProductComputerDescription")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    ' Products go through UpdateInsertDataToDatabase. Rows are matched on
                    ' ProductID, UpdateDate is the comparison column, and updateColumnNameList
                    ' names the child tables that belong to each product. sourceID and the whole
                    ' data set are passed as well. The four base children are listed whether or
                    ' not they are present in the set.
                    Case UCase("Products")
                        Dim keyName(0) As String
                        keyName(0) = "ProductID"
                        Dim updateColumnNameList(3) As String
                        updateColumnNameList(0) = "ProductPrice"
                        updateColumnNameList(1) = "PComponentGroup"
                        updateColumnNameList(2) = "ProductComponent"
                        updateColumnNameList(3) = "SaleModeProduct"
                        Dim x As Integer
                        ' Adds MenuItem, MenuComment or ProductNotOrderTogether to the child list
                        ' only when that table is in the set. Each ReDim Preserve grows the array
                        ' by one: with MenuItem and MenuComment present, the list goes from 4
                        ' entries to 6. The separate index x leaves the outer loop's i untouched.
                        For x = 0 To dsUpdate.Tables.Count - 1
                            Select Case UCase(dsUpdate.Tables(x).TableName)
                                Case UCase("MenuItem"), UCase("MenuComment"), UCase("ProductNotOrderTogether")
                                    ReDim Preserve updateColumnNameList(updateColumnNameList.Length)
                                    updateColumnNameList(updateColumnNameList.Length - 1) = dsUpdate.Tables(x).TableName
                                Case Else
                            End Select
                        Next
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                        haveMerchantConfig = True

                        ' Runs after the product write, with the Products table and the whole data
                        ' set.
                        ImportDataMySQL.RemoveNotUpdateProductInOverWriteDataTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate)
                    ' Product child tables are appended under their own names, with no delete step
                    ' in this case.
                    Case UCase("ProductPrice"), UCase("PComponentGroup"), UCase("ProductComponent"), UCase("SaleModeProduct"), UCase("ProductNotOrderTogether")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    ' Three steps in this order. First the out-of-stock flags are set from the
                    ' overwrite rows. Next the rows are written to Products, matched on ProductID.
                    ' Last, the overwrite table's rows matching ProductLevelID plus ProductID are
                    ' replaced.
                    Case UCase("ProductShopOverWrite")
                        ImportDataMySQL.SetIsOutOfStockForProductOverWrite(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), isWriteSQLStatementLog, fileName)
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "Products", "ProductID", isWriteSQLStatementLog, fileName)
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevelID", "ProductID", dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ProductPriceOverWrite")
                        ' Price overwrite uses the same two-write pattern: ProductPrice matched on
                        ' ProductPriceID, then the overwrite table matched on ProductLevelID plus
                        ' ProductPriceID.
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductPrice", "ProductPriceID", isWriteSQLStatementLog, fileName)
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevelID", "ProductPriceID", dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("PComponentGroupOverWrite")
                        ' The same rows are written twice with different key sets. They go into
                        ' PComponentGroup matched on ProductID, PGroupID and SaleMode. They then
                        ' go into the overwrite table with ProductLevelID added as a fourth key.
                        Dim keyNameList(2) As String
                        keyNameList(0) = "ProductID"
                        keyNameList(1) = "PGroupID"
                        keyNameList(2) = "SaleMode"
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseForNKeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), keyNameList, "PComponentGroup", isWriteSQLStatementLog, fileName)

                        Dim keyNameList2(3) As String
                        keyNameList2(0) = "ProductLevelID"
                        keyNameList2(1) = "ProductID"
                        keyNameList2(2) = "PGroupID"
                        keyNameList2(3) = "SaleMode"
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseForNKeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), keyNameList2, dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ProductComponentOverWrite")
                        ' Same pattern as the component-group overwrite with MaterialID added:
                        ' four keys for ProductComponent, and five, with ProductLevelID, for the
                        ' overwrite table.
                        Dim keyNameList(3) As String
                        keyNameList(0) = "ProductID"
                        keyNameList(1) = "PGroupID"
                        keyNameList(2) = "SaleMode"
                        keyNameList(3) = "MaterialID"
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseForNKeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), keyNameList, "ProductComponent", isWriteSQLStatementLog, fileName)

                        Dim keyNameList2(4) As String
                        keyNameList2(0) = "ProductLevelID"
                        keyNameList2(1) = "ProductID"
                        keyNameList2(2) = "PGroupID"
                        keyNameList2(3) = "SaleMode"
                        keyNameList2(4) = "MaterialID"
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseForNKeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), keyNameList2, dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ProductBuffetSetting")
                        ' Buffet, prepaid and e-voucher product settings are each matched on one
                        ' key: ProductBuffetID, ProductPrepaidID and ProductID respectively.
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "ProductBuffetID", isWriteSQLStatementLog, fileName)
                    Case UCase("ProductPrepaidSetting")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "ProductPrepaidID", isWriteSQLStatementLog, fileName)
                    Case UCase("ProductEVoucherSetting")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "ProductID", isWriteSQLStatementLog, fileName)
                    Case UCase("OtherIncomeType")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("MenuGroup")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "MenuGroup", "MenuGroupID", isWriteSQLStatementLog, fileName)
                    Case UCase("MenuDept")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "MenuDept", "MenuDeptID", isWriteSQLStatementLog, fileName)
                    Case UCase("MenuItem"), UCase("MenuComment")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("WelcomeImage")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("PackageSessionProductDetail")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "PackageProductID", isWriteSQLStatementLog, fileName)
                    Case UCase("PackageSessionComponent")
                        ' Package session components go through their own writer, which takes only
                        ' the table and the logging arguments.
                        ImportDataMySQL.UpdatePackageSessionComponentIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), isWriteSQLStatementLog, fileName)
                    Case UCase("CashOutProductDept")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "CashOutProductDept", "ProductDeptID", isWriteSQLStatementLog, fileName)
                    Case UCase("CashOutProducts")
                        ' Follows the same ProductID/UpdateDate path as Products. The child list
                        ' is zero-length (upper bound -1), so no child tables are named.
                        Dim keyName(0) As String
                        keyName(0) = "ProductID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("ProductFixCommentData")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductFixCommentData", isWriteSQLStatementLog, fileName)
                    Case UCase("ProductGroupByComputer")
                        ' Receives targetID alongside the table.
                        ImportDataMySQL.UpdateDataForComputerByProductGroup(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), targetID, isWriteSQLStatementLog, fileName)
                    Case UCase("PickTransactionExcludeProductSetting")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "ProductLevelID", isWriteSQLStatementLog, fileName)
                    Case UCase("PickTransactionPaymentSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("SpaProductStaff")
                        ' Deletes the target shop's rows before appending. The room and
                        ' staff-number tables in the next case only append.
                        ImportDataMySQL.DeleteSpaProductStaffRoomfFromDatabase(manageDBUtil, transConn, transTrans, targetID)
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("SpaProductRoom"), UCase("SpaProductStaffNumber")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ComputerAccess")
                        ' The target shop's computer and receipt rows are deleted first; that call
                        ' also receives this table and the whole data set. ComputerAccess is then
                        ' appended. ComputerName, ReceiptHeaderFooter and the other tables in the
                        ' next case append without a delete of their own.
                        ImportDataMySQL.DeleteComputerAndReceiptDataOfUpdateShopFromDatabase(manageDBUtil, transConn, transTrans, targetID, dsUpdate.Tables(i), dsUpdate)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ComputerName"), UCase("ReceiptHeaderFooter"), UCase("TSC_Terminal"), UCase("CheckerAccessPrinter")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("Property")
                        ' Main property rows go through UpdateMainProperty rather than a generic
                        ' writer.
                        ImportDataMySQL.UpdateMainProperty(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), isWriteSQLStatementLog, fileName)
                    Case UCase("BankName"), UCase("CreditCardType"), UCase("DocumentType"), UCase("DocumentTypeGroup"), UCase("DocumentTypeGroupValue"), UCase("DocumentTypeTransferGroupProperty"), UCase("DocumentTypeGroupStockEndingColumn"), UCase("AdjustDocumentTypeReference"), UCase("UserDefineData"), UCase("UserDefineDataGroup"), UCase("UserDefineOption"), UCase("UDDProp"), UCase("UDDType"), UCase("MemberFrontUDD"), UCase("PayType"), UCase("PayTypeGroup"), UCase("PaymentTypeMaterialDocument"), UCase("PaymentAmountButton"), UCase("PayTypeReferenceValidateSetting"), UCase("MaterialBarCodeReadingSetting"), UCase("MaterialGroupType"), UCase("DocumentTypeProperty"), UCase("DocumentFormDescription"), UCase("MagneticCardReaderSetting"), UCase("PermissionGroup"), UCase("PermissionGroupName"), UCase("PermissionItem"), UCase("PermissionItemName"), UCase("PermissionCategory"), UCase("PermissionCategoryName"), UCase("PermissionFavorites"), UCase("SaleMode"), UCase("TSC_CouponSetting"), UCase("ReasonTextGroup"), UCase("ReasonText"), UCase("EDC_TypeName"), UCase("EDC_MappingBankDetail"), UCase("ProductEndBillDetail"), UCase("QuestionDefineData"), UCase("QuestionDefineDataGroup"), UCase("QuestionDefineOption"), UCase("MappingSessionDataGroupCode"), UCase("MappingSessionDataGroupCodeType"), UCase("DepositBank"), UCase("PropertyFunctionGroup"), UCase("PropertyTextDesp"), UCase("PropertyOption"), UCase("Department"), UCase("PayType_QRPaymentConfig"), UCase("PayType_PayTypeInRedeemPayment"), UCase("PayType_PTTWalletPaymentConfig"), UCase("PayType_TELROMEXWalletConfig"), UCase("LinkOtherSystemFeature"), UCase("BuzzeBee_ConfigSetting"), UCase("BuzzBee_ApiType"), UCase("BuzzeBee_PayTypeCheckCodeCondition"), UCase("ValueDesign_ConfigSetting"), UCase("ValueDesign_FunctionType"), UCase("ValueDesign_ApiResultCodeDescription"), UCase("INETLOGA_ConfigSetting"), UCase("INETLOGA_ApiType"), UCase("INETLOGA_MemberGroupLink"), UCase("MemberFrontFeature"), UCase("MemberActivateRenewSetting"), UCase("MemberActivateSetting_MemberGroup")
                        ' Configuration and lookup tables sent as a full set are all written the
                        ' same way, with the data-set name as the destination. A new table of this
                        ' kind needs its name added to this list. Otherwise Case Else appends it
                        ' with no delete.
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("FrontConfigSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("CAC_ConfigSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("CANCAN_ConfigSetting"), UCase("CanCan_PaymentConfigSetting"), UCase("RBSC_PaymentSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("DepositProductSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("IDRange")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "ProductLevelID", isWriteSQLStatementLog, fileName)
                    Case UCase("DepositShopBank")
                        ' Deletes the link rows belonging to targetID, then appends the incoming
                        ' rows. This DeleteShopLinkTable overload takes only the table name. The
                        ' QR-survey, queue and template cases use the overload that also names the
                        ' shop column.
                        ImportDataMySQL.DeleteShopLinkTable(manageDBUtil, transConn, transTrans, "DepositShopBank", targetID)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("QRSurvey_ConfigSetting"), UCase("QRSurveyFullLoop_ConfigSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("QRSurvey_ShopLink"), UCase("QRSurveyFullLoop_ShopCode")
                        ' Uses the DeleteShopLinkTable overload that names the shop column,
                        ' ProductLevelID, with tableName as the table.
                        ImportDataMySQL.DeleteShopLinkTable(manageDBUtil, transConn, transTrans, tableName, "ProductLevelID", targetID)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("QuestionShopLink")
                        ImportDataMySQL.DeleteShopLinkTable(manageDBUtil, transConn, transTrans, "QuestionShopLink", targetID)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("Printers")
                        ' Printers go through their own add-or-update writer.
                        ImportDataMySQL.AddOrUpdatePrintersInDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), isWriteSQLStatementLog, fileName)
                    Case UCase("KDS_ProductSetting")
                        ' Both tables use one writer, together with targetID. The key column is
                        ' the only difference: ProductID for product settings, SaleMode for
                        ' sale-mode settings.
                        ImportDataMySQL.KDS_AddNewDataForProductSetting(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, targetID, "ProductID", isWriteSQLStatementLog, fileName)
                    Case UCase("KDS_SaleModePropertySetting")
                        ImportDataMySQL.KDS_AddNewDataForProductSetting(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, targetID, "SaleMode", isWriteSQLStatementLog, fileName)
                    Case UCase("PayTypeInComputer")
                        ' Takes only the table, with no statement-log flag or file name.
                        ImportDataMySQL.UpdatePayTypeAvailableInComputerIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i))
                    Case UCase("InventoryView")
                        ' Deletes the target shop's inventory-view rows, then appends the incoming
                        ' ones. The staff-role view variant in the next case does the same with
                        ' its own delete.
                        ImportDataMySQL.DeleteInventoryViewOfUpdateShopFromDatabase(manageDBUtil, transConn, transTrans, targetID)
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("InventoryViewForStaffRoleView")
                        ImportDataMySQL.DeleteInventoryViewForStaffRoleViewOfUpdateShopFromDatabase(manageDBUtil, transConn, transTrans, targetID)
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("TableZone")
                        ' Deletes the target shop's zones, tables and rooms with the help of the
                        ' whole data set, then appends the zones. TableNo afterwards has its own
                        ' writer, and SubRoom is a plain append.
                        ImportDataMySQL.DeleteZoneTableAndRoomDataFromDatabase(manageDBUtil, transConn, transTrans, targetID, dsUpdate)
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("TableNo")
                        ImportDataMySQL.UpdateTableNoIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), isWriteSQLStatementLog, fileName)
                    Case UCase("SubRoom"), UCase("TableBarCodeForOrderMapping")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("TableBarCodeForOrderProperty")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "TableBarCodeForOrderProperty", "ProductLevelID", isWriteSQLStatementLog, fileName)
                    Case UCase("SeatNoMapping"), UCase("OrderGroupNoMapping")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("MemberGroupAccess")
                        ' At a branch, the role-adding value is read from the branch database and
                        ' used for the member group access replace. It remains in staffRoleAdding
                        ' for the MemberGroup case. At HQ nothing is written for this table.
                        Select Case importFor
                            Case ProgramFor.Branch
                                staffRoleAdding = ImportDataMySQL.GetMemberGroupAddingFromBranch(manageDBUtil, transConn, transTrans)
                                ImportDataMySQL.DeleteAllMemberGroupAccessAndAddDataToDatabaseForBranch(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, targetID, staffRoleAdding, isWriteSQLStatementLog, fileName)
                            Case ProgramFor.HeadQuarter
                        End Select

                    Case UCase("MemberGroup")
                        ' Branch imports replace member groups with the current staffRoleAdding.
                        ' HQ imports write MemberGroup matched on MemberGroupID.
                        Select Case importFor
                            Case ProgramFor.Branch
                                ImportDataMySQL.DeleteAllMemberGroupDataAndAddDataToDatabaseForBranch(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "MemberGroup", staffRoleAdding, isWriteSQLStatementLog, fileName)
                            Case ProgramFor.HeadQuarter
                                ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "MemberGroup", "MemberGroupID", isWriteSQLStatementLog, fileName)
                        End Select
                    Case UCase("MemberDepartment")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "MemberDepartment", "DepartmentID", isWriteSQLStatementLog, fileName)
                    Case UCase("Members"), UCase("MemberForChangeCode")
                        ' Only Members has negative member IDs removed and same-code, different-ID
                        ' members reconciled against sourceID before writing. MemberForChangeCode
                        ' skips both steps and goes straight to the Members write.
                        If UCase(tableName) <> UCase("MemberForChangeCode") Then
                            RemoveMinusMemberIDInDataTable(dsUpdate.Tables(i))

                            ImportDataMySQL.CheckAndUpdateMemberDataForSameCodeDifferenceID(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), sourceID)
                        End If

                        Dim keyName(0) As String
                        keyName(0) = "MemberID"
                        Dim updateColumnNameList() As String
                        ' In DirectImportDataSetToHQ mode, UserDefineValue is listed as a child
                        ' only when MemberUserDefineValue is in the set; otherwise the list is
                        ' empty. Every other mode lists it without that check.
                        If POSManageDataType = ManageDataTypeMode.DirectImportDataSetToHQ Then
                            If dsUpdate.Tables.Contains("MemberUserDefineValue") Then
                                ReDim updateColumnNameList(0)
                                updateColumnNameList(0) = "UserDefineValue"
                            Else
                                ReDim updateColumnNameList(-1)
                            End If
                        Else
                            ReDim updateColumnNameList(0)
                            updateColumnNameList(0) = "UserDefineValue"
                        End If
                        ' Both member tables are written to Members, matched on MemberID and
                        ' compared on UpdateDate.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, "Members", dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("MemberUserDefineValue")
                        ' Member user-defined values go into the UserDefineValue table, the same
                        ' destination as StaffUserDefineValue.
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "UserDefineValue", isWriteSQLStatementLog, fileName)
                    Case UCase("MemberTopSaleProduct"), UCase("MemberSaleHistory")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("StaffAccess")
                        Select Case UCase(tableName)
                            Case UCase("StaffAccess")
                                ' StaffAccess refreshes staffRoleAdding from the branch before the
                                ' replace. Staff role tables processed later in the set then see
                                ' that value.
                                staffRoleAdding = ImportDataMySQL.GetStaffRoleAddingFromBranch(manageDBUtil, transConn, transTrans)
                        End Select
                        ImportDataMySQL.DeleteAllStaffAccessDataAndAddDataToDatabaseForBranch(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, targetID, staffRoleAdding, isWriteSQLStatementLog, fileName)
                    Case UCase("StaffRoleAccessInventory"), UCase("StaffRoleViewInventory")
                        Select Case UCase(tableName)
                            Case UCase("StaffAccess")
                                staffRoleAdding = ImportDataMySQL.GetStaffRoleAddingFromBranch(manageDBUtil, transConn, transTrans)
                        End Select
                        ' The inventory role tables pass the current staffRoleAdding and targetID
                        ' to the same replace writer as StaffAccess.
                        ImportDataMySQL.DeleteAllStaffAccessDataAndAddDataToDatabaseForBranch(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, targetID, staffRoleAdding, isWriteSQLStatementLog, fileName)
                    Case UCase("StaffPermission"), UCase("StaffRole"), UCase("StaffRoleAccessUser")
                        ' Branch imports replace these three role tables with staffRoleAdding
                        ' applied. HQ imports write each of them matched on StaffRoleID.
                        Select Case importFor
                            Case ProgramFor.Branch
                                ImportDataMySQL.DeleteAllStaffRoleDataAndAddDataToDatabaseForBranch(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, staffRoleAdding, isWriteSQLStatementLog, fileName)
                            Case ProgramFor.HeadQuarter
                                ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "StaffRoleID", isWriteSQLStatementLog, fileName)
                        End Select

                    Case UCase("MemberSearchColumn")
                        ' Search column settings are matched on StaffID.
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "StaffID", isWriteSQLStatementLog, fileName)
                    Case UCase("Staffs")
                        Dim keyName(0) As String
                        keyName(0) = "StaffID"
                        Dim updateColumnNameList(1) As String
                        updateColumnNameList(0) = "UserDefineValue"
                        updateColumnNameList(1) = "StaffShopData"
                        ' Staffs list two child tables, UserDefineValue and StaffShopData, whether
                        ' or not those tables are in the set.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("StaffUserDefineValue")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "UserDefineValue", isWriteSQLStatementLog, fileName)
                    Case UCase("StaffShopData")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "StaffShopData", isWriteSQLStatementLog, fileName)

                    Case UCase("StaffWorkingSession")
                        ' Working sessions replace rows matching ProductLevelID plus WorkingID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevelID", "WorkingID", tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("FingerPrintDetailStaff")
                        ' Fingerprint rows are matched on the owner ID plus FingerID. The staff
                        ' and member variants differ only in the owner column. Both compare on
                        ' UpdateDate and name no child tables.
                        Dim keyNameList(1) As String
                        keyNameList(0) = "StaffID"
                        keyNameList(1) = "FingerID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i).TableName, dsUpdate.Tables(i), keyNameList, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("FingerPrintDetailMember")
                        Dim keyNameList(1) As String
                        keyNameList(0) = "MemberID"
                        keyNameList(1) = "FingerID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i).TableName, dsUpdate.Tables(i), keyNameList, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("SmartCardInfo")
                        Dim keyNameList(1) As String
                        keyNameList(0) = "ProductLevelID"
                        keyNameList(1) = "CardID"
                        Dim updateColumnNameList(-1) As String
                        ' Smart card info compares on LastUpdate rather than UpdateDate.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyNameList, "LastUpdate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("SmartCardHistory")
                        Dim keyNameList(4) As String
                        keyNameList(0) = "ProductLevelID"
                        keyNameList(1) = "CardID"
                        keyNameList(2) = "HistoryID"
                        keyNameList(3) = "TransactionID"
                        keyNameList(4) = "ComputerID"
                        Dim updateColumnNameList(-1) As String
                        ' History rows use five key columns, an empty comparison-column name and
                        ' True as the boolean argument. Every other UpdateInsertDataToDatabase
                        ' call in this method names a date column and passes False.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyNameList, "", updateColumnNameList, True, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("PrepaidCardInfo"), UCase("CRMPrepaidCardInfo")
                        Dim keyNameList(1) As String
                        keyNameList(0) = "ProductLevelID"
                        keyNameList(1) = "CardID"
                        Dim updateColumnNameList(-1) As String
                        ' Both prepaid info variants, plain and CRM, are written to
                        ' PrepaidCardInfo, matched on ProductLevelID plus CardID.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, "PrepaidCardInfo", dsUpdate.Tables(i), keyNameList, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("ValueDesign_CardNoDetail")
                        ' Card-number detail rows are checked against sourceID first, then written
                        ' matched on CardNo.
                        ImportDataMySQL.CheckAndUpdateValueDesignCardNoDetail(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), sourceID)

                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "CardNo", isWriteSQLStatementLog, fileName)

                    Case UCase("PrepaidCardHistory"), UCase("CRMPrepaidCardHistory")
                        ' The removal of history rows that are not to be updated is skipped in
                        ' AutoExportToHQ and SyncData modes. Every other mode runs it.
                        Select Case POSManageDataType
                            Case ManageDataTypeMode.AutoExportToHQ, ManageDataTypeMode.SyncData
                            Case Else
                                WriteDataToLogFile("Update PrepaidHistory : Check And Remove History That Not Update", "", transConn.ServerThread, threadNo)

                                ImportDataMySQL.CheckAndRemovePrepaidCardHistoryDataThatNotToBeUpdate(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), sourceID)
                        End Select
                        ' At HQ each row is stamped with the server time and marked as already
                        ' exported before insertion. The stored rows then record when HQ received
                        ' them.
                        If importFor = ProgramFor.HeadQuarter Then
                            Dim iAdd As Integer
                            For iAdd = 0 To dsUpdate.Tables(i).Rows.Count - 1
                                dsUpdate.Tables(i).Rows(iAdd).Item("InsertAtHQDateTime") = serverTime
                                dsUpdate.Tables(i).Rows(iAdd).Item("AlreadyExportToHQ") = 1
                            Next
                        End If

                        WriteDataToLogFile("Update PrepaidPointHistory : Delete Exist And Insert PrepaidCard History", "", transConn.ServerThread, threadNo)

                        ' Both plain and CRM history go to PrepaidCardHistory, replacing rows that
                        ' match HistoryComputerID plus HistoryID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "HistoryComputerID", "HistoryID", "PrepaidCardHistory", isWriteSQLStatementLog, fileName)

                        If importFor = ProgramFor.HeadQuarter Then
                            ' At HQ the card summary is recalculated with the matching info table.
                            ' If that table is absent, Tables() returns Nothing and an empty
                            ' DataTable is passed instead, so the summary routine always receives
                            ' a table object.
                            Dim prepaidCardInfoTable As DataTable
                            Select Case UCase(tableName)
                                Case UCase("PrepaidCardHistory")
                                    prepaidCardInfoTable = dsUpdate.Tables("PrepaidCardInfo")
                                Case UCase("CRMPrepaidCardHistory")
                                    prepaidCardInfoTable = dsUpdate.Tables("CRMPrepaidCardInfo")
                                Case Else
                                    prepaidCardInfoTable = New DataTable
                            End Select
                            If prepaidCardInfoTable Is Nothing Then
                                prepaidCardInfoTable = New DataTable
                            End If
                            CalculateOrInsertPrepaidCardSummaryData(transConn, transTrans, threadNo, sourceID, targetID, prepaidCardInfoTable, dsUpdate.Tables(i), serverTimeString)
                        End If
                        WriteDataToLogFile("Update PrepaidHistory : Update Prepaid Card Finish", " ", transConn.ServerThread, threadNo)
                    Case UCase("PrepaidCardTopupDetail")
                        ' Top-up details use four keys, starting with CardProductLevelID rather
                        ' than ProductLevelID.
                        Dim keyNameList(3) As String
                        keyNameList(0) = "CardProductLevelID"
                        keyNameList(1) = "CardID"
                        keyNameList(2) = "ComputerID"
                        keyNameList(3) = "TransactionID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, "PrepaidCardTopupDetail", dsUpdate.Tables(i), keyNameList, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("PrepaidCardRefundDetail")
                        Dim keyNameList(1) As String
                        ' Refund details are matched on RefundComputerID plus RefundID.
                        keyNameList(0) = "RefundComputerID"
                        keyNameList(1) = "RefundID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, "PrepaidCardRefundDetail", dsUpdate.Tables(i), keyNameList, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("PrepaidCardConfig")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "PrepaidCardConfig", isWriteSQLStatementLog, fileName)

                    Case UCase("MemberPromotionPackage")
                        ' Package rows not to be updated are removed using the component table
                        ' (Nothing when absent) and False as the last argument. The detail case
                        ' below passes an empty table and True.
                        ImportDataMySQL.CheckAndRemoveMemberPromotionPackageDataThatNotToBeUpdate(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables("MemberPromotionPackageComponent"), sourceID, False)
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "MemberPromotionPackage", "PackageID", isWriteSQLStatementLog, strXMLFileName)
                    Case UCase("MemberPromotionPackageComponent")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "MemberPromotionPackageComponent", "PackageID", isWriteSQLStatementLog, strXMLFileName)
                    Case UCase("MemberPromotionPackageDetail")
                        ImportDataMySQL.CheckAndRemoveMemberPromotionPackageDataThatNotToBeUpdate(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), New DataTable, sourceID, True)
                        ' Package details replace rows matching DetailID plus PackageID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "DetailID", "PackageID", "MemberPromotionPackageDetail", isWriteSQLStatementLog, fileName)

                    Case UCase("MaterialGroup"), UCase("MaterialDept"), UCase("UnitLarge"), UCase("UnitSmall"), UCase("UnitRatio")
                        ' Branch imports pass 0 as the shop argument to the material-table
                        ' replace; HQ imports pass sourceID.
                        Select Case importFor
                            Case ProgramFor.Branch
                                ImportDataMySQL.DeleteAllDataInMaterialTableAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, 0, isWriteSQLStatementLog, fileName)
                            Case ProgramFor.HeadQuarter
                                ImportDataMySQL.DeleteAllDataInMaterialTableAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, sourceID, isWriteSQLStatementLog, fileName)
                        End Select

                    Case UCase("Materials")
                        Select Case importFor
                            Case ProgramFor.Branch
                                ' At a branch, the target shop's current material ID is saved
                                ' before the related material tables are replaced.
                                ImportDataMySQL.SaveCurrentMaterialID(manageDBUtil, transConn, transTrans, targetID)

                                ImportDataMySQL.DeleteAllRelatedMaterialTableAndAddMaterialDataForImportToBrach(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), 0, isWriteSQLStatementLog, fileName)
                            Case ProgramFor.HeadQuarter
                                ImportDataMySQL.DeleteAllRelatedMaterialTableAndAddMaterialDataForImportToBrach(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), sourceID, isWriteSQLStatementLog, fileName)
                        End Select
                    Case UCase("MaterialComponent")
                        ' Material components are appended under tableName.
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("MaterialDocumentTypeSelectSetting"), UCase("MaterialDocumentTypeSelectSettingGroup"), UCase("MaterialDocumentTypeSelectSettingShop"), UCase("MaterialDocumentTypeUnitSetting"), UCase("MaterialDocumentTypeUnitSettingGroup"), UCase("MaterialDocumentTypeUnitSettingShop")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("MappingConvertMaterialByDeptSetting"), UCase("MaterialAccountData")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("MaterialDeptForViewFrontSaleStock")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "ProductLevelID", isWriteSQLStatementLog, fileName)

                    Case UCase("MaterialCostGroup")
                        Dim keyName(0) As String
                        keyName(0) = "MaterialCostGroupID"
                        Dim updateColumnNameList(0) As String
                        updateColumnNameList(0) = "MaterialCostTable"
                        ' MaterialCostGroupLinkInventory is added to the child list only when
                        ' present, which takes the list from 1 entry to 2.
                        If dsUpdate.Tables.Contains("MaterialCostGroupLinkInventory") Then
                            ReDim Preserve updateColumnNameList(updateColumnNameList.Length)
                            updateColumnNameList(updateColumnNameList.Length - 1) = "MaterialCostGroupLinkInventory"
                        End If
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("MaterialCostTable"), UCase("MaterialCostGroupLinkInventory")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case UCase("MaterialMinimumStockGroup")
                        Dim keyName(0) As String
                        keyName(0) = "MinimumStockGroupID"
                        ' Minimum-stock groups list their two child tables whether or not they are
                        ' in the set.
                        Dim updateColumnNameList(1) As String
                        updateColumnNameList(0) = "MaterialMinimumStockTable"
                        updateColumnNameList(1) = "MaterialMinimumStockGroupLinkInventory"
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("MaterialMinimumStockTable"), UCase("MaterialMinimumStockGroupLinkInventory")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("MaterialYieldSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case UCase("MaterialTransferPriceGroup")
                        ' Transfer-price groups reuse the MaterialCostGroupID key, with two child
                        ' tables that are always listed.
                        Dim keyName(0) As String
                        keyName(0) = "MaterialCostGroupID"
                        Dim updateColumnNameList(1) As String
                        updateColumnNameList(0) = "MaterialTransferPriceTable"
                        updateColumnNameList(1) = "MaterialTransferPriceGroupLinkInventory"
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("MaterialTransferPriceTable"), UCase("MaterialTransferPriceGroupLinkInventory")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case UCase("ProductCostTable")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ExchangeRate_ExchangeGroup")
                        Dim keyName(0) As String
                        ' Exchange groups are matched on ExchangeGroupID, with the exchange table
                        ' and shop link as children.
                        keyName(0) = "ExchangeGroupID"
                        Dim updateColumnNameList(1) As String
                        updateColumnNameList(0) = "ExchangeRate_ExchangeTable"
                        updateColumnNameList(1) = "ExchangeRate_ShopLink"
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("ExchangeRate_ExchangeTable"), UCase("ExchangeRate_ShopLink")
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ExchangeRate_Currency"), UCase("ExchangeRate_Config")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case UCase("ExportPromotionDeleteData")
                        ' Receives the whole data set and targetID. The promotion tables that
                        ' follow in the set are appended after this delete.
                        ImportDataMySQL.DeleteAllPromotionDataInDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate, targetID)
                    Case UCase("PromotionDiscount"), UCase("PromotionProducts"), UCase("PromotionBonusProduct"), UCase("PromotionPriceGroup"), UCase("PromotionLink"), UCase("PromotionShopLink"), UCase("ReceiptPromotionHeaderFooter"), UCase("PromotionLockPayType")
                        ' Promotion tables are first written with a block insert. If that throws,
                        ' the error is logged and the same rows are written again with
                        ' AddNewDataToDatabase, inside the same transaction. An exception from the
                        ' second attempt is not caught here and ends the whole import.
                        Try
                            ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                        Catch ex As Exception
                            WriteImportErrorToLogFile("Update Data into database fail At Function UpdateDataSetInToDatabase.", "At DataTable = " & tableName & " : " & ex.ToString & vbLf & "Start Using AddNewDataToDatabase", threadNo)

                            ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                        End Try

                    Case UCase("PromotionLevels")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "PromotionLevelID", isWriteSQLStatementLog, fileName)

                    Case UCase("VoucherDetail"), UCase("PromotionVoucherDetail")
                        ' Both voucher detail variants use one writer that takes no destination
                        ' name.
                        ImportDataMySQL.DeleteAllVoucherDetailAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), isWriteSQLStatementLog, fileName)
                    Case UCase("VoucherRange"), UCase("PromotionVoucherRange")
                        ' Both range variants are appended into VoucherRange.
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "VoucherRange", isWriteSQLStatementLog, fileName)
                    Case UCase("PromotionVouchers"), UCase("Vouchers")
                        ' Vouchers are matched on three keys: VoucherTypeID, VoucherID and
                        ' ComputerID.
                        Dim keyName(2) As String
                        keyName(0) = "VoucherTypeID"
                        keyName(1) = "VoucherID"
                        keyName(2) = "ComputerID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, "Vouchers", dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("PromotionMemberGroup")
                        ' Promotion-side copies of member groups, members, staff roles and staffs
                        ' are written to the base tables. Members written here skip the
                        ' negative-ID and same-code steps of the Members case and name no child
                        ' tables.
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "MemberGroup", "MemberGroupID", isWriteSQLStatementLog, fileName)
                    Case UCase("PromotionMembers")
                        Dim keyName(0) As String
                        keyName(0) = "MemberID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, "Members", dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("PromotionStaffRole")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "StaffRole", "StaffRoleID", isWriteSQLStatementLog, fileName)
                    Case UCase("PromotionStaffs")
                        Dim keyName(0) As String
                        keyName(0) = "StaffID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, "Staffs", dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("MemberPromotionPackageSetting")
                        Dim keyNameList(0) As String
                        keyNameList(0) = "PromotionPackageID"
                        Dim updateColumnNameList(1) As String
                        updateColumnNameList(0) = "MemberPromotionPackageMemberGroupSetting"
                        updateColumnNameList(1) = "MemberPromotionPackageComponentSetting"
                        ' Package settings are matched on PromotionPackageID, with the
                        ' member-group and component settings as children.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyNameList, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("MemberPromotionPackageMemberGroupSetting"), UCase("MemberPromotionPackageComponentSetting")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case UCase("PackageDetail")
                        ' Package detail and history tables are written with
                        ' UpdateDataToDataSource, keyed on ProductLevelID plus PackageID.
                        ImportDataMySQL.UpdateDataToDataSource(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "ProductLevelID", "PackageID", isWriteSQLStatementLog, fileName)
                    Case UCase("PackageHistory"), UCase("PackageFreeProductHistory")
                        ImportDataMySQL.UpdateDataToDataSource(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "ProductLevelID", "PackageID", isWriteSQLStatementLog, fileName)

                    Case UCase("Document")
                        haveDocument = True
                        ' The document check reads Document and DocDetail from the set by name
                        ' (DocDetail is Nothing when absent) and takes sourceID. Document rows
                        ' matching ShopID plus DocumentID are then replaced. DocDetail and the
                        ' stock history tables below use the same two keys.
                        ImportDataMySQL.CheckAndRemoveDocumentThatNotToBeUpdateAndSetColumnForImportData(manageDBUtil, transConn, transTrans, dsUpdate.Tables("Document"), dsUpdate.Tables("DocDetail"), sourceID)
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "DocumentID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("DocDetail")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "DocumentID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("StockHistory")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "DocumentID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("StockDetailHistory")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "DocumentID", tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("DailyStockMaterial"), UCase("MonthlyStockMaterial"), UCase("WeeklyStockMaterial"), UCase("StockCountMaterial"), UCase("MaterialGroupSettingStockCountAmount")
                        ' Periodic stock tables replace rows matching ShopID plus ProductLevelID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "ProductLevelID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("StockCountMaterialSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)


                    Case UCase("DocumentTemplate"), UCase("DocumentTemplateDetail")
                        ' Templates and template details are keyed on TemplateShopID plus
                        ' TemplateID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "TemplateShopID", "TemplateID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("DocumentTemplateShopLink")
                        ' Deletes the target's template shop links, using InventoryID as the shop
                        ' column.
                        ImportDataMySQL.DeleteShopLinkTable(manageDBUtil, transConn, transTrans, tableName, "InventoryID", targetID)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("DocumentTemplateSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("Vendors")
                        Dim keyName(0) As String
                        keyName(0) = "VendorID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("VendorGroup")
                        ' Vendor groups replace rows matching ShopID plus VendorGroupID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "VendorGroupID", tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("Commission"), UCase("CommissionLevels"), UCase("CommissionProducts"), UCase("CommissionStaff")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case UCase("OrderTransaction"), UCase("DepositTransaction")
                        Dim importSaleDataToCopyTableType As Integer


                        ' Only HQ imports ask the database for the copy type. Branch imports use
                        ' 0, which falls to Case Else and an empty suffix.
                        If importFor = ProgramFor.HeadQuarter Then
                            importSaleDataToCopyTableType = ImportDataMySQL.ImportDataToCopyTableType(manageDBUtil, transConn, transTrans)
                        Else
                            importSaleDataToCopyTableType = 0
                        End If

                        Select Case importSaleDataToCopyTableType
                            Case 1
                                copySaleTableSuffix = sourceID
                                ' Left-pads the source ID with zeros to at least four characters:
                                ' 7 gives "0007" and 12 gives "0012". 12345 stays "12345", because
                                ' the loop only adds characters and never trims.
                                Do Until Len(copySaleTableSuffix) >= 4
                                    copySaleTableSuffix = "0" & copySaleTableSuffix
                                Loop
                            Case 2
                                ' Type 2 uses the fixed TABLEORDERTRANSACTION_FORIMPORT suffix
                                ' whatever the source.
                                copySaleTableSuffix = TABLEORDERTRANSACTION_FORIMPORT
                            Case Else
                                copySaleTableSuffix = ""
                        End Select

                        ' This removes the existing sale rows before the block insert that
                        ' follows. It receives the whole data set, the table list read before
                        ' the transaction, and deleteSaleDataErrorStep. Whatever that last
                        ' variable holds when an error occurs is added to the error text.
                        ImportDataMySQL.DeleteSaleDataInAllTableAndCheckCopyTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate, copySaleTableSuffix, tableName, allTableNameList, deleteSaleDataErrorStep)

                        ' Rows go to tableName plus the suffix. For example DepositTransaction
                        ' with "0012" becomes DepositTransaction0012; with an empty suffix the
                        ' base table is used.
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName & copySaleTableSuffix, isWriteSQLStatementLog, fileName)

                    Case UCase("OrderDetail"), UCase("OrderDiscountDetail"), UCase("OrderCommissionDetail"), UCase("OrderSPAProductSetLinkDetail"), UCase("OrderProductLinkDetail"), UCase("OrderBookRecord"), UCase("OrderStaffDetail"), UCase("PayDetail"), UCase("OrderPrintNoRecord"), UCase("OrderProcessDetail"), UCase("OrderTransactionOtherIncomeDetail"), UCase("OrderUnselectComponent"), UCase("PayByVoucher"), UCase("WirelessOrderTransaction"), UCase("OrderCommentDetail"), UCase("OrderCommentWithPriceDetail"), UCase("OrderPromotionDiscountDetail"), UCase("RecordOrderTransaction"), UCase("RecordOrderDetail"), UCase("RecordPromotionDetail"), UCase("EDC_PaymentInfo"), UCase("EDC_VoidTransaction"), UCase("OrderCreateCouponVoucher"), UCase("OrderTransactionEndBillDetail"), UCase("OrderTransactionDeliveryDetail"), UCase("OrderTransactionAddressDetail"), UCase("KDS_OrderProcessHeader"), UCase("KDS_OrderProcessDetail"), UCase("OrderTransactionTimeDetail"), UCase("Delivery_DispatcherTaskLink"), UCase("CanCan_PaymentInfo"), UCase("RBSC_PaymentInfo"), UCase("BuzzBee_ManualVoidPayDetail")
                        ' These detail tables reuse the suffix left by the last
                        ' OrderTransaction or DepositTransaction table already processed. If
                        ' none came earlier in the set, copySaleTableSuffix is still "" and the
                        ' rows go into the base tables.
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName & copySaleTableSuffix, isWriteSQLStatementLog, fileName)

                    Case UCase("KDSTransactionDetail"), UCase("CommissionSaleStaff"), UCase("QuestionDefineDetail"), UCase("SplitOrderTransaction"), UCase("ChangeReturnTransactionLink"), UCase("ChangeReturnOrderDetailLink"), UCase("VSmart_OrderMaster"), UCase("VSmart_OrderDetail"), UCase("VSmart_RedeemInfo"), UCase("VSmart_RedeemMaster"), UCase("VSmart_RedeemDetail"), UCase("VSmart_OrderDiscountData"), UCase("VSmart_OrderPaymentData"), UCase("VSmart_PromotionData"), UCase("VSmart_SlipAdInfo"), UCase("VSmart_SlipAdInfoDetail"), UCase("OrderLoyaltyCard")
                        ' These sale-related tables are appended under their base names with no
                        ' suffix, even while OrderTransaction rows are going to a copy table.
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("SCDDISCOUNT_Detail"), UCase("SCDDISCOUNT_OrderDetail")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("OrderTransactionFront")
                        ' Deletes the front sale data for sourceID with the help of the whole data
                        ' set, then appends the front transaction. The front detail tables in the
                        ' next case only append.
                        ImportDataMySQL.DeleteSaleDataInFrontTable(manageDBUtil, transConn, transTrans, sourceID, dsUpdate)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("OrderDetailFront"), UCase("OrderDetailPriceCalculateTemp"), UCase("OrderProcessDetailFront"), UCase("QueueCustomerFront")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("DepositTransaction_NEW")
                        ' Deposits not to be updated are removed first. The rows then go to
                        ' DepositTransaction, not DepositTransaction_NEW, replacing rows that
                        ' match ComputerID plus TransactionID.
                        ImportDataMySQL.CheckAndRemoveDepositThatNotToBeUpdate(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate, sourceID)
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ComputerID", "TransactionID", "DepositTransaction", isWriteSQLStatementLog, fileName)

                    Case UCase("DepositOrderDetail"), UCase("DepositOrderPromotionDiscountDetail"), UCase("DepositOrderProductLinkDetail"), UCase("DepositOtherIncomeDetail"), UCase("DepositPayByVoucher"), UCase("DepositOrderCommentDetailLink")
                        ' Deposit detail tables replace their own rows by ComputerID plus
                        ' TransactionID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ComputerID", "TransactionID", tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("CAC_CounterService_InvoiceDetail"), UCase("CAC_CounterService_InvoiceOrderDetail")
                        ' Invoice details replace rows by ProductLevelID plus InvoiceID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevelID", "InvoiceID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("CAC_GenerateRewardDataInfo")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevelID", "GenerateID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("CAC_MemberUsePrivilege")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "POS_ComputerID", "POS_TransactionID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("EPrintReceiptTransactionDetail")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ComputerID", "TransactionID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("EPrintFullTaxInvoiceDetail")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "FullTaxInvoiceComputerID", "FullTaxInvoiceID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("EPrintReceiptDetailPrintTime")
                        ' The print-time table triggers a delete across all e-print tables using
                        ' the whole data set, and is then appended. The two other receipt-detail
                        ' tables only append.
                        ImportDataMySQL.DeleteEPrintDataInAllTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("EPrintReceiptDetail"), UCase("EPrintReceiptDetailFontType")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("EPrintPTTFullTaxInvoiceDetail")
                        ' The full-tax invoice detail table also triggers its delete across tables
                        ' before appending. Its order-detail table only appends.
                        ImportDataMySQL.DeleteEPrintPTTFullTaxDataInAllTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("EPrintPTTFullTaxInvoiceOrderDetail")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("TSC_IssueCouponDetail"), UCase("TSC_IssuePointDetail"), UCase("TSC_PaymentTransaction"), UCase("TSC_PayPurseDetail"), UCase("TSC_RedeemCouponDetail"), UCase("TSC_RedeemPointDetail"), UCase("TSC_VoidTransaction"), UCase("TSC_TransactionFooter")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("TSC_SettlementHistory"), UCase("TSC_SettlementInfo")
                        ' Both settlement tables are written into the settlement-history table,
                        ' replacing rows by ComputerID plus SettlementID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ComputerID", "SettlementID", "TSC_SettlementHistory", isWriteSQLStatementLog, fileName)
                    Case UCase("TSC_ActivateCardInfo")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ComputerID", "ActivateID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("TSC_BuyECoupon")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "POS_ComputerID", "POS_TransactionID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("TSC_PurseReloadFill"), UCase("TSC_PurseReloadCancel")
                        ' Reload fill and cancel first delete their rows across tables by
                        ' tableName, then append. The Reload detail tables below are appended into
                        ' the matching base tables, without the Reload suffix.
                        ImportDataMySQL.DeleteTSCReloadDataInAllTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("TSC_IssueCouponDetailReload")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "TSC_IssueCouponDetail", isWriteSQLStatementLog, fileName)
                    Case UCase("TSC_IssuePointDetailReload")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "TSC_IssuePointDetail", isWriteSQLStatementLog, fileName)
                    Case UCase("TSC_RedeemCouponDetailReload")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "TSC_RedeemCouponDetail", isWriteSQLStatementLog, fileName)
                    Case UCase("TSC_RedeemPointDetailReload")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "TSC_RedeemPointDetail", isWriteSQLStatementLog, fileName)

                    Case UCase("OrderTransactionFullTaxInvoice"), UCase("OrderFullTaxInvoiceLink")
                        ' Full-tax invoice tables are matched on FullTaxInvoiceComputerID plus
                        ' FullTaxInvoiceID.
                        Dim keyName(1) As String
                        keyName(0) = "FullTaxInvoiceComputerID"
                        keyName(1) = "FullTaxInvoiceID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("PayByCreditMoney")
                        ' Credit-money payments replace rows by CMComputerID plus CMTransactionID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "CMComputerID", "CMTransactionID", tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("Session")
                        Dim keyName(1) As String
                        keyName(0) = "ComputerID"
                        keyName(1) = "SessionID"
                        Dim updateColumnNameList(-1) As String
                        ' Sessions are matched on ComputerID plus SessionID and compared on
                        ' SessionUpdateDate.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "SessionUpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                    Case UCase("SessionBankAccountDetail"), UCase("SessionBankAccountLink")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "AccountShopID", "AccountID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("SessionAdjustAmountInAccount")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "SessionComputerID", "SessionID", tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("SessionEndDayDetail")
                        ' Session end-day details not to be updated are removed against sourceID
                        ' before the write. The terminal variant writes first, then derives
                        ' end-day detail rows from the terminal rows.
                        ImportDataMySQL.CheckAndRemoveSessionEndDayDetailThatNotToBeUpdate(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), sourceID)
                        ImportDataMySQL.UpdateSessionEndDayDetailIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("SessionTerminalEndDayDetail")
                        ImportDataMySQL.UpdateSessionEndDayDetailIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                        ImportDataMySQL.InsertSessionEndDayDetailFromTerminalEndDay(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), isWriteSQLStatementLog, fileName)
                    Case UCase("SessionOOTOYADailyDetail")
                        ImportDataMySQL.UpdateSessionEndDayDetailIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("SessionEditOpenAmount")
                        ' Open-amount edits replace rows by ComputerID, SessionID and EditID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor3KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ComputerID", "SessionID", "EditID", tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("ExpenseDept")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ExpenseDept", "ExpenseDeptID", isWriteSQLStatementLog, fileName)
                    Case UCase("Expenses")
                        ' Expenses are matched on ExpenseShopID plus ExpenseID.
                        Dim keyName(1) As String
                        keyName(0) = "ExpenseShopID"
                        keyName(1) = "ExpenseID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("SaleDocument")
                        haveDocument = True
                        ' tableName is switched to Document, so the write targets Document and the
                        ' error text shows Document rather than SaleDocument. The check still
                        ' reads SaleDocument and SaleDocDetail from the set.
                        tableName = "Document"
                        ImportDataMySQL.CheckAndRemoveDocumentThatNotToBeUpdateAndSetColumnForImportData(manageDBUtil, transConn, transTrans, dsUpdate.Tables("SaleDocument"), dsUpdate.Tables("SaleDocDetail"), sourceID)
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "DocumentID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("SaleDocDetail")
                        ' SaleDocDetail rows likewise go into DocDetail under the same two keys.
                        tableName = "DocDetail"
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "DocumentID", tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("VSmart_Footer"), UCase("VSmart_MappingPayment"), UCase("VSmart_RedeemPointPaymentSetting"), UCase("VSmart_PayTypeNotCalculateLoyaltyPoint"), UCase("VSmart_TenderTypeDiscountTypeMapping"), UCase("VSmart_EarnPointByType")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("TELROMEXFeatureConfigSetting"), UCase("VSmart_MerchantTerminalSetting")
                        ' Shop-linked settings are replaced for targetID only, with ProductLevelID
                        ' as the shop column.
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabaseForShopLink(manageDBUtil, transConn, transTrans, targetID, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "ProductLevelID", isWriteSQLStatementLog, fileName)
                    Case UCase("VSmart_GenerateDataInfo")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductLevelID", "GenerateID", tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("VSmart_BatchDetail")
                        ' Batch details are checked against sourceID, then replaced by MID, TID
                        ' and BatchID.
                        ImportDataMySQL.CheckVSmartBatchDetailDataThatNotToBeUpdateInDataTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), sourceID)
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor3KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "MID", "TID", "BatchID", tableName, isWriteSQLStatementLog, fileName)


                    Case UCase("CashOutOrderTransaction")
                        ' Cash-out and expense headers first delete their transactions across
                        ' tables, with the flag False for cash-out and True for expense. Their
                        ' detail tables only append.
                        ImportDataMySQL.DeleteExpenseOrCashoutTransactionDataInAllTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), False)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("CashOutOrderDetail")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ExpenseOrderTransaction")
                        ImportDataMySQL.DeleteExpenseOrCashoutTransactionDataInAllTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), True)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("ExpenseOrderDetail")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("RedeemPointOrderTransaction")
                        ' Redeem-point headers delete across tables before appending; their
                        ' details only append.
                        ImportDataMySQL.DeleteRedeemPointTransactionDataInAllTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i))
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("RedeemPointOrderDetail")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("PickTransactionHistory")
                        Dim keyName(1) As String
                        keyName(0) = "ProductLevelID"
                        keyName(1) = "BatchID"
                        Dim updateColumnNameList(0) As String
                        updateColumnNameList(0) = "PickTransactionDetail"
                        ' Pick history is matched on ProductLevelID plus BatchID and compared on
                        ' CreateBatchDateTime, with PickTransactionDetail as its child.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "CreateBatchDateTime", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("PickTransactionDetail")
                        ' In the two sync modes, details replace rows by ComputerID plus
                        ' TransactionID. Every other mode only appends them.
                        Select Case POSManageDataType
                            Case ManageDataTypeMode.SyncPickTransactionData, ManageDataTypeMode.TransferSyncDataBetweenDBMode
                                ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ComputerID", "TransactionID", tableName, isWriteSQLStatementLog, fileName)
                            Case Else
                                ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                        End Select


                    Case UCase("SummarySaleByDate")
                        ' With AndAlso, the export check queries the database only when the global
                        ' option is on. Example: option on and the check returns False gives True,
                        ' so the write below is skipped and the summary is rebuilt after all
                        ' tables. Any other combination writes the incoming summary rows now.
                        If GlobalVariable.AutoExportDataToHQIncludeSaleData AndAlso ExportDataMySQL.IsExportSaleDataOnlyAlreadyExportToHQIs0ToWebService(manageDBUtil, transConn, transTrans) = False Then
                            recalculateSummarySaleAfterImport = True
                        Else
                            recalculateSummarySaleAfterImport = False
                        End If

                        If recalculateSummarySaleAfterImport = False Then
                            ImportDataMySQL.UpdateSummarySaleOrPaymentByDate(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), sourceID, True, isWriteSQLStatementLog, fileName)
                        End If
                    Case UCase("SummaryPaymentByDate")
                        ' Payment summaries are written directly in every mode; the boolean is
                        ' False here and True for the sale summary.
                        ImportDataMySQL.UpdateSummarySaleOrPaymentByDate(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), sourceID, False, isWriteSQLStatementLog, fileName)

                    Case UCase("TransactionAlreadyAtHQ_SaleDate")
                        Continue For
                    Case UCase("TransactionAlreadyAtHQ_Transaction")
                        ' Receives the whole data set and targetID, not only this table. The
                        ' _SaleDate table itself is skipped above and never written.
                        ImportDataMySQL.SetAlreadyExportToHQAtBranchForAutoExportIncludeSale(manageDBUtil, transConn, transTrans, dsUpdate, targetID, isWriteSQLStatementLog, fileName)

                    Case UCase("TransferDataType"), UCase("TransferDataTypeFor"), UCase("TransferDataTypeGroupSetting"), UCase("TransferDataTypeSetting"), UCase("TransferDataExceptTable")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("HistoryOfChangeDetailSubmitOrder"), UCase("HistoryOfMoveOrderDetail"), UCase("HistoryOfMoveTable"), UCase("HistoryOfPrintBillDetail"), UCase("HistoryOfRePrintOrderDetail"), UCase("HistoryOfChangePromotionDetail"), UCase("HistoryOfSkipCalculateSCDetail")
                        ' History tables are written by HistoryID plus a second key column,
                        ' ComputerID for this group.
                        ImportDataMySQL.UpdateTransactionHistoryIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "HistoryID", "ComputerID", isWriteSQLStatementLog, fileName)

                    Case UCase("HistoryOfFeatureOnComputer"), UCase("HistoryOfCreateCouponVoucher"), UCase("BuffetChangeTimeHistory"), UCase("HistoryOfManualSearchMember")
                        ' This group has its own writer, which takes no key columns.
                        ImportDataMySQL.UpdateTransactionHistoryFeatureOnComputerIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("HistoryOfPrintCashOutBillDetail"), UCase("HistoryOfCreateTransactionFromVoidTransaction"), UCase("ReasonOrderDetail")
                        ImportDataMySQL.UpdateTransactionHistoryIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "HistoryID", "ComputerID", isWriteSQLStatementLog, fileName)
                    Case UCase("HistoryOfChangeMemberCode")
                        ' Member code history uses ProductLevelID as its second key; the full-tax
                        ' invoice history uses FullTaxInvoiceComputerID.
                        ImportDataMySQL.UpdateTransactionHistoryIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "HistoryID", "ProductLevelID", isWriteSQLStatementLog, fileName)
                    Case UCase("HistoryOfEditFullTaxInvoice")
                        ImportDataMySQL.UpdateTransactionHistoryIntoDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "HistoryID", "FullTaxInvoiceComputerID", isWriteSQLStatementLog, fileName)

                    Case UCase("DiscountButton")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("BarCodeDetailFromProduct")
                        ' Both barcode sources are written to BarCodeDetail. Product-side rows
                        ' replace by ProductID plus MaterialID; material-side rows go through the
                        ' full-replace writer.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProductID", "MaterialID", "BarCodeDetail", isWriteSQLStatementLog, fileName)
                    Case UCase("BarCodeDetailFromMaterial")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "BarCodeDetail", isWriteSQLStatementLog, fileName)
                    Case UCase("BarCodeSupplierInfo")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "BarCodeSupplierInfo", isWriteSQLStatementLog, fileName)

                    Case UCase("FrontProductiOnSetting"), UCase("FrontProductiOnProductAmountButton")
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, "ProductLevelID", isWriteSQLStatementLog, fileName)
                    Case UCase("BuffetProductDeptForLinkSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "BuffetProductDeptForLinkSetting", isWriteSQLStatementLog, fileName)

                    Case UCase("RewardPointSetting")
                        Dim keyName(0) As String
                        keyName(0) = "RewardSettingID"
                        Dim updateColumnNameList(-1) As String
                        ' Reward settings are matched on RewardSettingID, then
                        ' RemoveNotUpdateRewardRedeemDataTable runs with True. The redeem case
                        ' below does the same with RedeemID and False. The two Delete tables call
                        ' SetDeleteRewardRedeemNotInAllShopLink with the same True/False split.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                        ImportDataMySQL.RemoveNotUpdateRewardRedeemDataTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate, targetID, True)
                    Case UCase("RewardPointShopLink"), UCase("RewardPointProductSetting"), UCase("RewardPointSettingPriceLevel"), UCase("RewardPointSpecialDaySetting"), UCase("RewardPointPaymentSetting"), UCase("RewardPointMemberGroupSetting")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("DeleteRewardPointSetting")
                        ImportDataMySQL.SetDeleteRewardRedeemNotInAllShopLink(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), targetID, True)

                    Case UCase("RedeemPointSetting")
                        Dim keyName(0) As String
                        keyName(0) = "RedeemID"
                        Dim updateColumnNameList(-1) As String
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)
                        ImportDataMySQL.RemoveNotUpdateRewardRedeemDataTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate, targetID, False)
                    Case UCase("RedeemPointShopLink"), UCase("RedeemPointProduct")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("RedeemPointPaymentAmountButton")
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)
                    Case UCase("DeleteRedeemPointSetting")
                        ImportDataMySQL.SetDeleteRewardRedeemNotInAllShopLink(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), targetID, False)

                    ' An empty case, so this table is neither written nor sent to Case Else.
                    Case UCase("AllProductForRedeemReward")

                    Case UCase("RewardPointHistory"), UCase("CRMRewardPointHistory")
                        ' Same steps as prepaid card history. The removal is skipped in
                        ' AutoExportToHQ and SyncData, HQ rows are stamped, and rows are replaced
                        ' in RewardPointHistory by HistoryComputerID plus HistoryID. At HQ the
                        ' summary is then recalculated.
                        Select Case POSManageDataType
                            Case ManageDataTypeMode.AutoExportToHQ, ManageDataTypeMode.SyncData
                            Case Else
                                WriteDataToLogFile("Update RewardPointHistory : Check And Remove History That Not Update", "", transConn.ServerThread, threadNo)
                                ImportDataMySQL.CheckAndRemoveRewardPointHistoryDataThatNotToBeUpdate(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), sourceID)
                        End Select
                        If importFor = ProgramFor.HeadQuarter Then
                            Dim iAdd As Integer
                            For iAdd = 0 To dsUpdate.Tables(i).Rows.Count - 1
                                dsUpdate.Tables(i).Rows(iAdd).Item("InsertAtHQDateTime") = serverTime
                                dsUpdate.Tables(i).Rows(iAdd).Item("AlreadyExportToHQ") = 1
                            Next
                        End If
                        WriteDataToLogFile("Update RewardPointHistory : Delete Exist And Insert RewardPoint History", "", transConn.ServerThread, threadNo)

                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "HistoryComputerID", "HistoryID", "RewardPointHistory", isWriteSQLStatementLog, fileName)

                        If importFor = ProgramFor.HeadQuarter Then
                            CalculateOrInsertRewardPointSummaryData(transConn, transTrans, threadNo, sourceID, targetID, dsUpdate.Tables(i), serverTimeString)
                        End If
                        WriteDataToLogFile("Update RewardPointHistory : Update Reward Point Finish", " ", transConn.ServerThread, threadNo)

                    Case UCase("RewardPointTransactionOfflineMember")
                        ' At HQ the offline members are first checked with sourceID and
                        ' serverTime. Rows are then replaced by ComputerID plus TransactionID.
                        ' Finally HQ updates member data and points, passing the table list read
                        ' before the transaction and False.
                        If importFor = ProgramFor.HeadQuarter Then
                            ImportDataMySQL.OfflineMember_CheckExistMemberForOfflineMemberDataTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), sourceID, serverTime)
                        End If
                        WriteDataToLogFile("Update RewardPointTransactionOfflineMember : Delete Exist And Insert RewardPointTransactionOfflineMember", "", transConn.ServerThread, threadNo)
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ComputerID", "TransactionID", "RewardPointTransactionOfflineMember", isWriteSQLStatementLog, fileName)
                        If importFor = ProgramFor.HeadQuarter Then
                            OfflineMember_UpdateMemberDataAndUpdateRewardPoint(transConn, transTrans, threadNo, dsUpdate.Tables(i), allTableNameList, serverTimeString, False)
                        End If
                        WriteDataToLogFile("Update RewardPointTransactionOfflineMember : Update Offline Member Finish", " ", transConn.ServerThread, threadNo)

                    ' Not written by this loop; the additional-data import below receives the
                    ' whole data set.
                    Case UCase("OOTOYAProductLevel")
                        Continue For

                    Case UCase("OOTOYAGroupData")
                        Continue For

                    Case UCase("ExportDailySaleDetail")
                        Continue For

                    Case UCase("OOTOYADataOutput")
                        ' The flag is set before the call, so an exception inside the call, or the
                        ' Throw below, reports resultTextAdditionalManageData instead of the
                        ' exception text. It is reset only after the call succeeds.
                        haveOotoyaData = True

                        resultTextAdditionalManageData = ""
                        If pRoMiSe_AdditionalManageData.pRoMiSeAdditionalManageData.ImportAdditionalDataFromDataSet(manageDBUtil, transConn, transTrans, serverTimeString, dsUpdate, resultTextAdditionalManageData) = False Then

                            ' A message-less exception sends control to the Catch, which rolls
                            ' back everything written so far.
                            Throw New Exception()
                        End If
                        haveOotoyaData = False

                    Case UCase("RewardPointSummary"), UCase("INETLOGA_MemberLink")
                        Dim keyName(0) As String
                        keyName(0) = "MemberID"
                        Dim updateColumnNameList(-1) As String
                        ' Reward summaries and member links are matched on MemberID and compared
                        ' on UpdateDate.
                        ImportDataMySQL.UpdateInsertDataToDatabase(manageDBUtil, transConn, transTrans, tableName, dsUpdate.Tables(i), keyName, "UpdateDate", updateColumnNameList, False, sourceID, dsUpdate, isWriteSQLStatementLog, fileName)

                    Case UCase("ProgramPropertyPropertyLevel"), UCase("ProgramPropertyShopLevel"), UCase("ProgramPropertyComputerLevel")
                        ' All three property-level tables go into ProgramProperty, replacing rows
                        ' that match ProgramTypeID plus PropertyID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProgramTypeID", "PropertyID", "ProgramProperty", isWriteSQLStatementLog, fileName)

                    Case UCase("ProgramPropertyValuePropertyLevel"), UCase("ProgramPropertyValueShopLevel"), UCase("ProgramPropertyValueComputerLevel")
                        ' The value tables first have their branch-changeable values set, then go
                        ' into ProgramPropertyValue by ProgramTypeID, PropertyID and KeyID.
                        ImportDataMySQL.SetProgramPropertyValueThatCanChangeAtBranch(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i))
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor3KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ProgramTypeID", "PropertyID", "KeyID", "ProgramPropertyValue", isWriteSQLStatementLog, fileName)

                    Case UCase("VOUCHER_SYNCLOG")
                        ' The e-voucher sync receives the server time and this table only.
                        ImportDataMySQL.EVoucher_SyncAndSetStatusForEVoucher(manageDBUtil, transConn, transTrans, serverTime, dsUpdate.Tables(i))

                    Case UCase("OrderTransaction_SKIP")
                        ' Skip tables are not written. The empty DOCDETAIL_SKIP case below has the
                        ' same effect, since nothing runs for it.
                        Continue For

                    Case UCase("DOCUMENT_SKIP")
                        Continue For

                    Case UCase("DOCDETAIL_SKIP")

                    Case UCase("QueueTransactionConfigSetting"), UCase("QueueTransactionConfigSaleMode")
                        ' Queue settings delete the target shop's rows by ProductLevelID, then
                        ' append.
                        ImportDataMySQL.DeleteShopLinkTable(manageDBUtil, transConn, transTrans, tableName, "ProductLevelID", targetID)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)
                    Case UCase("DeliveryTransactionConfigSetting")
                        ImportDataMySQL.DeleteAllDataInDatabaseAndAddDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                    Case UCase("DeliveryTransactionConfigSetting_PrintProduct")
                        ImportDataMySQL.DeleteShopLinkTable(manageDBUtil, transConn, transTrans, tableName, "ProductLevelID", targetID)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case UCase("BuzzeBee_ShopSetting")
                        ImportDataMySQL.DeleteShopLinkTable(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i).TableName, "ProductLevelID", targetID)
                        ImportDataMySQL.AddBlockOfDataInToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case UCase("BuzzeBee_ComputerSetting"), UCase("ValueDesign_ComputerSetting")
                        ' Computer-level settings are matched on ComputerID.
                        ImportDataMySQL.AddNewOrUpdateDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), dsUpdate.Tables(i).TableName, "ComputerID", isWriteSQLStatementLog, fileName)

                    Case UCase("BuzzBee_LogInfo"), UCase("ValueDesign_LogInfo")
                        ' Log tables replace rows by ShopID plus LogID; settlement info uses
                        ' ShopID plus SettlementID.
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "LogID", dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case UCase("BuzzBee_SettlementInfo")
                        ImportDataMySQL.DeleteExistDataAndAddBlockOfDataIntoDatabaseFor2KeyDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), "ShopID", "SettlementID", dsUpdate.Tables(i).TableName, isWriteSQLStatementLog, fileName)

                    Case Else
                        ' Any table name not listed above is appended into a table of the same
                        ' name rather than ignored. A new table whose rows must replace existing
                        ' ones needs its own case.
                        ImportDataMySQL.AddNewDataToDatabase(manageDBUtil, transConn, transTrans, dsUpdate.Tables(i), tableName, isWriteSQLStatementLog, fileName)

                End Select
            Next

            ' From here on, an error is reported under this label instead of a table name.
            tableName = "Update Data After Import All Data To Database"

            ' Follow-up steps chosen by the data types gathered in the first pass; an empty list
            ' skips them all. Each step runs inside the same transaction.
            For i = 0 To restartTypeList.Length - 1
                Select Case restartTypeList(i)
                    Case ManageDataType.AccessMember
                        ' After the access tables have been replaced, members left without a
                        ' member group are cleared; the next case does the same for staffs without
                        ' a staff role.
                        ImportDataMySQL.ClearMemberNotInAnyMemberGroup(manageDBUtil, transConn, transTrans)
                    Case ManageDataType.StaffRolePermission
                        ImportDataMySQL.ClearStaffNotInAnyStaffRole(manageDBUtil, transConn, transTrans)
                    Case ManageDataType.Document
                        ' Document imports drop the not-updated temporary table for sourceID. At a
                        ' branch they also set the receiver on transfer documents.
                        ImportDataMySQL.DropNotUpdatedocTempTable(manageDBUtil, transConn, transTrans, sourceID)
                        If importFor = ProgramFor.Branch Then
                            ImportDataMySQL.CheckAndSetReceiveByForTransferDocument(manageDBUtil, transConn, transTrans)
                        End If
                    Case ManageDataType.OrderTransaction
                        ' Copy-table rows are moved into the real tables only for HQ imports whose
                        ' suffix is non-empty, meaning the last sale header table chose copy type
                        ' 1 or 2.
                        If importFor = ProgramFor.HeadQuarter And copySaleTableSuffix <> "" Then
                            WriteDataToLogFile("Import Sale Data : Check For Transaction From Copy Table To Real Table", " ", transConn.ServerThread, threadNo)
                            ImportOrderTransactionFromImportCopyTable(transConn, transTrans, threadNo, dsUpdate, copySaleTableSuffix, allTableNameList, isWriteSQLStatementLog, fileName)
                        End If
                    Case ManageDataType.AutoExportToHQ
                        ' Updates the transfer log for the source and target pair with the server
                        ' time.
                        ImportDataMySQL.SetUpdateDateTransferLogForAutoExportToHQ(manageDBUtil, transConn, transTrans, sourceID, targetID, serverTimeString)
                End Select
            Next

            If recalculateSummarySaleAfterImport = True Then
                WriteDataToLogFile("ReCalculate SummarySaleByDate After import sale data", " ", transConn.ServerThread, threadNo)

                ' Runs after the follow-up steps and still inside the transaction, using the data
                ' set and sourceID.
                ImportDataMySQL.ReCalculateSummarySaleByDateAtImportSide(manageDBUtil, transConn, transTrans, dsUpdate, sourceID, isWriteSQLStatementLog, fileName)
            End If

            ' The Commit is reached only when no table, follow-up step or recalculation has
            ' thrown.
            transTrans.Commit()
        Catch ex As Exception
            ' Error text example: "At DataTable = Products(import.xml) : ". Next comes a line with
            ' the sale delete step, when one was recorded, and then the exception text. When the
            ' additional-data import failed, that import's own text replaces both.
            resultText = "At DataTable = " & tableName & "(" & fileName & ") : "
            If haveOotoyaData = False Then
                If deleteSaleDataErrorStep <> "" Then
                    resultText = resultText & vbLf & deleteSaleDataErrorStep & " : "
                End If
                resultText = resultText & vbLf & ex.ToString
            Else
                resultText = resultText & vbLf & resultTextAdditionalManageData
            End If
            WriteImportErrorToLogFile("Update Data into database fail At Function UpdateDataSetInToDatabase.", resultText, threadNo)
            ' The Rollback is wrapped so that a rollback failure is logged and the remaining
            ' cleanup and error logging still run.
            Try
                transTrans.Rollback()
            Catch oEx As Exception
                WriteImportErrorToLogFile("RollBack Failed At Function UpdateDataSetInToDatabase.", oEx.ToString, threadNo)
            End Try

            Dim x As Integer
            ' On the failure path, document imports also drop the not-updated temporary table.
            For x = 0 To restartTypeList.Length - 1
                Select Case restartTypeList(x)
                    Case ManageDataType.Document
                        ImportDataMySQL.DropNotUpdatedocTempTable(manageDBUtil, transConn, transTrans, sourceID)
                End Select
            Next

            ' Error logs are written after the rollback and without transTrans, so they are kept.
            ' Sync-between-databases mode reads SyncID from the set's TransferSyncDataLog table.
            Select Case POSManageDataType
                Case ManageDataTypeMode.AutoExportToHQ
                    ManageTransferLogMySQL.InsertNewTransferErrorLogForAutoExportToHQ(manageDBUtil, transConn, sourceID, targetID, serverTimeString, "Import:" & resultText)
                Case ManageDataTypeMode.TransferSyncDataBetweenDBMode
                    ManageTransferLogMySQL.UpdateTransferSyncLogImportTime(manageDBUtil, transConn, CStr(dsUpdate.Tables("TransferSyncDataLog").Rows(0).Item("SyncID")), serverTimeString, serverTimeString, LOG_RESULTCODE_IMPORTERROR, resultText)
            End Select

            ' The data set is disposed only on the failure path; the caller must not use it after
            ' a False result.
            dsUpdate.Dispose()
            Return False

        End Try

        ' Old transfer logs are pruned only after a successful commit and outside the transaction.
        ' The two methods are named for 12-month and 6-month cutoffs in NormalMode and
        ' AutoExportToHQ.
        Select Case POSManageDataType
            Case ManageDataTypeMode.NormalMode
                ManageTransferLogMySQL.DeleteTransferLogForMoreThan12Month(manageDBUtil, transConn)
            Case ManageDataTypeMode.AutoExportToHQ
                ManageTransferLogMySQL.DeleteTransferLogForAutoExportToHQMoreThan6Month(manageDBUtil, transConn)
        End Select

        ' Asks the database whether any collected data type needs a program restart. When no
        ' header table was present, the empty list is passed unchanged.
        isRestartProgram = ImportDataMySQL.IsDataTypeRestartProgram(manageDBUtil, transConn, restartTypeList)
        ' Cleared on success so the caller's variable holds no text from an earlier failed call.
        resultText = ""

        Return True

    End Function

#End Region

End Module
