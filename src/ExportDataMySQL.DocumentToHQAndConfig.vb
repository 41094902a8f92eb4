Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl

Partial Public Class ExportDataMySQL

#Region "Document Data"

    ''' <summary>
    ''' This collects documents that belong to or are headed to fromShopID, together with their
    ''' detail lines, for sending to HQ. It uses either the AlreadyExport flags or an UpdateDate
    ''' window, and it stamps NULL UpdateDates on the shop's documents after collecting.
    ''' </summary>
    Public Shared Function ExportDocumentDataToHQ(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                ByVal dsDoc As DataSet, ByVal fromShopID As Integer, _
                                ByVal toShopID As Integer, _
                                ByVal exportFromDate As String, ByVal exportToDate As String, _
                                ByVal manageDataType As ManageDataTypeMode, _
                                ByVal exportDataFromAlreadyExportBit As Boolean) As DataSet

        Dim exportFromAlreadyExportBit As Boolean
        Dim dtDoc, dtDocDetail, dtExcept As DataTable
        Dim dtPayment As DataTable = New DataTable
        Dim index As Integer
        Dim exportUpdateDate As DateTime
        Dim excludedDocumentTypeIDs, sql As String
        ' The staging table suffix is fromShopID_toShopID; for example, 12 and 1 give
        ' ExportDocumentTemp12_1.
        Dim tableExt As String = fromShopID & "_" & toShopID

        ' The except-export rows for documents are loaded into dtExcept.
        dtExcept = GetExceptExportDataTable(dbUtil, objCnn, ManageDataMode.ManageDataType.Document)

        Dim exportConstraint As String
        ' AutoExportToHQ always uses flag mode. Other modes follow the caller's
        ' exportDataFromAlreadyExportBit.
        Select Case manageDataType
            Case ManageDataTypeMode.AutoExportToHQ
                exportFromAlreadyExportBit = True
            Case Else
                exportFromAlreadyExportBit = exportDataFromAlreadyExportBit
        End Select

        ' In flag mode the exclusion list holds only -1 and the payment table is not read. The
        ' flag-based insert does not filter by type; the list is still used by the UpdateDate
        ' stamping near the end.
        If exportFromAlreadyExportBit Then
            exportConstraint = " AlreadyExportToHQ = 0 "
            excludedDocumentTypeIDs = "-1"
        Else
            ' This is the same exclusion list as the branch exports: sale and void IDs from each
            ' payment row, closed with " 20,21 ".
            sql = "Select * From PaymentTypeMaterialDocument "
            dtPayment = dbUtil.List(sql, objCnn)
            excludedDocumentTypeIDs = ""
            For index = 0 To dtPayment.Rows.Count - 1
                excludedDocumentTypeIDs &= dtPayment.Rows(index).Item("SaleDocumentTypeID") & ", " & dtPayment.Rows(index).Item("VoidDocumentTypeID") & ", "
            Next
            excludedDocumentTypeIDs = excludedDocumentTypeIDs & " 20,21 "

            ' The window has no "d." prefix because the inserts below read Document without an
            ' alias. With no dates given, it starts at the last transfer date for this shop pair
            ' and includes NULL UpdateDates.
            If exportFromDate = "" And exportToDate = "" Then
                exportUpdateDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, ManageDataMode.ManageDataType.Document, manageDataType)
                exportConstraint = " ((UpdateDate >= " & FormatDateForMySQL(exportUpdateDate) & ") Or (UpdateDate Is NULL)) "
            Else
                ' The from and to bounds are pasted verbatim and joined with AND when both are
                ' present. The NULL alternative is added around the range.
                exportConstraint = ""
                If exportFromDate <> "" Then
                    exportConstraint = " (UpdateDate >= " & exportFromDate & ") "
                End If
                If exportToDate <> "" Then
                    If exportConstraint <> "" Then
                        exportConstraint = "(" & exportConstraint & " AND (UpdateDate <= " & exportToDate & ")) "
                    Else
                        exportConstraint = " (UpdateDate <= " & exportToDate & ") "
                    End If
                End If
                If exportConstraint <> "" Then
                    exportConstraint = " (" & exportConstraint & " Or (UpdateDate Is NULL)) "
                Else
                    exportConstraint = " (UpdateDate Is NULL)) "
                End If
            End If
        End If

        ' Dropping before creating guarantees an empty staging table for this pair.
        sql = "Drop Table If Exists ExportDocumentTemp" & tableExt & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists ExportDocumentTemp" & tableExt & " (DocumentID int Not Null, ShopID int Not Null, DocumentDate date NULL, UpdateDate datetime NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' In date mode, the method takes in-window documents owned by fromShopID (ProductLevelID)
        ' or headed to it (ToInvID), skipping excluded types and DocumentStatus 0 and 1. Here the
        ' source shop, not toShopID, is the filter. There is no batch check and no NewSend bypass.
        If Not exportFromAlreadyExportBit Then
            sql = "Insert INTO ExportDocumentTemp" & tableExt & "(DocumentID, ShopID, DocumentDate, UpdateDate) " & _
             "Select DocumentID, ShopID, DocumentDate, UpdateDate " & _
             "From Document " & _
             "Where " & exportConstraint & _
             " AND  DocumentStatus NOT IN (0,1) AND ProductLevelID = " & fromShopID & " AND  DocumentTypeID NOT IN (" & excludedDocumentTypeIDs & ") " & _
             " UNION " & _
             " Select DocumentID, ShopID, DocumentDate, UpdateDate " & _
             "From Document " & _
             "Where " & exportConstraint & _
             " AND DocumentTypeID NOT IN (" & excludedDocumentTypeIDs & ") " & _
             "AND  DocumentStatus NOT IN (0,1) AND ToInvID = " & fromShopID
        Else
            ' In flag mode, the method takes fromShopID's own documents not yet exported to HQ
            ' plus documents headed to it not yet exported to a branch, with no type exclusion.
            sql = "Insert INTO ExportDocumentTemp" & tableExt & "(DocumentID, ShopID, DocumentDate, UpdateDate) " & _
                    " Select DocumentID, ShopID, DocumentDate, UpdateDate " & _
                    "From Document " & _
                    "Where DocumentStatus NOT IN (0,1) AND ProductLevelID = " & fromShopID & _
                    " AND  AlreadyExportToHQ = 0 " & _
                    " UNION " & _
                    " Select DocumentID, ShopID, DocumentDate, UpdateDate " & _
                    "From Document " & _
                    "Where DocumentStatus NOT IN (0,1) AND ToInvID = " & fromShopID & _
                    " AND  AlreadyExportToBranch = 0 "
            ' Only AutoExportToHQ limits the UNION to 10 rows, newest UpdateDate first. Flag mode
            ' requested by the caller stages every matching document.
            If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
                sql &= " Order By UpdateDate DESC, DocumentDate, ShopID, DocumentID Limit 0,10 "
            End If
        End If

        dbUtil.sqlExecute(sql, objCnn)

        '--- Find large document ---
        If exportFromAlreadyExportBit Then
            ' In flag mode, staged documents with more than 15000 DocDetail rows are looked for.
            ' dtPayment is reused to hold the result.
            sql = "Select dd.DocumentID, dd.ShopID, Count(*) as NumberRow " & _
                    "From DocDetail dd, ExportDocumentTemp" & tableExt & " d " & _
                    "Where dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID " & _
                    "Group by dd.DocumentID, dd.ShopID Having Count(*) > 15000 "
            dtPayment = dbUtil.List(sql, objCnn)
            If dtPayment.Rows.Count > 0 Then
                ' When at least one is found, every other key is deleted, so this call exports
                ' only the first large document the query returned. For example, with A, B and C
                ' staged and B holding 20000 lines, only B is exported and A and C are left out of
                ' this call.
                sql = "Delete From ExportDocumentTemp" & tableExt & " Where Not (DocumentID = " & _
                        dtPayment.Rows(0).Item("DocumentID") & " AND ShopID = " & dtPayment.Rows(0).Item("ShopID") & ") "
                dbUtil.sqlExecute(sql, objCnn)
            End If
        End If

        ' Headers are read for whatever keys remain staged.
        sql = "Select d.* From Document d, ExportDocumentTemp" & tableExt & " ed " & _
                "Where d.DocumentID = ed.DocumentID AND d.ShopID = ed.ShopID " & _
                "Order by d.ShopID, d.DocumentID "
        dtDoc = dbUtil.List(sql, objCnn)
        dtDoc.TableName = "Document"

        ' Flags are set to 1 in the returned rows only, compared against fromShopID. A document
        ' both owned by and headed to fromShopID gets both flags.
        If exportFromAlreadyExportBit Then
            For index = 0 To dtDoc.Rows.Count - 1
                If dtDoc.Rows(index).Item("ProductLevelID") = fromShopID Then
                    dtDoc.Rows(index).Item("AlreadyExportToHQ") = 1
                End If
                If dtDoc.Rows(index).Item("ToInvID") = fromShopID Then
                    dtDoc.Rows(index).Item("AlreadyExportToBranch") = 1
                End If
            Next
        End If

        ' The Document table goes into dsDoc only after its flags have been changed.
        dsDoc.Tables.Add(dtDoc)

        sql = "Select dd.* " & _
                "From ExportDocumentTemp" & tableExt & " d, DocDetail dd " & _
                "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID " & _
                "Order by dd.ShopID, dd.DocumentID, dd.DocDetailID "
        ' Detail lines are read for the staged keys, ordered by DocDetailID within each document.
        dtDocDetail = dbUtil.List(sql, objCnn)
        dtDocDetail.TableName = "DocDetail"
        dsDoc.Tables.Add(dtDocDetail)

        sql = "Select sh.* " & _
          "From ExportDocumentTemp" & tableExt & " d, StockHistory sh " & _
          "Where d.DocumentID = sh.DocumentID AND d.ShopID = sh.ShopID " & _
          "Order by sh.ShopID, sh.DocumentID, sh.HistoryID "

        sql = "Select sd.* " & _
          "From ExportDocumentTemp" & tableExt & " d, StockDetailHistory sd " & _
          "Where d.DocumentID = sd.DocumentID AND d.ShopID = sd.ShopID " & _
          "Order by sd.ShopID, sd.DocumentID, sd.HistoryID, sd.MaterialID "

        ' The method writes to Document itself here. fromShopID's documents with a NULL
        ' UpdateDate, a type not in the exclusion list and DocumentStatus other than 0 get the
        ' current time. Later date-window runs then match them by date instead of by the NULL
        ' branch. In flag mode the exclusion list is just -1.
        sql = "Update Document Set UpdateDate = " & FormatDateTimeForMySQL(Now()) & _
                "  Where UpdateDate Is NULL AND DocumentTypeID NOT IN (" & excludedDocumentTypeIDs & ") " & _
                "AND  DocumentStatus <> 0 AND ProductLevelID = " & fromShopID
        dbUtil.sqlExecute(sql, objCnn)

        ' The staging table is removed before returning.
        sql = "Drop Table If Exists ExportDocumentTemp" & tableExt & ";"
        dbUtil.sqlExecute(sql, objCnn)

        Return dsDoc

    End Function

    ''' <summary>
    ''' This copies four periodic stock tables and their count setting for one shop. For a branch,
    ''' any table where the shop has no rows is filled from the shop returned by GetMasterShopID.
    ''' </summary>
    Public Shared Function ExportStockMaterialData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                    ByVal dsStock As DataSet, ByVal stockShopID As Integer, _
                                    ByVal exportToBranch As Boolean) As DataSet

        Dim dtStock As DataTable
        Dim index, stockTableIndex, stockMasterProductLevelID As Integer

        ' The master shop is looked up only for branch exports. Otherwise 0 is kept and never
        ' queried, because the fallback also requires exportToBranch.
        If exportToBranch Then
            stockMasterProductLevelID = GetMasterShopID(dbUtil, objCnn, stockShopID)
        Else
            stockMasterProductLevelID = 0
        End If

        ' Each pass of the loop handles one table, index 0 to 3 in the order monthly, weekly,
        ' daily, stock count. The loop ends after index 3.
        stockTableIndex = 0
        Dim sql As String
        Do
            Dim stockTableName As String
            Select Case stockTableIndex
                Case 0
                    stockTableName = "MonthlyStockMaterial"
                Case 1
                    stockTableName = "WeeklyStockMaterial"
                Case 2
                    stockTableName = "DailyStockMaterial"
                Case 3
                    stockTableName = "StockCountMaterial"
                Case Else
                    stockTableName = ""
                    Exit Do
            End Select
            ' Rows are selected by ProductLevelID, ordered by ShopID and ProductLevelID.
            sql = "Select * From " & stockTableName & " Where ProductLevelID = " & stockShopID & " Order by ShopID, ProductLevelID "
            dtStock = dbUtil.List(sql, objCnn)
            ' The fallback is decided per table. For example, shop 12 with master 1: if
            ' WeeklyStockMaterial has no rows for 12, shop 1's rows are taken and both
            ' ProductLevelID and ShopID are rewritten to 12 in the returned table.
            If dtStock.Rows.Count = 0 And exportToBranch Then
                sql = "Select * From " & stockTableName & " Where ProductLevelID = " & stockMasterProductLevelID & " Order by ShopID, ProductLevelID "
                dtStock = dbUtil.List(sql, objCnn)
                For index = 0 To dtStock.Rows.Count - 1
                    dtStock.Rows(index).Item("ProductLevelID") = stockShopID
                    dtStock.Rows(index).Item("ShopID") = stockShopID
                Next
            End If
            ' The DataTable is named after its source table, so the receiver can match each one to
            ' its table by name.
            dtStock.TableName = stockTableName
            dsStock.Tables.Add(dtStock)
            stockTableIndex += 1
        Loop While stockTableIndex <= 3
        ' The count setting table is exported whole, for any shop.
        sql = "Select * From StockCountMaterialSetting "
        dtStock = dbUtil.List(sql, objCnn)
        dtStock.TableName = "StockCountMaterialSetting"
        dsStock.Tables.Add(dtStock)

        Return dsStock
    End Function

    ''' <summary>
    ''' This exports document templates changed within the date window, their detail rows, the
    ''' template settings, and, when the table exists, the shop links for toStockShopID.
    ''' </summary>
    Public Shared Function ExportDocumentTemplateData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                    ByVal dsTemplate As DataSet, ByVal dtAllTable As DataTable, ByVal fromShopID As Integer, ByVal toStockShopID As Integer, _
                                    ByVal exportFromDate As String, ByVal exportToDate As String, ByVal manageDataType As ManageDataTypeMode, ByVal dataType As Integer) As DataSet

        Dim dtTemplate As DataTable
        Dim exportUpdateDate As DateTime
        Dim sql, exportConstraint As String

        ' The window logic matches the document exports. With no dates given, 29 is passed as the
        ' data kind when reading the last transfer date.
        If exportFromDate = "" And exportToDate = "" Then
            exportUpdateDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toStockShopID, 29, manageDataType)
            exportConstraint = " ((d.UpdateDate >= " & FormatDateForMySQL(exportUpdateDate) & ") Or (d.UpdateDate Is NULL)) "
        Else
            exportConstraint = ""
            If exportFromDate <> "" Then
                exportConstraint = " (d.UpdateDate >= " & exportFromDate & ") "
            End If
            If exportToDate <> "" Then
                If exportConstraint <> "" Then
                    exportConstraint = "(" & exportConstraint & " AND (d.UpdateDate <= " & exportToDate & ")) "
                Else
                    exportConstraint = " (d.UpdateDate <= " & exportToDate & ") "
                End If
            End If
            If exportConstraint <> "" Then
                exportConstraint = " (" & exportConstraint & " Or (d.UpdateDate Is NULL)) "
            Else
                exportConstraint = " (d.UpdateDate Is NULL) "
            End If
        End If

        ' Templates are filtered by the window on their own UpdateDate, NULL included.
        sql = "Select * From DocumentTemplate d Where " & exportConstraint & " Order By TemplateShopID, TemplateID "
        dtTemplate = dbUtil.List(sql, objCnn)
        dtTemplate.TableName = "DocumentTemplate"
        dsTemplate.Tables.Add(dtTemplate)

        ' Details are joined to their template by TemplateID and TemplateShopID and filtered by
        ' the template's window. Only templates selected above bring their details.
        sql = "Select dd.* From DocumentTemplate d, DocumentTemplateDetail dd " & _
                "Where d.TemplateID = dd.TemplateID AND d.TemplateShopID = dd.TemplateShopID AND " & exportConstraint & _
                "Order By dd.TemplateShopID, dd.TemplateID "

        dtTemplate = dbUtil.List(sql, objCnn)
        dtTemplate.TableName = "DocumentTemplateDetail"
        dsTemplate.Tables.Add(dtTemplate)

        ' Template settings are exported in full.
        sql = "Select * From DocumentTemplateSetting "
        dtTemplate = dbUtil.List(sql, objCnn)
        dtTemplate.TableName = "DocumentTemplateSetting"
        dsTemplate.Tables.Add(dtTemplate)

        ' The shop link table is read only when dtAllTable lists it, and only for rows whose
        ' InventoryID is toStockShopID.
        If IsTableExist(dtAllTable, "DocumentTemplateShopLink") Then
            sql = "Select * From DocumentTemplateShopLink Where InventoryID = " & toStockShopID & " Order By TemplateShopID, TemplateID "
            dtTemplate = dbUtil.List(sql, objCnn)
            dtTemplate.TableName = "DocumentTemplateShopLink"
            dsTemplate.Tables.Add(dtTemplate)
        End If

        Return dsTemplate

    End Function

    ''' <summary>
    ''' The whole DiscountButton table is added to dsButton.
    ''' </summary>
    Public Shared Function ExportDiscountButtonData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                    ByVal dsButton As DataSet) As DataSet

        Dim dtButton As DataTable
        Dim sql As String

        sql = "Select * From DiscountButton "
        dtButton = dbUtil.List(sql, objCnn)
        dtButton.TableName = "DiscountButton"
        dsButton.Tables.Add(dtButton)

        Return dsButton

    End Function

    ''' <summary>
    ''' This adds configuration tables to dsConfig. Each IsTableExist check against dtAllTable gates
    ''' one or more optional tables, and a few tables are filtered to toShopID.
    ''' </summary>
    Public Shared Function ExportConfigData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                   ByVal dtAllTable As DataTable, ByVal dsConfig As DataSet, ByVal toShopID As Integer) As DataSet

        Dim dtConfig As DataTable = New DataTable
        Dim index As Integer
        Dim sql As String

        ' These core tables are always exported unfiltered.
        sql = "Select * From Property "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "Property"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From BankName "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "BankName"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From CreditCardType "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "CreditCardType"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From Printers Order by PrinterID "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "Printers"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From MaterialGroupType Order by MaterialGroupTypeID "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "MaterialGroupType"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From MagneticCardReaderSetting "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "MagneticCardReaderSetting"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From MaterialBarCodeReadingSetting "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "MaterialBarCodeReadingSetting"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From ReasonText "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "ReasonText"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From ReasonTextGroup "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "ReasonTextGroup"
        dsConfig.Tables.Add(dtConfig)

        ' The presence of EDC_TypeName alone decides whether both EDC tables are read.
        If IsTableExist(dtAllTable, "EDC_TypeName") Then
            sql = "Select * From EDC_TypeName "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "EDC_TypeName"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From EDC_MappingBankDetail "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "EDC_MappingBankDetail"
            dsConfig.Tables.Add(dtConfig)
        End If

        sql = "Select * From DepositBank "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "DepositBank"
        dsConfig.Tables.Add(dtConfig)

        ' Deposit banks are limited to the target shop's links.
        sql = "Select * From DepositShopBank Where ShopID IN (" & toShopID & ") "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "DepositShopBank"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From SaleMode "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "SaleMode"
        dsConfig.Tables.Add(dtConfig)

        ' The presence of MappingSessionDataGroupCode gates both mapping tables.
        If IsTableExist(dtAllTable, "MappingSessionDataGroupCode") Then
            sql = "Select * From MappingSessionDataGroupCode "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "MappingSessionDataGroupCode"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From MappingSessionDataGroupCodeType "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "MappingSessionDataGroupCodeType"
            dsConfig.Tables.Add(dtConfig)
        End If

        ' Only the ID ranges belonging to the target shop are exported.
        sql = "Select * From IDRange Where ProductLevelID = " & toShopID
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "IDRange"
        dsConfig.Tables.Add(dtConfig)

        ' PropertyTextDesp's presence gates all three property description tables.
        If IsTableExist(dtAllTable, "PropertyTextDesp") Then
            sql = "Select * From PropertyFunctionGroup "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "PropertyFunctionGroup"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From PropertyTextDesp "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "PropertyTextDesp"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From PropertyOption "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "PropertyOption"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "FrontConfigSetting") Then
            sql = "Select * From FrontConfigSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "FrontConfigSetting"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "CAC_ConfigSetting") Then
            sql = "Select * From CAC_ConfigSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "CAC_ConfigSetting"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "DepositProductSetting") Then
            sql = "Select * From DepositProductSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "DepositProductSetting"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "Cancan_ConfigSetting") Then
            sql = "Select * From Cancan_ConfigSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "Cancan_ConfigSetting"
            dsConfig.Tables.Add(dtConfig)


            sql = "Select * From Cancan_PaymentConfigSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "Cancan_PaymentConfigSetting"
            dsConfig.Tables.Add(dtConfig)

        End If

        If IsTableExist(dtAllTable, "RBSC_PaymentSetting") Then
            sql = "Select * From RBSC_PaymentSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "RBSC_PaymentSetting"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "QRSurvey_ConfigSetting") Then
            sql = "Select * From QRSurvey_ConfigSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "QRSurvey_ConfigSetting"
            dsConfig.Tables.Add(dtConfig)

            ' Shop links and shop codes are filtered to toShopID, while the survey settings
            ' themselves are exported whole.
            sql = "Select * From QRSurvey_ShopLink Where ProductLevelID = " & toShopID
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "QRSurvey_ShopLink"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "QRSurveyFullLoop_ConfigSetting") Then
            sql = "Select * From QRSurveyFullLoop_ConfigSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "QRSurveyFullLoop_ConfigSetting"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From QRSurveyFullLoop_ShopCode Where ProductLevelID = " & toShopID
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "QRSurveyFullLoop_ShopCode"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "QueueTransactionConfigSetting") Then
            ' Both queue tables are filtered to the target shop.
            sql = "Select * From QueueTransactionConfigSetting Where ProductLevelID = " & toShopID
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "QueueTransactionConfigSetting"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From QueueTransactionConfigSaleMode Where ProductLevelID = " & toShopID
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "QueueTransactionConfigSaleMode"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "DeliveryTransactionConfigSetting") Then
            sql = "Select * From DeliveryTransactionConfigSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "DeliveryTransactionConfigSetting"
            dsConfig.Tables.Add(dtConfig)


            ' Print-product rows come from the master shop of toShopID.
            Dim masterShopID As Integer = GetMasterShopID(dbUtil, objCnn, toShopID)
            sql = "Select * From DeliveryTransactionConfigSetting_PrintProduct Where ProductLevelID = " & masterShopID
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "DeliveryTransactionConfigSetting_PrintProduct"
            ' Each copied row is relabelled with toShopID. For example, master 1's rows for target
            ' 12 arrive with ProductLevelID 12.
            For index = 0 To dtConfig.Rows.Count - 1
                dtConfig.Rows(index).Item("ProductLevelID") = toShopID
            Next
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "LinkOtherSystemFeature") Then
            sql = "Select * From LinkOtherSystemFeature "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "LinkOtherSystemFeature"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "PrepaidCardConfig") Then
            sql = "Select * From PrepaidCardConfig "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "PrepaidCardConfig"
            dsConfig.Tables.Add(dtConfig)
        End If

        'iNetLoga setting
        If IsTableExist(dtAllTable, "iNetLoga_ConfigSetting") Then
            ' The iNetLoga_ConfigSetting check gates all three iNetLoga tables.
            sql = "Select * From iNetLoga_ConfigSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "iNetLoga_ConfigSetting"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From iNetLoga_APIType "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "iNetLoga_APIType"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From iNetLoga_MemberGroupLink "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "iNetLoga_MemberGroupLink"
            dsConfig.Tables.Add(dtConfig)
        End If

        If IsTableExist(dtAllTable, "MemberFrontFeature") Then
            ' The MemberFrontFeature check gates the member activation and renewal tables too.
            sql = "Select * From MemberFrontFeature "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "MemberFrontFeature"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From MemberActivateRenewSetting "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "MemberActivateRenewSetting"
            dsConfig.Tables.Add(dtConfig)

            sql = "Select * From MemberActivateSetting_MemberGroup "
            dtConfig = dbUtil.List(sql, objCnn)
            dtConfig.TableName = "MemberActivateSetting_MemberGroup"
            dsConfig.Tables.Add(dtConfig)

        End If

        Return dsConfig

    End Function

    ''' <summary>
    ''' Six permission tables are exported in full; toShopID is not used as a filter.
    ''' </summary>
    Public Shared Function ExportPermissionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                   ByVal dsConfig As DataSet, ByVal toShopID As Integer) As DataSet

        Dim dtConfig As DataTable = New DataTable
        Dim sql As String

        sql = "Select * From PermissionGroup "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "PermissionGroup"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From PermissionGroupName "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "PermissionGroupName"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From PermissionItem "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "PermissionItem"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From PermissionItemName "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "PermissionItemName"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From PermissionCategory "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "PermissionCategory"
        dsConfig.Tables.Add(dtConfig)

        sql = "Select * From PermissionCategoryName "
        dtConfig = dbUtil.List(sql, objCnn)
        dtConfig.TableName = "PermissionCategoryName"
        dsConfig.Tables.Add(dtConfig)

        Return dsConfig

    End Function

    ''' <summary>
    ''' This exports pick-transaction settings. Product exclusions are limited to the target shop,
    ''' while payment settings are exported whole.
    ''' </summary>
    Public Shared Function ExportPickTransacitonSettingData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                               ByVal dsData As DataSet, ByVal toShopID As Integer) As DataSet

        Dim dtData As DataTable = New DataTable
        Dim sql As String

        sql = "Select * From PickTransactionExcludeProductSetting Where ProductLevelID = " & toShopID
        dtData = dbUtil.List(sql, objCnn)
        dtData.TableName = "PickTransactionExcludeProductSetting"
        dsData.Tables.Add(dtData)

        sql = "Select * From PickTransactionPaymentSetting "
        dtData = dbUtil.List(sql, objCnn)
        dtData.TableName = "PickTransactionPaymentSetting"
        dsData.Tables.Add(dtData)

        Return dsData

    End Function

    ''' <summary>
    ''' This exports document type and form definitions, all unfiltered. Department and the stock
    ''' ending column table are added only when dtAllTable lists them.
    ''' </summary>
    Public Shared Function ExportDocumentHeaderData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dtAllTable As DataTable, _
                               ByVal dsDocHeader As DataSet, ByVal toShopID As Integer) As DataSet

        Dim dtDocHeader As DataTable = New DataTable
        Dim sql As String

        sql = "Select * From DocumentType "
        dtDocHeader = dbUtil.List(sql, objCnn)
        dtDocHeader.TableName = "DocumentType"
        dsDocHeader.Tables.Add(dtDocHeader)

        sql = "Select * From AdjustDocumentTypeReference "
        dtDocHeader = dbUtil.List(sql, objCnn)
        dtDocHeader.TableName = "AdjustDocumentTypeReference"
        dsDocHeader.Tables.Add(dtDocHeader)

        sql = "Select * From DocumentTypeTransferGroupProperty "
        dtDocHeader = dbUtil.List(sql, objCnn)
        dtDocHeader.TableName = "DocumentTypeTransferGroupProperty"
        dsDocHeader.Tables.Add(dtDocHeader)

        sql = "Select * From DocumentTypeProperty "
        dtDocHeader = dbUtil.List(sql, objCnn)
        dtDocHeader.TableName = "DocumentTypeProperty"
        dsDocHeader.Tables.Add(dtDocHeader)

        sql = "Select * From DocumentFormDescription "
        dtDocHeader = dbUtil.List(sql, objCnn)
        dtDocHeader.TableName = "DocumentFormDescription"
        dsDocHeader.Tables.Add(dtDocHeader)

        sql = "Select * From DocumentTypeGroup "
        dtDocHeader = dbUtil.List(sql, objCnn)
        dtDocHeader.TableName = "DocumentTypeGroup"
        dsDocHeader.Tables.Add(dtDocHeader)

        sql = "Select * From DocumentTypeGroupValue "
        dtDocHeader = dbUtil.List(sql, objCnn)
        dtDocHeader.TableName = "DocumentTypeGroupValue"
        dsDocHeader.Tables.Add(dtDocHeader)

        ' Each optional table is checked separately, so one can be exported without the other.
        If IsTableExist(dtAllTable, "Department") Then
            sql = "Select * From Department "
            dtDocHeader = dbUtil.List(sql, objCnn)
            dtDocHeader.TableName = "Department"
            dsDocHeader.Tables.Add(dtDocHeader)
        End If

        If IsTableExist(dtAllTable, "DocumentTypeGroupStockEndingColumn") Then
            sql = "Select * From DocumentTypeGroupStockEndingColumn "
            dtDocHeader = dbUtil.List(sql, objCnn)
            dtDocHeader.TableName = "DocumentTypeGroupStockEndingColumn"
            dsDocHeader.Tables.Add(dtDocHeader)
        End If


        Return dsDocHeader

    End Function

#End Region

End Class
