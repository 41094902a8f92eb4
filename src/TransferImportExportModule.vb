' Builds the DataSet that carries data between a branch and headquarters for one transfer run,
' sending each requested data-type ID to its exporter. When no date range is given, it first looks
' up the last transfer date for the requested types and records it as the start time in the
' transfer or sync log. It then adds the log-detail tables and passes the same DataSet through the
' exporter for each entry of dataTypeID, in array order. Finally it adjusts DateTime modes across
' all tables. resultText holds the current step, so a failure can be reported with its data type
' and shop IDs before the exception is rethrown.
Imports MySql.Data.MySqlClient
Imports pRoMiSe_ManageData_Class.GlobalVariable

Imports pRoMiSeProgramProperty
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSe_AdditionalManageData.pRoMiSeAdditionalManageData

Partial Module TransferImportExportModule


    'Common
    'DataTypeID:
    '1: ProductSet
    '2: ComputerSet
    '3: Promotion
    '4: Coupon
    '5: Member
    '6: Staff
    '7: Smartcard
    '8: ProductPackage
    '9: Document
    '10: Material
    '11: Config
    '12 or 21: Transaction
    '13: Commission
    '14: RewardPoint History
    '15: DocumentHeader
    '16: UserDefineStructure
    '17: PayType
    '18: Table/Room
    '19: VendorSet
    '20: FavoriteProduct
    '21: TransactionHistory
    '22: StockCountSetting
    '23: Go To DiscountButtonSetting Form
    '24: ProductSet (Selected Product)
    '25: SpaStaffRoomSet
    '26: Member SaleHistory
    '27: ProductName Design Setting, RewardRedeemPointSetting
    '28: Transaction (Import Transaction (Upload FromBranch))
    '29: DocumentTemplate
    '-1: TransferDataTypeSetting

    'SyncTransactionData DataType
    '-99: AutoExportToHQ
    '-98: Auto ExportToHQ DownloadDocumentFromHQAlreadyInDB
    '-97: Auto ExportToHQ Actual Export Document
    '-90: Export EVoucher Sync Log To HQ when Pick Transaction
    '-89: Export Reward Point History To CRM
    '-88: Export Prepaid Card Used History To CRM


    'Computer Generate DataSet สำหรับ Export Import ข้อมูล
    'FOR EXPORT FROM BRANCH -> ONLY UPDATE
    'FOR IMPORT FROM BRANCH -> FIRST INSERT IN CASE NO DATE, IF HAVE UPDATE STATUS AFTER INSERT
    'FOR UPLOAD FROM HQ -> UPDATE, IF NO UPDATE INSERT
    'FOR EXPORT FROM HQ -> ONLY UPDATE
    'FOR DOWNLOAD BRANCH -> ONLY UPDATE 
    Friend Function GenerateDataSetForTransferData(ByVal transConn As MySqlConnection,
                                                   ByVal transferLogID As Integer,
                                                   ByVal transferSyncID As String,
                                                   ByVal fromShopID As Integer,
                                                   ByVal toShopID As Integer,
                                                   ByVal fromComputerID As Integer,
                                                   ByVal dataTypeID() As Integer,
                                                   ByVal dateFrom As String,
                                                   ByVal dateTo As String,
                                                   ByVal exportFor As ProgramFor,
                                                   ByVal manageDataType As ManageDataTypeMode,
                                                   ByVal exportDataFromAlreadyExportBit As Boolean,
                                                   ByVal exportDateTime As String,
                                                   ByRef resultText As String) As DataSet

        ' Filled only in AutoExportToHQ mode by the call below, which receives it as an argument.
        ' In every other mode it is forced to False.
        Dim saveSQLLog As Boolean
        ' AutoExportDataToHQIncludeSaleData is set only in this mode. The -99 and -98 cases
        ' further down read it to decide whether sale detail tables are added. In other modes it
        ' keeps whatever value it already had.
        If manageDataType = ManageDataTypeMode.AutoExportToHQ Then
            AutoExportDataToHQIncludeSaleData = IsExportSaleDataToWebService(manageDBUtil, transConn, False, saveSQLLog)
        Else
            saveSQLLog = False
        End If

        ' Loaded once, for the source shop, and reused inside the loop. Cases 2, 12, 17 and 28
        ' each test property 1009 against 1 from this list, so no further property queries are
        ' needed per type.
        Dim programPropertyList As List(Of ProgramProperty_Data) = ListProgramPropertyIntoList(manageDBUtil, transConn, ProgramPropertyFunction.PropertyProgramType.AllProperty, fromShopID, 0)

        ' Checked only in case 12. There it is compared with EXPORTADDITIONAL_FOR_MELVILOR to
        ' decide whether ExportAdditionalDataToDataSet runs.
        Dim checkExportAdditionalData = ExportAdditionalDataType(manageDBUtil, transConn)
        ' Handed to ExportAdditionalDataToDataSet in case 12. The Catch block appends it to the
        ' error text only when it is non-empty.
        Dim additionalDataTypeText As String = ""


        ' Holds the type currently being exported so the Catch block can name it. It stays 0 if
        ' the failure happens before the export loop starts.
        Dim dataType As Integer = 0
        Dim i = 0

        ' resultText doubles as a progress label: each step sets it just before its call. If that
        ' call throws, the Catch block extends the label of the failing step into the error
        ' message.
        resultText = "" 'Clear Temp Result from Function

        ' Created outside the Try so it exists even if the Try exits early. It is replaced again
        ' once the table list has been read.
        Dim result As New DataSet

        Try
            'Get Last Update Date from Destination (By Add Latest Download data*******************
            If dateTo = "" And dateFrom = "" Then
                ' Only filled when the caller passes both dates empty. It is used solely to stamp
                ' the log's start time; dateFrom and dateTo are not reassigned, so the exporters
                ' below still receive the empty strings.
                Dim lastestTransferDataDate As DateTime

                'FIND FIELD REFERENCE
                Dim noDayBeforeLastTransferDate = 0
                ' Becomes True as soon as one listed type is found. Without it, the log lookup and
                ' log update are skipped entirely.
                Dim haveTransactionDataType As Boolean = False
                ' Accumulates a comma-separated list of the qualifying type IDs. After trimming,
                ' it is passed both to the date lookup and to the transfer-log update.
                Dim dataTypeText As String = ""
                ' Only these types trigger the last-update lookup. Types such as 2, 11, 13 or
                ' 17 never set haveTransactionDataType. For example, {1, 5, 11} gives
                ' dataTypeText "1, 5, " and noDayBeforeLastTransferDate 3, whatever the position of 5.
                For i = 0 To dataTypeID.Length - 1
                    If dataTypeID(i) = 1 Or
                        dataTypeID(i) = 3 Or
                        dataTypeID(i) = 4 Or
                        dataTypeID(i) = 5 Or
                        dataTypeID(i) = 6 Or
                        dataTypeID(i) = 7 Or
                        dataTypeID(i) = 8 Or
                        dataTypeID(i) = 9 Or
                        dataTypeID(i) = 10 Or
                        dataTypeID(i) = 12 Or
                        dataTypeID(i) = 14 Or
                        dataTypeID(i) = 19 Or
                        dataTypeID(i) = 21 Or
                        dataTypeID(i) = 27 Or
                        dataTypeID(i) = 28 Or
                        dataTypeID(i) = 29 Then

                        ' Each qualifying ID is appended with a trailing ", ". The trailing
                        ' separator is stripped after the loop.
                        dataTypeText &= dataTypeID(i) & ", "
                        haveTransactionDataType = True

                        If dataTypeID(i) = 5 Then
                            ' This offset applies to the whole combined lookup, not only to the
                            ' member type. It is forwarded as the last argument of
                            ' GetLastestTransferDataDate.
                            noDayBeforeLastTransferDate = ConfigLastTransferDataDateType.RangeFrom
                        End If
                    End If
                Next

                'GET FROM LOG 
                If haveTransactionDataType = True Then
                    ' Sets the progress label so a failure in the lookup or log update is reported
                    ' under this step.
                    resultText = "Find LastUpdate Date "
                    If dataTypeText = "" Then
                        dataTypeText = "-1"
                    Else
                        ' Removes the final ", ". For example, "1, 5, " has length 6, so Mid(…, 1,
                        ' 4) gives "1, 5".
                        dataTypeText = Mid(dataTypeText, 1, Len(dataTypeText) - 2)
                    End If
                    ' Looks up the most recent transfer date between the two shops for the trimmed
                    ' type list and mode. The result is formatted with FormatDateTimeForMySQL
                    ' before being written to a log.
                    lastestTransferDataDate = GetLastestTransferDataDate(manageDBUtil, transConn, fromShopID, toShopID, dataTypeText, manageDataType, noDayBeforeLastTransferDate)

                    ' The two sync modes keep their log under the string transferSyncID. All other
                    ' modes use the integer transferLogID. The same split decides which log-detail
                    ' tables are exported below.
                    If manageDataType = ManageDataTypeMode.TransferSyncDataBetweenDBMode Or
                            manageDataType = ManageDataTypeMode.SyncPickTransactionData Then
                        UpdateStartTimeFromLastUpdateDateInTransferSyncDataLog(manageDBUtil, transConn, transferSyncID, FormatDateTimeForMySQL(lastestTransferDataDate), exportDataFromAlreadyExportBit)
                    Else
                        ' The transfer log is updated for the export-data group, with the type
                        ' list and the source shop, so the start time is tied to exactly the types
                        ' being exported.
                        UpdateStartTimeFromLastUpdateDateInTransferLog(manageDBUtil, transConn, transferLogID, LOG_GROUPTYPE_EXPORTDATA, dataTypeText, fromShopID, FormatDateTimeForMySQL(lastestTransferDataDate))
                    End If
                End If

            End If

            'List All Table Name of Data  (For Check TableName)
            resultText = "List All Table Name"
            ' Read once and shared by every exporter that receives it. IsTableExist checks against
            ' this list gate optional exports, so a database lacking a table skips that export
            ' instead of failing.
            Dim allTableNameList As DataTable = ListAllTableName(manageDBUtil, transConn)

            'Generate DataSet For Transfer Data Type Setting and Transfer Data Type Detail
            result = New DataSet

            'GET TABLE DATA_TYPE_SETTING , DATA_TYPE_DETAIL IF MANAGE_DATA_TYPE = TRANSFER_SYNC_DATA_BETWEEN_DB_MODE THEN ELSE 
            'WILL GET TRANSFER LOG OR TRANSFER_LOG_DETAIL
            Select Case manageDataType
                ' Sync runs export their sync-log details, keyed by transferSyncID. Other modes
                ' export the transfer-log details. Either way, these log tables are the first ones
                ' placed in the DataSet.
                Case ManageDataTypeMode.TransferSyncDataBetweenDBMode,
                        ManageDataTypeMode.SyncPickTransactionData
                    result = ExportTransferSyncDataLogDetail(manageDBUtil, transConn, result, transferSyncID)
                Case Else
                    ' Only the first requested type, dataTypeID(0), is sent to the log-detail
                    ' export. An empty dataTypeID array makes this index throw, and the Catch
                    ' block reports that with DataType = 0.
                    result = ExportTransferLogDetail(manageDBUtil, transConn, result, transferLogID, dataTypeID(0), fromShopID, fromComputerID, exportFor, manageDataType)
            End Select

            ' Every exporter takes the current DataSet and returns it, so tables accumulate across
            ' types in the order the IDs appear in the array. An ID that matches no Case below
            ' adds nothing and raises no error.
            For i = 0 To dataTypeID.Length - 1
                dataType = dataTypeID(i)

                ' Several cases branch on exportFor. Branch runs export the own shop's data keyed
                ' by fromShopID. HeadQuarter runs export data prepared for the destination shop
                ' keyed by toShopID. A direction that matches neither inner Case exports nothing
                ' for that type.
                Select Case dataType
                    Case 1 'Export Product Set (To HQ/To Branch)
                        'Product Set And Product Code
                        Select Case exportFor
                            Case ProgramFor.Branch
                                resultText = "Export ProductSet To HQ"
                                ' On a branch, only the source shop and the date range are sent.
                                ' The table list is not passed here, unlike the HQ path.
                                result = ExportProductSetToHQ(manageDBUtil, transConn, result, fromShopID, dateFrom, dateTo, manageDataType)
                            Case ProgramFor.HeadQuarter
                                resultText = "Export ProductSet To Branch"
                                ' The eighth argument is empty here. Case 24 calls the same
                                ' exporter with dateFrom in that position.
                                result = ExportProductSetToBranch(manageDBUtil, transConn, result, toShopID, dateFrom, dateTo, "", allTableNameList, manageDataType)

                                'AFTER EXPORT PROUDCTSET TO BRANCH
                                'ALSO EXPORT PROGRAM PROPERTY FOR BRANCH TOO
                                resultText = "Export Program Property For Shop"
                                ' Shop-level program properties for the destination shop go out
                                ' together with the product set. A branch receiving products
                                ' therefore also receives its shop properties.
                                result = ExportProgramPropertySet(manageDBUtil, transConn, result, ProgramPropertyFunction.PropertyProgramType.ShopProperty, toShopID)

                                ' The pick-transaction settings export runs only when the
                                ' PickTransactionExcludeProductSetting table exists.
                                If IsTableExist(allTableNameList, "PickTransactionExcludeProductSetting") = True Then
                                    resultText = "Export PickTransaction Setting Data"
                                    result = ExportPickTransacitonSettingData(manageDBUtil, transConn, result, toShopID)
                                End If
                        End Select

                    Case 24 'Export Product Set SelectProduct TO Branch
                        resultText = "Export Product Set To Brach (Selected Product)"
                        ' Same exporter as the HQ path of case 1, but with dateFrom also passed in
                        ' the eighth position. Unlike case 1, it runs regardless of exportFor and
                        ' adds no program properties or pick settings.
                        result = ExportProductSetToBranch(manageDBUtil, transConn, result, toShopID, dateFrom, dateTo, dateFrom, allTableNameList, manageDataType)

                    Case 2 'Export Computer Set
                        'Computer Set
                        Dim exportComputerNo As Boolean
                        ' The computer-set export receives a flag that is True only when property
                        ' 1009 equals 1 in the source shop's property list.
                        If GetProgramPropertyValue(programPropertyList, 1009, 0) = 1 Then
                            exportComputerNo = True
                        Else
                            exportComputerNo = False
                        End If

                        resultText = "Export Computer Set"
                        result = ExportComputerSet(manageDBUtil, transConn, result, toShopID, exportComputerNo)
                        resultText = "Export Program Property For Computer"
                        ' Computer-level program properties for the destination shop follow the
                        ' computer set in the same DataSet.
                        result = ExportProgramPropertySet(manageDBUtil, transConn, result, ProgramPropertyFunction.PropertyProgramType.ComputerProperty, toShopID)


                    Case 3 'Export Promotion

                        'Promotion
                        resultText = "Export Promotion"
                        ' Runs in both directions with both shop IDs and the table list. No
                        ' exportFor branch applies here.
                        result = ExportPromotionSet(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, allTableNameList, manageDataType)

                    Case 4 'Export Coupon (To Branch/ To HQ)
                        Select Case exportFor
                            Case ProgramFor.Branch
                                resultText = "Export Coupon To HQ"
                                ' The branch-to-HQ path passes both shops and the date range.
                                result = ExportCouponSetFromBranch(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, manageDataType)
                            Case ProgramFor.HeadQuarter
                                resultText = "Export Coupon To Branch"
                                ' The HQ-to-branch path passes no shop, date or mode arguments at
                                ' all.
                                result = ExportCouponSetFromHQ(manageDBUtil, transConn, result)
                        End Select

                    Case 5 'Export Member (To Branch/ To HQ)
                        Select Case exportFor
                            Case ProgramFor.Branch
                                resultText = "Export Member To HQ"
                                ' The ninth argument is False on a branch and True on HQ.
                                ' Otherwise both directions pass identical arguments, including an
                                ' empty string and False at the end.
                                result = ExportMemberSet(manageDBUtil, transConn, result, allTableNameList, fromShopID, toShopID, dateFrom, dateTo, False, manageDataType, "", False)
                            Case ProgramFor.HeadQuarter
                                resultText = "Export Member To Branch"
                                result = ExportMemberSet(manageDBUtil, transConn, result, allTableNameList, fromShopID, toShopID, dateFrom, dateTo, True, manageDataType, "", False)
                        End Select
                    ' Member sale history is produced only on HQ. A branch run that requests type
                    ' 26 adds nothing.
                    Case 26
                        Select Case exportFor
                            Case ProgramFor.HeadQuarter
                                resultText = "Export Member Sale History"
                                result = ExportMemberSaleHistorySet(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, True, manageDataType)
                        End Select

                    Case 6 'Export Staff (To Branch/ To HQ)
                        Select Case exportFor
                            Case ProgramFor.Branch
                                resultText = "Export Staff Data To HQ"
                                ' Staff uses the same False/True direction flag as members. Both
                                ' calls pass both shop IDs.
                                result = ExportStaffSet(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, False, manageDataType)
                            Case ProgramFor.HeadQuarter
                                resultText = "Export Staff Data To Branch"
                                result = ExportStaffSet(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, True, manageDataType)
                        End Select

                    Case 7 'Smartcard + Prepaid Card Info/ History
                        resultText = "Export Smartcard Data"
                        ' Type 7 chains three exporters. They are smartcard data, prepaid card
                        ' info and history, and value-design card numbers. All three share the
                        ' date range and shops, and the last two also receive the current type ID.
                        result = ExportSmartcardSet(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, manageDataType)

                        resultText = "Export Prepaid Card Info/ History Data"
                        result = ExportPrepaidCardInfoAndHistory(manageDBUtil, transConn, dateFrom, dateTo, fromShopID, toShopID, result, allTableNameList, dataType, manageDataType, "", False)

                        ' No progress label is set before this call, so a failure here is reported
                        ' under the prepaid card label.
                        result = ExportValueDesignCardNoDetail(manageDBUtil, transConn, dateFrom, dateTo, fromShopID, toShopID, result, dataType,
                                                               manageDataType, allTableNameList)


                    Case 8 'Export Product Package
                        'Product Package
                        resultText = "Export Product Package"
                        result = ExportProductPackageSet(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, manageDataType)

                    Case 31 'Export Promotion Package 
                        resultText = "Export Promotion Package "
                        ' Promotion package details are exported in both directions. The current
                        ' type ID is passed along.
                        result = ExportPromotionPackageDetail(manageDBUtil, transConn, dateFrom, dateTo, fromShopID, toShopID, result, allTableNameList, dataType, manageDataType)

                    Case 9 'Export Document (To Branch/ To HQ)
                        Select Case exportFor
                            Case ProgramFor.Branch
                                resultText = "Export Document Data To HQ"
                                ' exportDataFromAlreadyExportBit is forwarded unchanged in both
                                ' directions. This lets the caller choose whether previously
                                ' exported documents are included.
                                result = ExportDocumentDataToHQ(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, manageDataType, exportDataFromAlreadyExportBit)
                            Case ProgramFor.HeadQuarter
                                resultText = "Export Document Data To Branch"
                                ' The HQ path also receives the type ID, which lets the -98 case
                                ' below reuse this exporter with its own type.
                                result = ExportDocumentDataToBranch(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, dataType, manageDataType, exportDataFromAlreadyExportBit)
                        End Select

                    Case 19 'Export Vendor
                        'Vendor
                        resultText = "Export Vendor Data"
                        result = ExportVendorSet(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, manageDataType)

                    Case 10 'Export Material
                        Select Case exportFor
                            Case ProgramFor.Branch
                                resultText = "Export Material To HQ"
                                ' The branch side sends only its own material set, with no date
                                ' range.
                                result = ExportMaterialSetToHQ(manageDBUtil, transConn, result, fromShopID)
                            Case ProgramFor.HeadQuarter
                                resultText = "Export Material To Branch"
                                ' The HQ side starts with the material set and then adds optional
                                ' setting tables. Cost data and yield settings follow
                                ' unconditionally.
                                result = ExportMaterialSetToBranch(manageDBUtil, transConn, allTableNameList, result, toShopID)

                                ' The material document-type settings export runs only when its
                                ' table exists in the database.
                                If IsTableExist(allTableNameList, "MaterialDocumentTypeSelectSetting") = True Then
                                    resultText = "Export Material DocumentType Setting To Branch"
                                    result = ExportMaterialDocumentTypeSettingToBranch(manageDBUtil, transConn, result)
                                End If
                                ' The minimum-stock export runs only when
                                ' MaterialMinimumStockTable exists.
                                If IsTableExist(allTableNameList, "MaterialMinimumStockTable") = True Then
                                    resultText = "Export Material Minimum Stock To Branch"
                                    result = ExportMaterialMinimumStock(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, allTableNameList, manageDataType)
                                End If

                                'Export Material Cost Data
                                resultText = "Export Material Cost Data"
                                result = ExportMaterialCostData(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, allTableNameList, manageDataType)
                                'Export Material Yield Setting Data
                                resultText = "Export Material Yield Setting"
                                result = ExportMaterialYieldSettingData(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, allTableNameList, manageDataType)
                        End Select

                    Case 11 'Config
                        resultText = "Export Config Data"
                        ' Config, permissions, main program properties and loyalty/EDC settings
                        ' are all exported for the destination shop. No direction check applies.
                        result = ExportConfigData(manageDBUtil, transConn, allTableNameList, result, toShopID)

                        resultText = "Export Permission Data"
                        result = ExportPermissionData(manageDBUtil, transConn, result, toShopID)

                        resultText = "Export Program Property (Main Property)"
                        result = ExportProgramPropertySet(manageDBUtil, transConn, result, ProgramPropertyFunction.PropertyProgramType.MainProperty, toShopID)

                        ' No progress label is set for this call, so a failure here is reported as
                        ' "Export Program Property (Main Property)".
                        result = ExportTELROMEXLoyaltyAndEDCSettingDataSet(manageDBUtil, transConn, result, toShopID, allTableNameList)

                    Case 12 'Export Transaction And Payment Data 'And Additional Data
                        'Sale Model 12 Transaction

                        resultText = "Create Sale Transaction Temp"
                        ' Every exporter in this case that follows runs after this call, and
                        ' DropSaleTransactionTemp runs after them. The order of the calls inside
                        ' the case must therefore be kept.
                        CreateSaleTransactionTemp(manageDBUtil, transConn, dateFrom, dateTo, fromShopID, toShopID, fromComputerID, manageDataType, exportDataFromAlreadyExportBit, allTableNameList)

                        resultText = "Export Transaction And Payment Set"
                        ' Passes ManageDataMode.ManageDataType.OrderTransaction as the transaction
                        ' mode. Case 28 passes 28 and case -99 passes AutoExportToHQ in the same
                        ' position.
                        result = ExportTransactionAndPaymentSet(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, fromComputerID, allTableNameList, ManageDataMode.ManageDataType.OrderTransaction, manageDataType)

                        resultText = "Export Order Detail"
                        result = ExportOrderDetailSet(manageDBUtil, transConn, allTableNameList, result)

                        resultText = "Export Sale/ Void Document"
                        result = ExportSaleAndVoidDocumentSet(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, manageDataType)

                        resultText = "Export Question DefineDetail"
                        result = ExportQuestionDefineDetailDataSet(manageDBUtil, transConn, result)

                        ' No progress label is set, so a failure here is reported under "Export
                        ' Question DefineDetail".
                        result = ExportPTTLoyaltyAndEDCTransactionDetailDataSet(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, allTableNameList, manageDataType)

                        'Export Summary SaleBy Date and Payment
                        If exportFor = ProgramFor.Branch Then
                            resultText = "AutoExport Summary SaleBy Date and Payment"
                            result = ExportSummarySaleByDateAndPayment(manageDBUtil, transConn, result, manageDataType, exportDateTime, allTableNameList)
                        End If

                        ' The TSC sale data export runs only when property 1009 equals 1. This is
                        ' the same test that enables the TSC pay-type export in case 17.
                        If GetProgramPropertyValue(programPropertyList, 1009, 0) = 1 Then
                            resultText = "Export TSC Sale Data"
                            result = ExportTSCSaleDatalSet(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, manageDataType)
                        End If

                        '------------------------------- CAC Feature (Change Course)----------------------------------------------
                        If IsTableExist(allTableNameList, "CAC_GenerateRewardDataInfo") = True Then
                            resultText = "Export Sale CAC Feature"
                            result = ExportCAC_TransactionAndCounterSeviceDetail(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, allTableNameList, manageDataType)
                        End If
                        '------------------------------- CAC Feature (Change Course)----------------------------------------------

                        DropSaleTransactionTemp(manageDBUtil, transConn)

                        ' A False return from the additional export raises a plain Exception. The
                        ' Catch block then adds additionalDataTypeText to the message.
                        If checkExportAdditionalData = EXPORTADDITIONAL_FOR_MELVILOR Then
                            If ExportAdditionalDataToDataSet(manageDBUtil, transConn, dataType, fromShopID, toShopID, dateFrom, dateTo, result, additionalDataTypeText) = False Then
                                Throw New Exception
                            End If
                        End If

                        'IF MY SHOP IS BRANCH AND HQ_SYNC_MASTER = 1
                        'EXPORT PICK TRANSACTION DETAIL TO HQ
                        If GetAdditionalFeatureValue(manageDBUtil, transConn, toShopID, 30) = 4 Then
                            resultText = "Export Pick Transaction Detail"
                            result = ExportPickTransactionDetail(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, manageDataType)
                        End If

                        resultText = "Export EPrint Receipt Transaction Detail"
                        ' The EPrint receipt export always runs for type 12, after the sale temp
                        ' data has been dropped.
                        result = ExportEPrintReceiptSet(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, allTableNameList, manageDataType)

                    Case 13 'Export Commission
                        resultText = "Export Commission Data"
                        ' Commission data is exported for the destination shop only, with no date
                        ' filter.
                        result = ExportCommissionSet(manageDBUtil, transConn, result, toShopID)

                    Case 27 'Export Reward/ Redeem Point Setting
                        resultText = "Export Reward/ Redeem Point Setting"
                        ' Reward and redeem point settings take the date range and the destination
                        ' shop. No source shop is passed.
                        result = ExportRewardRedeemPointSetting(manageDBUtil, transConn, result, dateFrom, dateTo, toShopID, allTableNameList, manageDataType)

                    Case 14 'Export RewardPointHistory

                        resultText = "Export Reward Point History"
                        ' The last two arguments are an empty string and False. Cases 28 and -89
                        ' call the same exporter with these same values.
                        result = ExportRewardPointHistory(manageDBUtil, transConn, dateFrom, dateTo, fromShopID, toShopID, result, dataType, manageDataType, allTableNameList, "", False)

                    Case 15 'Export DocumentHeader
                        resultText = "Export DocumentHeader"
                        ' Document headers, user-define and question structures, pay types,
                        ' tables/rooms and favorites are all exported per destination shop, with
                        ' no date range.
                        result = ExportDocumentHeaderData(manageDBUtil, transConn, allTableNameList, result, toShopID)

                    Case 16 'Export UserDefineStructure
                        resultText = "Export User Define Structure"
                        result = ExportUserDefineStructureData(manageDBUtil, transConn, result, toShopID)

                        resultText = "Exort Question Define Structure"
                        result = ExportQuestionDefineStructureData(manageDBUtil, transConn, result, toShopID)

                    Case 17 'PayType
                        resultText = "Export PayType Data"
                        result = ExportPayTypeData(manageDBUtil, transConn, result, toShopID, allTableNameList)
                        ' The TSC pay-type export is added on top of the standard pay types only
                        ' when property 1009 equals 1.
                        If GetProgramPropertyValue(programPropertyList, 1009, 0) = 1 Then
                            resultText = "Export TSC PayType Data"
                            result = ExportTSCPayTypeData(manageDBUtil, transConn, result, toShopID)
                        End If

                    Case 18 'Table/Room
                        resultText = "Export Table/Room Data"
                        result = ExportTableRoomData(manageDBUtil, transConn, allTableNameList, result, toShopID)

                    Case 20 'FavoriteProduct
                        resultText = "Export Favorite Product"
                        result = ExportFavoriteProductSet(manageDBUtil, transConn, result, toShopID, allTableNameList)

                    Case 21 'TransactionHistory
                        resultText = "Export TransactionHistory"
                        ' The transaction history export takes the date range, both shops and the
                        ' table list.
                        result = ExportTransactionHistorySet(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, allTableNameList, manageDataType)

                    Case 22 'Export Stock Count Material 
                        Select Case exportFor
                            Case ProgramFor.Branch
                                resultText = "Export Stock Count Setting To HQ"
                                ' The stock count export uses the same exporter in both
                                ' directions. On a branch it receives the own shop and False; on
                                ' HQ it receives the destination shop and True.
                                result = ExportStockMaterialData(manageDBUtil, transConn, result, fromShopID, False)
                            Case ProgramFor.HeadQuarter
                                resultText = "Export Stock Count Setting To Branch"
                                result = ExportStockMaterialData(manageDBUtil, transConn, result, toShopID, True)
                        End Select

                    Case 29 'Export DocumentTemplate
                        ' Document templates are produced only on HQ. A branch run adds nothing
                        ' for type 29.
                        If exportFor = ProgramFor.HeadQuarter Then
                            resultText = "Export DocumentTemplate To Branch"
                            result = ExportDocumentTemplateData(manageDBUtil, transConn, result, allTableNameList, fromShopID, toShopID, dateFrom, dateTo, manageDataType, dataType)
                        End If

                    Case 30 'Export Exchange Rate
                        ' Exchange rates are likewise HQ-only.
                        If exportFor = ProgramFor.HeadQuarter Then
                            resultText = "Export Exchange Rate To Branch"
                            result = ExportExchangeCurrncyRateData(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, allTableNameList, manageDataType)
                        End If
                    Case 23 'DiscountButton
                        resultText = "Export Discount Button Data"
                        ' The discount button and transfer type settings export takes only the
                        ' connection and the DataSet, with no shop or date filter.
                        result = ExportDiscountButtonData(manageDBUtil, transConn, result)

                    Case -1 'TransferDataTypeSetting
                        resultText = "Export Transfer DataType Setting"
                        result = ExportTransferDataTypeSetting(manageDBUtil, transConn, result)

                    Case 25 'Export SpaStaffRoom
                        resultText = "Export Spa Staff/ Room Data"
                        ' The spa staff and room data export is filtered by destination shop.
                        result = ExportSpaStaffRoomSet(manageDBUtil, transConn, result, toShopID)

                    Case 28 'Export MasterSale (To Branch/ To HQ) (Import Transaction Mode) 
                        resultText = "Create Sale Transaction Temp"
                        ' Every call in case 28 passes toShopID where the other cases pass
                        ' fromShopID, and the reverse. For example, with fromShopID 1 and toShopID
                        ' 5, the data is selected as if shop 5 were the source and shop 1 the
                        ' destination. The computer ID is fixed at 0.
                        CreateSaleTransactionTemp(manageDBUtil, transConn, dateFrom, dateTo, toShopID, fromShopID, 0, manageDataType, exportDataFromAlreadyExportBit, allTableNameList)

                        resultText = "Export Transaction And Payment Set"
                        ' The literal 28 is passed as the transaction mode, matching this case's
                        ' ID.
                        result = ExportTransactionAndPaymentSet(manageDBUtil, transConn, result, dateFrom, dateTo, toShopID, fromShopID, 0, allTableNameList, 28, manageDataType)

                        resultText = "Export Order Detail"
                        result = ExportOrderDetailSet(manageDBUtil, transConn, allTableNameList, result)

                        resultText = "Export Sale/ Void Document"
                        result = ExportSaleAndVoidDocumentSet(manageDBUtil, transConn, result, dateFrom, dateTo, toShopID, fromShopID, manageDataType)

                        resultText = "Export Question DefineDetail"
                        result = ExportQuestionDefineDetailDataSet(manageDBUtil, transConn, result)

                        result = ExportPTTLoyaltyAndEDCTransactionDetailDataSet(manageDBUtil, transConn, result, dateFrom, dateTo, toShopID, fromShopID, allTableNameList, manageDataType)

                        If GetProgramPropertyValue(programPropertyList, 1009, 0) = 1 Then
                            resultText = "Export TSC Sale Data"
                            result = ExportTSCSaleDatalSet(manageDBUtil, transConn, result, dateFrom, dateTo, toShopID, fromShopID, manageDataType)
                        End If

                        '------------------------------- CAC Feature (Change Course)----------------------------------------------
                        If IsTableExist(allTableNameList, "CAC_GenerateRewardDataInfo") = True Then
                            resultText = "Export Sale CAC Feature"
                            result = ExportCAC_TransactionAndCounterSeviceDetail(manageDBUtil, transConn, result, dateFrom, dateTo, toShopID, fromShopID, allTableNameList, manageDataType)
                        End If
                        '------------------------------- CAC Feature (Change Course)----------------------------------------------

                        DropSaleTransactionTemp(manageDBUtil, transConn)

                        'IF OPENDBTABLE WANT TO CONTAIN PICK TRANSACTION TABLE
                        If IsTableExist(allTableNameList, "PickTransactionHistory") Then
                            resultText = "Export Pick Transaction Detail"
                            result = ExportPickTransactionDetail(manageDBUtil, transConn, result, dateFrom, dateTo, toShopID, fromShopID, manageDataType)
                        End If

                        resultText = "Export Document Data To Branch "
                        ' Despite the "To Branch" label, this call uses the branch-to-HQ document
                        ' exporter, with the swapped shop IDs.
                        result = ExportDocumentDataToHQ(manageDBUtil, transConn, result, toShopID, fromShopID, dateFrom, dateTo, manageDataType, exportDataFromAlreadyExportBit)

                        resultText = "Export Reward Point History"
                        ' Reward point history is added with the swapped shops as well, so case 28
                        ' bundles sales, documents and points in one DataSet.
                        result = ExportRewardPointHistory(manageDBUtil, transConn, dateFrom, dateTo, toShopID, fromShopID, result, dataType, manageDataType, allTableNameList, "", False)

                    Case -99 'Auto ExportToHQ
                        resultText = "AutoExport Create Sale Transaction"
                        ' This call always passes True for the already-exported flag, whatever the
                        ' caller supplied. It also uses computer 0.
                        CreateSaleTransactionTemp(manageDBUtil, transConn, dateFrom, dateTo, fromShopID, toShopID, 0, manageDataType, True, allTableNameList)

                        'Export Summary SaleBy Date and Payment
                        resultText = "AutoExport Summary SaleBy Date and Payment"
                        ' In the auto-export case, the summary runs right after the temp creation
                        ' and before the transactions. It is not limited to branch runs.
                        result = ExportSummarySaleByDateAndPayment(manageDBUtil, transConn, result, manageDataType, exportDateTime, allTableNameList)


                        resultText = "AutoExport Transaction And Payment"
                        ' This runs unconditionally. Only the detail tables below depend on the
                        ' sale-data flag set at the top of the function.
                        result = ExportTransactionAndPaymentSet(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, 0, allTableNameList, ManageDataMode.ManageDataType.AutoExportToHQ, manageDataType)

                        ' The order detail, sale/void document and TransactionFront tables are
                        ' added only when the web-service check at the start enabled sale data.
                        If AutoExportDataToHQIncludeSaleData = True Then
                            resultText = "AutoExport Order Detail"
                            result = ExportOrderDetailSet(manageDBUtil, transConn, allTableNameList, result)

                            resultText = "AutoExport Sale/ Void Document"
                            result = ExportSaleAndVoidDocumentSet(manageDBUtil, transConn, result, dateFrom, dateTo, fromShopID, toShopID, manageDataType)

                            resultText = "AutoExport TransactionFront Table"
                            result = ExportTransactionFrontDataSet(manageDBUtil, transConn, result, fromShopID, toShopID, allTableNameList, manageDataType)
                        End If

                        resultText = "AutoExport Drop Sale Transaction"
                        ' The drop always runs as the final step of this case, whether or not sale
                        ' detail was included.
                        DropSaleTransactionTemp(manageDBUtil, transConn)
                    Case -98 'Auto ExportToHQ DownloadDocumentFromHQAlreadyInDB
                        resultText = "AutoExport Document To Branch"
                        ' Always passes True for the already-exported flag and passes -98 as the
                        ' type. This is the HQ document exporter used by case 9.
                        result = ExportDocumentDataToBranch(manageDBUtil, transConn, result, fromShopID, toShopID, dateFrom, dateTo, dataType, manageDataType, True)

                        If AutoExportDataToHQIncludeSaleData = True Then
                            ' Transactions already in the HQ database are added only when sale
                            ' data is enabled and this check returns False.
                            If IsExportSaleDataOnlyAlreadyExportToHQIs0ToWebService(manageDBUtil, transConn) = False Then
                                resultText = "AutoExport Transaction that already in DB"
                                result = ExportTransactionAlreadyInHQDBForAutoExportDataIncludeSale(manageDBUtil, transConn, result, fromShopID, toShopID, exportDateTime, allTableNameList)
                            End If

                        End If
                    Case -90
                        'Export EVoucher Sync Log To HQ
                        resultText = "Export EVoucher Sync Log To HQ"
                        ' The EVoucher sync log is exported for the source shop only.
                        result = ExportEVoucherSyncLogSet(manageDBUtil, transConn, allTableNameList, result, fromShopID)
                    Case -89 'Export Reward Point History To CRM
                        resultText = "Export Reward Point History To CRM HQ"
                        ' This uses the same call as case 14, but the type ID passed is -89.
                        result = ExportRewardPointHistory(manageDBUtil, transConn, dateFrom, dateTo, fromShopID, toShopID, result, dataType, manageDataType, allTableNameList, "", False)
                    Case -88 'Export Prepaid Card Used History To CRM

                        resultText = "Export Prepaid Card History To HQ"
                        ' This uses the same exporter as the prepaid part of case 7, with -88 as
                        ' the type. No smartcard or value-design data is added.
                        result = ExportPrepaidCardInfoAndHistory(manageDBUtil, transConn, dateFrom, dateTo, fromShopID, toShopID, result, allTableNameList, dataType, manageDataType, "", False)

                End Select
            Next i

            ' Runs once over the complete DataSet, so tables from every exporter get the same
            ' DateTime handling. It is skipped if any exporter threw.
            SetDateTimeModeForTimeZoneInDataTable(result)
        Catch ex As Exception
            ' Builds the message from the label of the failing step. For example, a failure in
            ' type 9 on a branch with shops 3 and 1 gives "Export Document Data To HQ (DataType =
            ' 9, FromShopID = 3, ToShopID = 1)  : " followed by the exception text.
            resultText &= " (DataType = " & dataType & ", FromShopID = " & fromShopID & ", ToShopID = " & toShopID & ") "
            If additionalDataTypeText <> "" Then
                resultText &= "Export Additional Data : " & additionalDataTypeText
            End If
            ' ex.ToString includes the original stack trace. The caller can therefore read it from
            ' resultText, which is passed ByRef.
            resultText &= " : " & ex.ToString
            ' Throw ex restarts the exception's stack trace at this method. The trace appended
            ' above is the one that still shows where the failure began.
            Throw ex
        End Try

        ' After a normal return the caller always receives an empty resultText. The step labels
        ' survive only when an exception leaves the function.
        resultText = ""
        Return result

    End Function


End Module
