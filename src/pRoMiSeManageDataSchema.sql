-- Schema of the shop database tables that pRoMiSe_ManageData_Class reads and writes (MariaDB/MySQL;
-- plain form: the columns the code names, nullable, and the primary keys the import helpers rely on).
-- Load into an empty database:  mariadb DBNAME < src/pRoMiSeManageDataSchema.sql
-- Tables whose columns the code never names (read with SELECT * and copied whole) get one column <TableName>ID.

CREATE TABLE IF NOT EXISTS `AccountData` (
  `AccountDataID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `AdjustDocumentTypeReference` (
  `AdjustDocumentTypeReferenceID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BankName` (
  `BankNameID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BarCodeDetail` (
  `MaterialID` INT NULL,
  `ProductID` INT NULL,
  KEY (`ProductID`, `MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BarCodeSupplierInfo` (
  `BarCodeSupplierInfoID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuffetChangeTimeHistory` (
  `HistoryID` INT NULL,
  `ProductLevelID` INT NULL,
  `ChangeDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuffetProductDeptForLinkSetting` (
  `BuffetProductDeptForLinkSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuzzBee_APIType` (
  `BuzzBee_APITypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuzzBee_LogInfo` (
  `ShopID` INT NOT NULL DEFAULT '0',
  `LogID` INT NOT NULL DEFAULT '0',
  `InsertDateTime` DATETIME NULL,
  PRIMARY KEY (`ShopID`, `LogID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuzzBee_ManualVoidPayDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuzzBee_SettlementInfo` (
  `ShopID` INT NOT NULL DEFAULT '0',
  `SettlementID` INT NOT NULL DEFAULT '0',
  `SettleID` INT NULL,
  `SyncID` VARCHAR(50) NULL,
  `InsertDateTime` DATETIME NULL,
  PRIMARY KEY (`ShopID`, `SettlementID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuzzeBee_ComputerSetting` (
  `ComputerID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ComputerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuzzeBee_ConfigSetting` (
  `BuzzeBee_ConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuzzeBee_PayTypeCheckCodeCondition` (
  `BuzzeBee_PayTypeCheckCodeConditionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `BuzzeBee_ShopSetting` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CAC_ConfigSetting` (
  `CAC_ConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CAC_CounterService_InvoiceDetail` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `InvoiceID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ProductLevelID`, `InvoiceID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CAC_CounterService_InvoiceOrderDetail` (
  `InvoiceID` INT NULL,
  `ProductLevelID` INT NULL,
  KEY (`ProductLevelID`, `InvoiceID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CAC_GenerateRewardDataInfo` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `GenerateID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ProductLevelID`, `GenerateID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CAC_MemberUsePrivilege` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL,
  `ShopID` INT NULL,
  `UpdateDate` DATETIME NULL,
  KEY (`POS_ComputerID`, `POS_TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Cancan_ConfigSetting` (
  `Cancan_ConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Cancan_PaymentConfigSetting` (
  `Cancan_PaymentConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Cancan_PaymentInfo` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CashOutOrderDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CashOutOrderTransaction` (
  `ComputerID` INT NULL,
  `ShopID` INT NULL,
  `TransactionID` INT NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CashOutProductDept` (
  `ProductDeptID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductDeptID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CashOutProducts` (
  `ProductID` INT NOT NULL DEFAULT '0',
  `ProductDeptID` INT NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ProductID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ChangeReturnOrderDetailLink` (
  `ChangeComputerID` INT NULL,
  `ChangeTransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ChangeReturnTransactionLink` (
  `ChangeComputerID` INT NULL,
  `ChangeTransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CheckerAccessPrinter` (
  `ComputerID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Commission` (
  `CommissionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CommissionLevels` (
  `CommissionLevelsID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CommissionProducts` (
  `ProductID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CommissionSaleStaff` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CommissionStaff` (
  `CommissionStaffID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CompanyProfile` (
  `CompanyID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`CompanyID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ComputerAccess` (
  `ComputerID` INT NULL,
  `EndDayDateTime` DATETIME NULL,
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ComputerName` (
  `ComputerID` INT NULL,
  `ComputerType` INT NULL,
  `Deleted` TINYINT NULL,
  `PayTypeAvailable` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `CreditCardType` (
  `CreditCardTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DailyStockMaterial` (
  `ProductLevelID` INT NULL,
  `ShopID` INT NULL,
  KEY (`ShopID`, `ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Delivery_DispatcherTaskLink` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DeliveryTransactionConfigSetting` (
  `DeliveryTransactionConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DeliveryTransactionConfigSetting_PrintProduct` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Department` (
  `DepartmentID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositBank` (
  `DepositBankID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositOrderCommentDetailLink` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  KEY (`ComputerID`, `TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositOrderDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  KEY (`ComputerID`, `TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositOrderProductLinkDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  KEY (`ComputerID`, `TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositOrderPromotionDiscountDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  KEY (`ComputerID`, `TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositOtherIncomeDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  KEY (`ComputerID`, `TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositPayByVoucher` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  KEY (`ComputerID`, `TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositProductSetting` (
  `DepositProductSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositShopBank` (
  `ShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DepositTransaction` (
  `TransactionID` INT NOT NULL DEFAULT '0',
  `ComputerID` INT NOT NULL DEFAULT '0',
  `CloseComputerID` INT NULL,
  `DepositDate` DATE NULL,
  `SaleDate` DATE NULL,
  `ShopID` INT NULL,
  `AlreadyExportToHQ` TINYINT NULL,
  `DepositStatusID` INT NULL,
  `OtherIncome` DECIMAL(18,4) NULL,
  `OtherIncomeVAT` DECIMAL(18,4) NULL,
  `ServiceCharge` DECIMAL(18,4) NULL,
  `ServiceChargeVAT` DECIMAL(18,4) NULL,
  `TotalPrice` DECIMAL(18,4) NULL,
  `TransactionExcludeVAT` DECIMAL(18,4) NULL,
  `TransactionVAT` DECIMAL(18,4) NULL,
  `TransactionVATAble` DECIMAL(18,4) NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`TransactionID`, `ComputerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DiscountButton` (
  `Type` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocDetail` (
  `DocDetailID` INT NULL,
  `DocumentID` INT NULL,
  `ShopID` INT NULL,
  KEY (`ShopID`, `DocumentID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Document` (
  `ShopID` INT NOT NULL DEFAULT '0',
  `DocumentID` INT NOT NULL DEFAULT '0',
  `AlreadyExportToBranch` TINYINT NULL,
  `AlreadyExportToHQ` TINYINT NULL,
  `ApproveBy` INT NULL,
  `DocIDRefShopID` INT NULL,
  `DocumentBatchID` INT NULL,
  `DocumentBatchShopID` INT NULL,
  `DocumentDate` DATE NULL,
  `DocumentIDRef` INT NULL,
  `DocumentStatus` INT NULL,
  `DocumentTypeID` INT NULL,
  `NewSend` TINYINT NULL,
  `ProductLevelID` INT NULL,
  `ReceiveBy` INT NULL,
  `UpdateDate` DATETIME NULL,
  `FromInvID` INT NULL,
  `ToInvID` INT NULL,
  `IsUpdateDocDetail` TINYINT NULL,
  PRIMARY KEY (`ShopID`, `DocumentID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentBatch` (
  `BatchStatus` INT NULL,
  `DocumentBatchID` INT NULL,
  `ShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentFormDescription` (
  `DocumentFormDescriptionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentTemplate` (
  `TemplateShopID` INT NOT NULL DEFAULT '0',
  `TemplateID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`TemplateShopID`, `TemplateID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentTemplateDetail` (
  `TemplateID` INT NULL,
  `TemplateShopID` INT NULL,
  KEY (`TemplateShopID`, `TemplateID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentTemplateSetting` (
  `DocumentTemplateSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentTemplateShopLink` (
  `InventoryID` INT NULL,
  `TemplateID` INT NULL,
  `TemplateShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentType` (
  `DocumentTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentTypeGroup` (
  `DocumentTypeGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentTypeGroupStockEndingColumn` (
  `DocumentTypeGroupStockEndingColumnID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentTypeGroupValue` (
  `DocumentTypeGroupValueID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentTypeProperty` (
  `DocumentFormID` INT NULL,
  `DocumentTypeID` INT NULL,
  `GoToDocumentTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `DocumentTypeTransferGroupProperty` (
  `DocumentTypeTransferGroupPropertyID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EDC_MappingBankDetail` (
  `EDC_MappingBankDetailID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EDC_PaymentInfo` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EDC_TypeName` (
  `EDC_TypeNameID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EDC_VoidTransaction` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EPrintFullTaxInvoiceDetail` (
  `FullTaxInvoiceComputerID` INT NOT NULL DEFAULT '0',
  `FullTaxInvoiceID` INT NOT NULL DEFAULT '0',
  `ShopID` INT NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`FullTaxInvoiceComputerID`, `FullTaxInvoiceID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EPrintPTTFullTaxInvoiceDetail` (
  `FullTaxInvoiceComputerID` INT NULL,
  `FullTaxInvoiceID` INT NULL,
  `ShopID` INT NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EPrintPTTFullTaxInvoiceOrderDetail` (
  `FullTaxInvoiceComputerID` INT NULL,
  `FullTaxInvoiceID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EPrintReceiptDetail` (
  `ComputerID` INT NULL,
  `PrintNo` INT NULL,
  `PrintReceiptType` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EPrintReceiptDetailFontType` (
  `ComputerID` INT NULL,
  `PrintNo` INT NULL,
  `PrintReceiptType` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EPrintReceiptDetailPrintTime` (
  `ComputerID` INT NULL,
  `PrintNo` INT NULL,
  `PrintReceiptType` INT NULL,
  `ShopID` INT NULL,
  `TransactionID` INT NULL,
  `PrintDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `EPrintReceiptTransactionDetail` (
  `ComputerID` INT NOT NULL DEFAULT '0',
  `TransactionID` INT NOT NULL DEFAULT '0',
  `ShopID` INT NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ComputerID`, `TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ExchangeRate_Config` (
  `ExchangeRate_ConfigID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ExchangeRate_Currency` (
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ExchangeRate_ExchangeGroup` (
  `ExchangeGroupID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ExchangeGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ExchangeRate_ExchangeTable` (
  `CurrencyID` INT NULL,
  `ExchangeGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ExchangeRate_ShopLink` (
  `ExchangeGroupID` INT NULL,
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ExpenseDept` (
  `ExpenseDeptID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ExpenseDeptID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ExpenseOrderDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ExpenseOrderTransaction` (
  `ComputerID` INT NULL,
  `ShopID` INT NULL,
  `TransactionID` INT NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Expenses` (
  `ExpenseShopID` INT NOT NULL DEFAULT '0',
  `ExpenseID` INT NOT NULL DEFAULT '0',
  `ExpenseDeptID` INT NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ExpenseShopID`, `ExpenseID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `FavoriteProductComputerDescription` (
  `FavoriteProductComputerDescriptionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `FavoriteProductComputerUsingType` (
  `ComputerID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ComputerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `FavoriteProductPageIndex` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `FavoriteProducts` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `FingerPrintDetailMember` (
  `MemberID` INT NOT NULL DEFAULT '0',
  `FingerID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`MemberID`, `FingerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `FingerPrintDetailStaff` (
  `StaffID` INT NOT NULL DEFAULT '0',
  `FingerID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`StaffID`, `FingerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `FrontConfigSetting` (
  `FrontConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `FrontProductionProductAmountButton` (
  `ProductLevelID` INT NULL,
  KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `FrontProductionSetting` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfChangeDetailSubmitOrder` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `ChangeDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfChangeMemberCode` (
  `HistoryID` INT NULL,
  `ProductLevelID` INT NULL,
  `UpdateDate` DATETIME NULL,
  `HistoryDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfChangePromotionDetail` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `ChangeDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfCreateCouponVoucher` (
  `ProductLevelID` INT NULL,
  `CreateDateTime` DATETIME NULL,
  `HistoryID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfCreateTransactionFromVoidTransaction` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `CreateDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfEditFullTaxInvoice` (
  `FullTaxInvoiceComputerID` INT NULL,
  `HistoryID` INT NULL,
  `HistoryDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfFeatureOnComputer` (
  `ProductLevelID` INT NULL,
  `HistoryDateTime` DATETIME NULL,
  `HistoryID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfManualSearchMember` (
  `HistoryID` INT NULL,
  `ProductLevelID` INT NULL,
  `SearchDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfMoveOrderDetail` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `MoveDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfMoveTable` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `MoveDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfPrintBillDetail` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `PrintDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfPrintCashOutBillDetail` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `PrintDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfRePrintOrderDetail` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `RePrintDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `HistoryOfSkipCalculateSCDetail` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `ChangeDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `IDRange` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `iNetLoga_APIType` (
  `iNetLoga_APITypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `iNetLoga_ConfigSetting` (
  `iNetLoga_ConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `iNetLoga_MemberGroupLink` (
  `iNetLoga_MemberGroupLinkID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `iNetLoga_MemberLink` (
  `MemberID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  `Deleted` TINYINT NULL,
  PRIMARY KEY (`MemberID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `InventoryView` (
  `ViewFromProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `InventoryViewForStaffRoleView` (
  `ViewFromProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `KDS_OrderProcessDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `KDS_OrderProcessHeader` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `KDS_ProductSetting` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `ProductID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`, `ProductID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `KDS_SaleModePropertySetting` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `SaleMode` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`, `SaleMode`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `KDSTransactionDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `LinkOtherSystemFeature` (
  `LinkOtherSystemFeatureID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MagneticCardReaderSetting` (
  `MagneticCardReaderSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MappingConvertMaterialByDeptSetting` (
  `MappingConvertMaterialByDeptSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MappingSessionDataGroupCode` (
  `MappingSessionDataGroupCodeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MappingSessionDataGroupCodeType` (
  `MappingSessionDataGroupCodeTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialAccountData` (
  `MaterialAccountDataID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialBarCodeReadingSetting` (
  `MaterialBarCodeReadingSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialComponent` (
  `MaterialID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialCostGroup` (
  `MaterialCostGroupID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`MaterialCostGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialCostGroupLinkInventory` (
  `InventoryID` INT NULL,
  `MaterialCostGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialCostTable` (
  `MaterialCostGroupID` INT NULL,
  `MaterialID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialDept` (
  `AddingFromBranch` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialDeptForViewFrontSaleStock` (
  `MaterialDeptID` INT NULL,
  `ProductLevelID` INT NULL,
  KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialDocumentTypeSelectSetting` (
  `MaterialID` INT NULL,
  `SettingGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialDocumentTypeSelectSettingGroup` (
  `MaterialDocumentTypeSelectSettingGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialDocumentTypeSelectSettingShop` (
  `MaterialDocumentTypeSelectSettingShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialDocumentTypeUnitSetting` (
  `MaterialID` INT NULL,
  `SettingGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialDocumentTypeUnitSettingGroup` (
  `MaterialDocumentTypeUnitSettingGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialDocumentTypeUnitSettingShop` (
  `MaterialDocumentTypeUnitSettingShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialGroup` (
  `AddingFromBranch` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialGroupSettingStockCountAmount` (
  `ProductLevelID` INT NULL,
  `ShopID` INT NULL,
  KEY (`ShopID`, `ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialGroupType` (
  `MaterialGroupTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialMinimumStockGroup` (
  `MinimumStockGroupID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`MinimumStockGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialMinimumStockGroupLinkInventory` (
  `InventoryID` INT NULL,
  `MinimumStockGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialMinimumStockTable` (
  `MaterialID` INT NULL,
  `MinimumStockGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Materials` (
  `AddingFromBranch` INT NULL,
  `MaterialID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialTransferPriceGroup` (
  `MaterialCostGroupID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`MaterialCostGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialTransferPriceGroupLinkInventory` (
  `InventoryID` INT NULL,
  `MaterialCostGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialTransferPriceTable` (
  `MaterialCostGroupID` INT NULL,
  `MaterialID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MaterialYieldSetting` (
  `MaterialID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberActivateRenewSetting` (
  `MemberActivateRenewSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberActivateSetting_MemberGroup` (
  `MemberActivateSetting_MemberGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberDepartment` (
  `DepartmentID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`DepartmentID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberFrontFeature` (
  `MemberFrontFeatureID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberFrontUDD` (
  `MemberFrontUDDID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberGroup` (
  `MemberGroupID` INT NOT NULL DEFAULT '0',
  `Deleted` TINYINT NULL,
  `InsertAtProductLevelID` INT NULL,
  PRIMARY KEY (`MemberGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberGroupAccess` (
  `MemberGroupID` INT NULL,
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberPromotionPackage` (
  `PackageID` VARCHAR(50) NOT NULL DEFAULT '',
  `UpdateDate` DATETIME NULL,
  `AlreadyExportToHQ` TINYINT NULL,
  PRIMARY KEY (`PackageID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberPromotionPackageComponent` (
  `PackageID` VARCHAR(50) NULL,
  KEY (`PackageID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberPromotionPackageComponentSetting` (
  `PromotionPackageID` INT NULL,
  `VoucherTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberPromotionPackageDetail` (
  `DetailID` INT NOT NULL DEFAULT '0',
  `PackageID` VARCHAR(50) NOT NULL DEFAULT '',
  `UpdateDate` DATETIME NULL,
  `AlreadyExportToHQ` TINYINT NULL,
  PRIMARY KEY (`DetailID`, `PackageID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberPromotionPackageMemberGroupSetting` (
  `MemberGroupID` INT NULL,
  `PromotionPackageID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberPromotionPackageSetting` (
  `PromotionPackageID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`PromotionPackageID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Members` (
  `MemberID` INT NOT NULL DEFAULT '0',
  `Deleted` TINYINT NULL,
  `MemberCode` VARCHAR(50) NULL,
  `MemberGroupID` INT NULL,
  `UpdateDate` DATETIME NULL,
  `AlreadyExportToHQ` TINYINT NULL,
  `HistoryDateTime` DATETIME NULL,
  PRIMARY KEY (`MemberID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberSaleHistory` (
  `MemberID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberSearchColumn` (
  `StaffID` INT NULL,
  KEY (`StaffID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MemberTopSaleProduct` (
  `MemberID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MenuComment` (
  `MenuCommentID` INT NULL,
  `UpdateDate` DATETIME NULL,
  `ProductLevelID` INT NULL,
  `ProductID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MenuDept` (
  `MenuDeptID` INT NOT NULL DEFAULT '0',
  `MenuGroupID` INT NULL,
  `ProductLevelID` INT NULL,
  PRIMARY KEY (`MenuDeptID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MenuGroup` (
  `MenuGroupID` INT NOT NULL DEFAULT '0',
  `MenuGroupName_0` VARCHAR(255) NULL,
  `MenuGroupOrdering` INT NULL,
  `ProductLevelID` INT NULL,
  PRIMARY KEY (`MenuGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MenuItem` (
  `MenuImageLink` VARCHAR(255) NULL,
  `MenuItemID` INT NULL,
  `MenuItemOrdering` INT NULL,
  `MenuName_0` VARCHAR(255) NULL,
  `ProductID` INT NULL,
  `UpdateDate` DATETIME NULL,
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MonthlyStockMaterial` (
  `MaterialID` INT NULL,
  `ProductLevelID` INT NULL,
  `ShopID` INT NULL,
  KEY (`ShopID`, `ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `MPOS_MappingFieldInDataTable` (
  `MPOS_MappingFieldInDataTableID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderBookRecord` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderCommentDetail` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderCommentWithPriceDetail` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderCommissionDetail` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderCreateCouponVoucher` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderDetail` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL,
  KEY (`TransactionID`, `ComputerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderDetailFront` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderDetailPriceCalculateTemp` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderDiscountDetail` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderFullTaxInvoiceLink` (
  `FullTaxInvoiceComputerID` INT NOT NULL DEFAULT '0',
  `FullTaxInvoiceID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`FullTaxInvoiceComputerID`, `FullTaxInvoiceID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderGroupNoMapping` (
  `OrderGroupNoMappingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderLoyaltyCard` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderPrintNoRecord` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderProcessDetail` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderProcessDetailFront` (
  `ProcessID` INT NULL,
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderProductLinkDetail` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderPromotionDiscountDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderSpaProductSetLinkDetail` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderStaffDetail` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderTransaction` (
  `TransactionID` INT NOT NULL DEFAULT '0',
  `ComputerID` INT NOT NULL DEFAULT '0',
  `AlreadyExportToHQ` TINYINT NULL,
  `CloseComputerID` INT NULL,
  `DepositDate` DATE NULL,
  `DepositStatusID` INT NULL,
  `DocType` INT NULL,
  `EndDay` TINYINT NULL,
  `MemberDiscountID` INT NULL,
  `ReceiptID` INT NULL,
  `ReceiptMonth` INT NULL,
  `ReceiptPayPrice` DECIMAL(18,4) NULL,
  `ReceiptYear` INT NULL,
  `SaleDate` DATE NULL,
  `ServiceCharge` DECIMAL(18,4) NULL,
  `ServiceChargeVAT` DECIMAL(18,4) NULL,
  `ShopID` INT NULL,
  `TotalPrice` DECIMAL(18,4) NULL,
  `TransactionExcludeVAT` DECIMAL(18,4) NULL,
  `TransactionStatusID` INT NULL,
  `TransactionVAT` DECIMAL(18,4) NULL,
  `TransactionVATAble` DECIMAL(18,4) NULL,
  `UpdateDate` DATETIME NULL,
  `OtherIncome` DECIMAL(18,4) NULL,
  `OtherIncomeVAT` DECIMAL(18,4) NULL,
  `ReceiptDiscount` DECIMAL(18,4) NULL,
  `ReceiptSalePrice` DECIMAL(18,4) NULL,
  PRIMARY KEY (`TransactionID`, `ComputerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderTransactionAddressDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderTransactionDeliveryDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderTransactionEndBillDetail` (
  `TransactionID` INT NULL,
  `ComputerID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderTransactionFront` (
  `ComputerID` INT NULL,
  `ShopID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderTransactionFullTaxInvoice` (
  `FullTaxInvoiceComputerID` INT NOT NULL DEFAULT '0',
  `FullTaxInvoiceID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`FullTaxInvoiceComputerID`, `FullTaxInvoiceID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderTransactionOtherIncomeDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderTransactionTimeDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OrderUnSelectComponent` (
  `ComputerID` INT NULL,
  `OrderDetailID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `OtherIncomeType` (
  `IncomeTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PackageDetail` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `PackageID` VARCHAR(50) NOT NULL DEFAULT '',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ProductLevelID`, `PackageID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PackageFreeProductHistory` (
  `PackageID` VARCHAR(50) NULL,
  `ProductLevelID` INT NULL,
  KEY (`ProductLevelID`, `PackageID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PackageHistory` (
  `PackageID` VARCHAR(50) NULL,
  `ProductLevelID` INT NULL,
  KEY (`ProductLevelID`, `PackageID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PackageSessionComponent` (
  `PackageProductCode` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PackageSessionProductDetail` (
  `PackageProductID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`PackageProductID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayByCreditMoney` (
  `CMComputerID` INT NOT NULL DEFAULT '0',
  `CMTransactionID` INT NOT NULL DEFAULT '0',
  `ShopID` INT NULL,
  `PayDate` DATETIME NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`CMComputerID`, `CMTransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayByVoucher` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  `Amount` DECIMAL(18,4) NULL,
  `PayTypeID` INT NULL,
  KEY (`TransactionID`, `ComputerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PaymentAmountButton` (
  `PaymentAmountButtonID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PaymentTypeMaterialDocument` (
  `SaleDocumentTypeID` INT NULL,
  `VoidDocumentTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayType` (
  `PayTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayType_PayTypeInRedeemPayment` (
  `PayType_PayTypeInRedeemPaymentID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayType_PTTWalletPaymentConfig` (
  `PayType_PTTWalletPaymentConfigID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayType_QRPaymentConfig` (
  `PayType_QRPaymentConfigID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayType_TELROMEXWalletConfig` (
  `PayType_TELROMEXWalletConfigID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayTypeGroup` (
  `PayTypeGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PayTypeReferenceValidateSetting` (
  `PayTypeReferenceValidateSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PComponentGroup` (
  `ProductID` INT NOT NULL DEFAULT '0',
  `PGroupID` INT NOT NULL DEFAULT '0',
  `SaleMode` INT NOT NULL DEFAULT '0',
  `ProductLevelID` INT NULL,
  PRIMARY KEY (`ProductID`, `PGroupID`, `SaleMode`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PComponentGroupOverWrite` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `ProductID` INT NOT NULL DEFAULT '0',
  `PGroupID` INT NOT NULL DEFAULT '0',
  `SaleMode` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`, `ProductID`, `PGroupID`, `SaleMode`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PermissionCategory` (
  `PermissionCategoryID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PermissionCategoryName` (
  `PermissionCategoryNameID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PermissionFavorites` (
  `PermissionFavoritesID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PermissionGroup` (
  `PermissionGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PermissionGroupName` (
  `PermissionGroupNameID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PermissionItem` (
  `PermissionItemID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PermissionItemName` (
  `PermissionItemNameID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PickTransactionDetail` (
  `AlreadySyncData` TINYINT NULL,
  `BatchID` INT NULL,
  `CloseComputerID` INT NULL,
  `ComputerID` INT NULL,
  `DocType` INT NULL,
  `ProductLevelID` INT NULL,
  `ReceiptID` INT NULL,
  `ReceiptMonth` INT NULL,
  `ReceiptYear` INT NULL,
  `SaleDate` DATE NULL,
  `TransactionID` INT NULL,
  KEY (`ComputerID`, `TransactionID`),
  KEY (`ProductLevelID`, `BatchID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PickTransactionExcludeProductSetting` (
  `ProductLevelID` INT NULL,
  KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PickTransactionHistory` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `BatchID` INT NOT NULL DEFAULT '0',
  `CreateBatchDateTime` DATETIME NULL,
  PRIMARY KEY (`ProductLevelID`, `BatchID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PickTransactionPaymentSetting` (
  `PickTransactionPaymentSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PrepaidCardCalculateCard` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `AlreadyCalculate` TINYINT NULL,
  `CardID` INT NULL,
  `ProductLevelID` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PrepaidCardCalculateCardCurrentAccess` (
  `CalculateTime` DATETIME NULL,
  `IsCalculate` TINYINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PrepaidCardConfig` (
  `PrepaidCardConfigID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PrepaidCardHistory` (
  `HistoryComputerID` INT NOT NULL DEFAULT '0',
  `HistoryID` VARCHAR(50) NOT NULL DEFAULT '',
  `AlreadyExportToHQ` TINYINT NULL,
  `Amount` DECIMAL(18,4) NULL,
  `CardID` INT NULL,
  `HistoryDateTime` DATETIME NULL,
  `InsertAtHQDateTime` DATETIME NULL,
  `InsertProductLevelID` INT NULL,
  `PayTypeID` INT NULL,
  `ProductLevelID` INT NULL,
  `PrepaidDate` DATETIME NULL,
  PRIMARY KEY (`HistoryComputerID`, `HistoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PrepaidCardInfo` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `CardID` INT NOT NULL DEFAULT '0',
  `CurrentAmountMoney` DECIMAL(18,4) NULL,
  `OldCardNo` VARCHAR(255) NULL,
  `PayTypeID` INT NULL,
  `UpdateAmountDateTime` DATETIME NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ProductLevelID`, `CardID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PrepaidCardRefundDetail` (
  `RefundComputerID` INT NOT NULL DEFAULT '0',
  `RefundID` INT NOT NULL DEFAULT '0',
  `ShopID` INT NULL,
  `UpdateDate` DATETIME NULL,
  `AlreadyExportToHQ` TINYINT NULL,
  PRIMARY KEY (`RefundComputerID`, `RefundID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PrepaidCardTopupDetail` (
  `CardProductLevelID` INT NOT NULL DEFAULT '0',
  `CardID` INT NOT NULL DEFAULT '0',
  `ComputerID` INT NOT NULL DEFAULT '0',
  `TransactionID` INT NOT NULL DEFAULT '0',
  `ShopID` INT NULL,
  `UpdateDate` DATETIME NULL,
  `AlreadyExportToHQ` TINYINT NULL,
  PRIMARY KEY (`CardProductLevelID`, `CardID`, `ComputerID`, `TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Printers` (
  `PrinterDeviceName` VARCHAR(255) NULL,
  `PrinterDeviceNameFor98` VARCHAR(255) NULL,
  `PrinterID` INT NULL,
  `PrinterStatus` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductBuffetSetting` (
  `ProductBuffetID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductBuffetID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductComponent` (
  `ProductID` INT NOT NULL DEFAULT '0',
  `PGroupID` INT NOT NULL DEFAULT '0',
  `SaleMode` INT NOT NULL DEFAULT '0',
  `MaterialID` INT NOT NULL DEFAULT '0',
  `ProductLevelID` INT NULL,
  PRIMARY KEY (`ProductID`, `PGroupID`, `SaleMode`, `MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductComponentOverWrite` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `ProductID` INT NOT NULL DEFAULT '0',
  `PGroupID` INT NOT NULL DEFAULT '0',
  `SaleMode` INT NOT NULL DEFAULT '0',
  `MaterialID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`, `ProductID`, `PGroupID`, `SaleMode`, `MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductCostTable` (
  `ProductCode` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductDept` (
  `ProductDeptID` INT NOT NULL DEFAULT '0',
  `AddingFromBranch` INT NULL,
  `Deleted` TINYINT NULL,
  `ProductDeptOrdering` INT NULL,
  `ProductGroupID` INT NULL,
  `ProductLevelID` INT NULL,
  PRIMARY KEY (`ProductDeptID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductDeptOverWrite` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `ProductDeptID` INT NOT NULL DEFAULT '0',
  `AddingFromBranch` INT NULL,
  PRIMARY KEY (`ProductLevelID`, `ProductDeptID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductEndBillDetail` (
  `EndBillProductID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductEVoucherSetting` (
  `ProductID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductFixCommentData` (
  `ProductFixCommentDataID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductGroup` (
  `ProductGroupID` INT NOT NULL DEFAULT '0',
  `AddingFromBranch` INT NULL,
  `Deleted` TINYINT NULL,
  `IsComment` TINYINT NULL,
  `ProductGroupCode` VARCHAR(255) NULL,
  `ProductGroupOrdering` INT NULL,
  `ProductLevelID` INT NULL,
  PRIMARY KEY (`ProductGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductGroupByComputer` (
  `ComputerID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductGroupOverWrite` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `ProductGroupID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`, `ProductGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductLevel` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `DatabaseName` VARCHAR(255) NULL,
  `Deleted` TINYINT NULL,
  `HistoryDateTime` DATETIME NULL,
  `IPAddress` VARCHAR(255) NULL,
  `IsInv` TINYINT NULL,
  `IsShop` TINYINT NULL,
  `MasterShop` INT NULL,
  `MasterShopLink` INT NOT NULL DEFAULT '0',
  `ProductLevelCode` VARCHAR(255) NULL,
  `ProductLevelName` VARCHAR(255) NULL,
  `SessionDate` DATE NULL,
  `SynchronizeMemberGroup` VARCHAR(255) NULL,
  `SynchronizeStaffRole` VARCHAR(255) NULL,
  `HasCheckerSystem` TINYINT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductLevelLinkProductGroup` (
  `ProductLevelID` INT NULL,
  KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductNotOrderTogether` (
  `ProductID` INT NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductPrepaidSetting` (
  `ProductPrepaidID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductPrepaidID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductPrice` (
  `ProductPriceID` INT NOT NULL DEFAULT '0',
  `ProductID` INT NULL,
  `ProductLevelID` INT NULL,
  PRIMARY KEY (`ProductPriceID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductPriceGroup` (
  `Deleted` TINYINT NULL,
  `PriceGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductPriceGroupData` (
  `PriceGroupDateID` INT NULL,
  `PriceGroupID` INT NULL,
  `ProductID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductPriceGroupDate` (
  `Deleted` TINYINT NULL,
  `FromDate` DATE NULL,
  `PriceGroupDateID` INT NULL,
  `PriceGroupID` INT NULL,
  `ToDate` DATE NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductPriceGroupShop` (
  `PriceGroupID` INT NULL,
  `ShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductPriceOverWrite` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `ProductPriceID` INT NOT NULL DEFAULT '0',
  `ProductID` INT NULL,
  PRIMARY KEY (`ProductLevelID`, `ProductPriceID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductRegion` (
  `AutoSend` TINYINT NULL,
  `ConnectionType` INT NULL,
  `ProductLevelID` INT NULL,
  `RegionID` INT NULL,
  `RegionName` VARCHAR(255) NULL,
  `LastSynchronizeDate` DATETIME NULL,
  `SuccessSynchronizeDataFrom` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Products` (
  `ProductID` INT NOT NULL DEFAULT '0',
  `AddingFromBranch` INT NULL,
  `Deleted` TINYINT NULL,
  `IsOutOfStock` TINYINT NULL,
  `ProductCode` VARCHAR(255) NULL,
  `ProductDeptID` INT NULL,
  `ProductLevelID` INT NULL,
  `ProductOrdering` INT NULL,
  `ProductSet` INT NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ProductID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductShopOverWrite` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `ProductID` INT NOT NULL DEFAULT '0',
  `AddingFromBranch` INT NULL,
  `Deleted` TINYINT NULL,
  `IsOutOfStock` TINYINT NULL,
  `ProductCode` VARCHAR(255) NULL,
  `ProductDeptID` INT NULL,
  `ProductOrdering` INT NULL,
  `ProductSet` INT NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ProductLevelID`, `ProductID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductStockToInvSetting` (
  `SettingID` INT NOT NULL DEFAULT '0',
  `ForGroupCode` VARCHAR(255) NULL,
  `ProductGroupCode` VARCHAR(255) NULL,
  PRIMARY KEY (`SettingID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProductType` (
  `ComponentLevel` INT NULL,
  `ProductTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProgramProperty` (
  `ProgramTypeID` INT NOT NULL DEFAULT '0',
  `PropertyID` INT NOT NULL DEFAULT '0',
  `CanChangeAtBranch` TINYINT NULL,
  `KeyTypeID` INT NULL,
  `Deleted` TINYINT NULL,
  PRIMARY KEY (`ProgramTypeID`, `PropertyID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ProgramPropertyValue` (
  `ProgramTypeID` INT NOT NULL DEFAULT '0',
  `PropertyID` INT NOT NULL DEFAULT '0',
  `KeyID` INT NOT NULL DEFAULT '0',
  `PropertyTextValue` TEXT NULL,
  `PropertyValue` INT NULL,
  `PropertyDateValue` DATETIME NULL,
  PRIMARY KEY (`ProgramTypeID`, `PropertyID`, `KeyID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PromotionBonusProduct` (
  `PriceGroupID` INT NULL,
  `ProductID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PromotionDiscount` (
  `AmountOrPercent` DECIMAL(18,4) NULL,
  `DiscountAmount` DECIMAL(18,4) NULL,
  `DiscountPercent` DECIMAL(18,4) NULL,
  `PriceGroupID` INT NULL,
  `ProductID` INT NULL,
  `SaleMode` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PromotionLevels` (
  `PromotionLevelID` INT NOT NULL DEFAULT '0',
  `PriceGroupID` INT NULL,
  `SubPriceGroupID` INT NULL,
  PRIMARY KEY (`PromotionLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PromotionLink` (
  `LinkID` INT NULL,
  `PriceGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PromotionLockPayType` (
  `PriceGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PromotionPriceGroup` (
  `Deleted` TINYINT NULL,
  `NextReceiptCouponVoucherTypeID` INT NULL,
  `PriceGroupID` INT NULL,
  `PriceToDate` DATETIME NULL,
  `TypeID` INT NULL,
  `AmountType` INT NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PromotionProducts` (
  `PriceGroupID` INT NULL,
  `ProductID` INT NULL,
  `AmountOrPercent` DECIMAL(18,4) NULL,
  `DiscountAmount` DECIMAL(18,4) NULL,
  `DiscountPercent` DECIMAL(18,4) NULL,
  `SaleMode` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PromotionShopLink` (
  `PriceGroupID` INT NULL,
  `ShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Property` (
  `BrandID` INT NULL,
  `BrandName` VARCHAR(255) NULL,
  `ImportDataToCopyTable` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PropertyFunctionGroup` (
  `PropertyFunctionGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PropertyOption` (
  `PropertyOptionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `PropertyTextDesp` (
  `PropertyTextDespID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QRSurvey_ConfigSetting` (
  `QRSurvey_ConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QRSurvey_ShopLink` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QRSurveyFullLoop_ConfigSetting` (
  `QRSurveyFullLoop_ConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QRSurveyFullLoop_ShopCode` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QuestionDefineData` (
  `QuestionDefineDataID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QuestionDefineDataGroup` (
  `QuestionDefineDataGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QuestionDefineDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QuestionDefineOption` (
  `QuestionDefineOptionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QuestionShopLink` (
  `ShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QueueCustomerFront` (
  `QueueID` INT NULL,
  `ShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QueueTransactionConfigSaleMode` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `QueueTransactionConfigSetting` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RBSC_PaymentInfo` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RBSC_PaymentSetting` (
  `RBSC_PaymentSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ReasonOrderDetail` (
  `ComputerID` INT NULL,
  `HistoryID` INT NULL,
  `HistoryDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ReasonText` (
  `ReasonTextID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ReasonTextGroup` (
  `ReasonTextGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ReceiptHeaderFooter` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ReceiptPromotionHeaderFooter` (
  `PriceGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RecordOrderDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RecordOrderTransaction` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RecordPromotionDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RedeemPointOrderDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RedeemPointOrderTransaction` (
  `ComputerID` INT NULL,
  `ShopID` INT NULL,
  `TransactionID` INT NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RedeemPointPaymentAmountButton` (
  `RedeemAmountID` INT NULL,
  `RedeemID` INT NULL,
  `RewardSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RedeemPointProduct` (
  `ProductID` INT NULL,
  `RedeemID` INT NULL,
  `RewardSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RedeemPointSetting` (
  `RedeemID` INT NOT NULL DEFAULT '0',
  `Activated` TINYINT NULL,
  `CouponVoucherTypeID` INT NULL,
  `Deleted` TINYINT NULL,
  `UpdateDate` DATETIME NULL,
  `RedeemTypeID` INT NULL,
  `RewardSettingID` INT NULL,
  PRIMARY KEY (`RedeemID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RedeemPointShopLink` (
  `RedeemID` INT NULL,
  `ShopID` INT NULL,
  `RewardSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointCalculateMember` (
  `AlreadyCalculate` TINYINT NULL,
  `MemberID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointCalculateMemberCurrentAccess` (
  `CalculateTime` DATETIME NULL,
  `IsCalculate` TINYINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointHistory` (
  `HistoryComputerID` INT NOT NULL DEFAULT '0',
  `HistoryID` VARCHAR(50) NOT NULL DEFAULT '',
  `AlreadyExportToHQ` TINYINT NULL,
  `ComputerID` INT NULL,
  `HistoryDateTime` DATETIME NULL,
  `InsertAtHQDateTime` DATETIME NULL,
  `MemberID` INT NULL,
  `PointDate` DATE NULL,
  `PointType` INT NULL,
  `ShopID` INT NULL,
  `TotalPoint` DECIMAL(18,4) NULL,
  `TransactionID` INT NULL,
  PRIMARY KEY (`HistoryComputerID`, `HistoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointHistoryBackupLog` (
  `TransferPointDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointMemberGroupSetting` (
  `MemberGroupID` INT NULL,
  `RewardSettingID` INT NULL,
  `RedeemID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointPaymentSetting` (
  `RewardSettingID` INT NULL,
  `RedeemID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointProductSetting` (
  `ProductID` INT NULL,
  `RewardSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointSetting` (
  `RewardSettingID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  `Deleted` TINYINT NULL,
  `RedeemID` INT NULL,
  PRIMARY KEY (`RewardSettingID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointSettingPriceLevel` (
  `RewardSettingID` INT NULL,
  `RedeemID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointShopLink` (
  `RewardSettingID` INT NULL,
  `ShopID` INT NULL,
  `RedeemID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointSpecialDaySetting` (
  `RewardSettingID` INT NULL,
  `RedeemID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointSummary` (
  `MemberID` INT NOT NULL DEFAULT '0',
  `TotalPoint` DECIMAL(18,4) NULL,
  `UpdateDate` DATETIME NULL,
  `Deleted` TINYINT NULL,
  PRIMARY KEY (`MemberID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `RewardPointTransactionOfflineMember` (
  `ComputerID` INT NOT NULL DEFAULT '0',
  `TransactionID` INT NOT NULL DEFAULT '0',
  `HistoryDateTime` DATETIME NULL,
  `AlreadyExportToHQ` TINYINT NULL,
  `CalculateRewardStatus` INT NULL,
  `ForMemberID` INT NULL,
  `MemberCode` VARCHAR(50) NULL,
  `RewardPointHistoryID` VARCHAR(50) NULL,
  `InsertAtHQDateTime` DATETIME NULL,
  PRIMARY KEY (`ComputerID`, `TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SaleMode` (
  `SaleModeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SaleModeProduct` (
  `ProductID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SaleModeProductLevelProperty` (
  `ProductLevelID` INT NULL,
  KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SCDDiscount_Detail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SCDDiscount_OrderDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SeatNoMapping` (
  `SeatNoMappingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Session` (
  `ComputerID` INT NOT NULL DEFAULT '0',
  `SessionID` INT NOT NULL DEFAULT '0',
  `ProductLevelID` INT NULL,
  `SessionUpdateDate` DATETIME NULL,
  PRIMARY KEY (`ComputerID`, `SessionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SessionAdjustAmountInAccount` (
  `SessionComputerID` INT NULL,
  `SessionID` INT NULL,
  KEY (`SessionComputerID`, `SessionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SessionBankAccountDetail` (
  `AccountShopID` INT NOT NULL DEFAULT '0',
  `AccountID` INT NOT NULL DEFAULT '0',
  `SessionUpdateDate` DATETIME NULL,
  PRIMARY KEY (`AccountShopID`, `AccountID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SessionBankAccountLink` (
  `AccountID` INT NULL,
  `AccountShopID` INT NULL,
  KEY (`AccountShopID`, `AccountID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SessionEditOpenAmount` (
  `ComputerID` INT NOT NULL DEFAULT '0',
  `SessionID` INT NOT NULL DEFAULT '0',
  `EditID` INT NOT NULL DEFAULT '0',
  `EditDateTime` DATETIME NULL,
  PRIMARY KEY (`ComputerID`, `SessionID`, `EditID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SessionEndDayDetail` (
  `EndDayComputerID` INT NULL,
  `EndDayDateTime` DATETIME NULL,
  `EndDayStaffID` INT NULL,
  `IsEndDay` TINYINT NULL,
  `ProductLevelID` INT NULL,
  `SaleDateDay` INT NULL,
  `SessionDate` DATE NULL,
  `ShopID` INT NULL,
  `TotalPayPrice` DECIMAL(18,4) NULL,
  `TotalReceipt` INT NULL,
  `SaleDate` DATE NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SessionMelvilorDailyDetail` (
  `ProductLevelID` INT NULL,
  `SessionDate` DATE NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SessionOOTOYADailyDetail` (
  `SessionOOTOYADailyDetailID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SessionTerminalEndDayDetail` (
  `EndDayDateTime` DATETIME NULL,
  `IsEndDay` TINYINT NULL,
  `ProductLevelID` INT NULL,
  `SessionDate` DATE NULL,
  `EndDayComputerID` INT NULL,
  `EndDayStaffID` INT NULL,
  `FromComputerID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ShopExtData` (
  `ShopID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ShopID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SmartcardHistory` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `CardID` INT NOT NULL DEFAULT '0',
  `HistoryID` INT NOT NULL DEFAULT '0',
  `TransactionID` INT NOT NULL DEFAULT '0',
  `ComputerID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`, `CardID`, `HistoryID`, `TransactionID`, `ComputerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SmartcardInfo` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `CardID` INT NOT NULL DEFAULT '0',
  `LastUpdate` DATETIME NULL,
  `MemberID` INT NULL,
  PRIMARY KEY (`ProductLevelID`, `CardID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SpaProductRoom` (
  `ProductID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SpaProductStaff` (
  `ProductID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SpaProductStaffNumber` (
  `ProductID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SplitOrderTransaction` (
  `ChangeComputerID` INT NULL,
  `ChangeTransactionID` INT NULL,
  `SplitComputerID` INT NULL,
  `SplitTransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StaffAccess` (
  `ProductLevelID` INT NULL,
  `StaffRoleID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StaffPermission` (
  `StaffRoleID` INT NULL,
  KEY (`StaffRoleID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StaffRole` (
  `StaffRoleID` INT NOT NULL DEFAULT '0',
  `AddingFromBranch` INT NULL,
  `Deleted` TINYINT NULL,
  PRIMARY KEY (`StaffRoleID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StaffRoleAccessInventory` (
  `ProductLevelID` INT NULL,
  `StaffRoleID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StaffRoleAccessUser` (
  `StaffRoleID` INT NULL,
  KEY (`StaffRoleID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StaffRoleViewInventory` (
  `ProductLevelID` INT NULL,
  `StaffRoleID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Staffs` (
  `StaffID` INT NOT NULL DEFAULT '0',
  `Deleted` TINYINT NULL,
  `StaffPasswordPocket` VARBINARY(255) NULL,
  `StaffRoleID` INT NULL,
  `UpdateDate` DATETIME NULL,
  `AddingFromBranch` INT NULL,
  PRIMARY KEY (`StaffID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StaffShopData` (
  `StaffID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StaffWorkingSession` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `WorkingID` INT NOT NULL DEFAULT '0',
  `StaffID` INT NULL,
  `SessionDate` DATE NULL,
  PRIMARY KEY (`ProductLevelID`, `WorkingID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StockCountMaterial` (
  `ProductLevelID` INT NULL,
  `ShopID` INT NULL,
  KEY (`ShopID`, `ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StockCountMaterialSetting` (
  `ProductLevelID` INT NULL,
  `ShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StockDetailHistory` (
  `DocumentID` INT NULL,
  `HistoryID` INT NULL,
  `MaterialID` INT NULL,
  `ShopID` INT NULL,
  KEY (`ShopID`, `DocumentID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `StockHistory` (
  `DocumentID` INT NULL,
  `HistoryID` INT NULL,
  `ShopID` INT NULL,
  KEY (`ShopID`, `DocumentID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SubRoom` (
  `RoomID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SummaryPaymentByDate` (
  `ProductLevelID` INT NULL,
  `SaleDate` DATE NULL,
  `UpdateDate` DATETIME NULL,
  `PayTypeID` INT NULL,
  `Amount` DECIMAL(18,4) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SummarySaleByDate` (
  `ExcludeVAT` DECIMAL(18,4) NULL,
  `OtherIncome` DECIMAL(18,4) NULL,
  `OtherIncomeVAT` DECIMAL(18,4) NULL,
  `ProductLevelID` INT NULL,
  `SaleDate` DATE NULL,
  `SalePrice` DECIMAL(18,4) NULL,
  `ServiceCharge` DECIMAL(18,4) NULL,
  `ServiceChargeVAT` DECIMAL(18,4) NULL,
  `TotalPrice` DECIMAL(18,4) NULL,
  `TransactionVAT` DECIMAL(18,4) NULL,
  `TransactionVATAble` DECIMAL(18,4) NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SyncDataForExport` (
  `ExportID` VARCHAR(50) NULL,
  `ProductLevelID` INT NULL,
  `SyncID` VARCHAR(50) NULL,
  `SyncType` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SyncDataLog` (
  `KeyID1` INT NULL,
  `KeyText` VARCHAR(255) NULL,
  `ProductLevelID` INT NULL,
  `SyncID` VARCHAR(50) NULL,
  `SyncSuccess` TINYINT NULL,
  `SyncTime` DATETIME NULL,
  `UpdateDate` DATETIME NULL,
  `SyncType` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `SyncDataLogFront` (
  `KeyID1` INT NULL,
  `KeyText` VARCHAR(255) NULL,
  `ProductLevelID` INT NULL,
  `SyncID` VARCHAR(50) NULL,
  `SyncSuccess` TINYINT NULL,
  `SyncTime` DATETIME NULL,
  `UpdateDate` DATETIME NULL,
  `SyncType` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TableBarCodeForOrderMapping` (
  `TableBarCodeID` INT NULL,
  `TableID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TableBarCodeForOrderProperty` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TableNameForManageData` (
  `TableName` VARCHAR(255) NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TableNo` (
  `CurrentAccessComputer` INT NULL,
  `CurrentTransName` VARCHAR(255) NULL,
  `Deleted` TINYINT NULL,
  `Status` INT NULL,
  `TableID` INT NULL,
  `ZoneID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TableZone` (
  `ShopID` INT NULL,
  `ZoneID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TELROMEXFeatureConfigSetting` (
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransactionData_ForImport` (
  `ComputerID` INT NULL,
  `InsertDateTime` DATETIME NULL,
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL,
  `TotalRecord` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransactionDataImport_ForImport` (
  `IsCalculate` TINYINT NULL,
  `LastImportTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataErrorLogForAutoExportToHQ` (
  `DestinationShopID` INT NULL,
  `ErrorDateTime` DATETIME NULL,
  `ErrorID` INT NULL,
  `ErrorMessage` TEXT NULL,
  `FromShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataExceptTable` (
  `DataTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataLog` (
  `BatchID` INT NULL,
  `BatchShopID` INT NULL,
  `CriteriaEndTime` DATETIME NULL,
  `CriteriaStartTime` DATETIME NULL,
  `DataType` INT NULL,
  `DestinationShopID` INT NULL,
  `FileName` VARCHAR(255) NULL,
  `FromShopID` INT NULL,
  `GroupType` INT NULL,
  `IsFromLastUpdate` TINYINT NULL,
  `LogDateTime` DATETIME NULL,
  `LogID` INT NULL,
  `ResultCode` INT NULL,
  `StaffID` INT NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataLogBatchDetail` (
  `BatchID` INT NULL,
  `DestinationShopID` INT NULL,
  `ShopID` INT NULL,
  `BatchFileName` VARCHAR(255) NULL,
  `CreateBatchDateTime` DATETIME NULL,
  `ImportDateTime` DATETIME NULL,
  `IsForBatchFile` TINYINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataLogBatchFileDetail` (
  `BatchID` INT NULL,
  `BatchShopID` INT NULL,
  `DataTypeID` INT NULL,
  `FileName` VARCHAR(255) NULL,
  `ShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataLogForAutoExportToHQ` (
  `DestinationShopID` INT NULL,
  `ExportDateTime` DATETIME NULL,
  `FromShopID` INT NULL,
  `ImportDateTime` DATETIME NULL,
  `LogID` INT NULL,
  `DataType` INT NULL,
  `IsExportToHQ` TINYINT NULL,
  `LogResultCode` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataLogForAutoExportToHQUpdateDate` (
  `FromShopID` INT NOT NULL DEFAULT '0',
  `DestinationShopID` INT NOT NULL DEFAULT '0',
  `LastUpdateDate` DATETIME NULL,
  PRIMARY KEY (`FromShopID`, `DestinationShopID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataLogForCentralize` (
  `DataType` INT NULL,
  `DestinationShopID` INT NULL,
  `ExportDateTime` DATETIME NULL,
  `FromShopID` INT NULL,
  `ImportDateTime` DATETIME NULL,
  `LogID` INT NULL,
  `BatchID` INT NULL,
  `FileName` VARCHAR(255) NULL,
  `GroupType` INT NULL,
  `LogResultCode` INT NULL,
  `StaffID` INT NULL,
  `ValidateDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataLogForImportDocument` (
  `DestinationShopID` INT NULL,
  `DocumentID` INT NULL,
  `DocumentTypeID` INT NULL,
  `DocumentUpdateDate` DATETIME NULL,
  `FileName` VARCHAR(255) NULL,
  `FromShopID` INT NULL,
  `ImportSuccess` TINYINT NULL,
  `IsUpdateToDB` TINYINT NULL,
  `LogDateTime` DATETIME NULL,
  `ShopID` INT NULL,
  `TotalDocDetail` INT NULL,
  `TotalDocDetailAfterUpdate` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataToComputer_Log` (
  `ExportToComputerID` INT NULL,
  `FromShopID` INT NULL,
  `LogID` INT NULL,
  `ExportDateTime` DATETIME NULL,
  `FileName` VARCHAR(255) NULL,
  `ImportDateTime` DATETIME NULL,
  `LogDateTime` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataToComputer_Setting` (
  `TransferDataToComputer_SettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataToComputer_TableName` (
  `TableName` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataType` (
  `DataTypeID` INT NULL,
  `ISRestartProgram` TINYINT NULL,
  `DataTypeDescription` VARCHAR(255) NULL,
  `DataTypeName` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataTypeFor` (
  `DataTypeFor` VARCHAR(255) NULL,
  `DataTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataTypeGroupSetting` (
  `DataTypeGroupFor` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferDataTypeSetting` (
  `DataTypeGroupFor` VARCHAR(255) NULL,
  `DataTypeGroupID` INT NULL,
  `DataTypeID` INT NULL,
  `Ordering` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferLog` (
  `FromProductLevelID` INT NULL,
  `ToProductLevelID` INT NULL,
  `TransferDateTime` DATETIME NULL,
  `TransferLogID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferLogDetail` (
  `DataType` INT NULL,
  `FromProductLevelID` INT NULL,
  `Success` TINYINT NULL,
  `ToProductLevelID` INT NULL,
  `TransferLogID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferSyncDataLog` (
  `CriteriaStartTime` DATETIME NULL,
  `DestinationShopID` INT NULL,
  `ExportDateTime` DATETIME NULL,
  `FromShopID` INT NULL,
  `ImportDateTime` DATETIME NULL,
  `IsFromLastUpdate` TINYINT NULL,
  `LogResult` INT NULL,
  `SyncID` VARCHAR(50) NULL,
  `CriteriaEndTime` DATETIME NULL,
  `LogError` TEXT NULL,
  `SyncType` INT NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TransferSyncDataLogDetail` (
  `DataType` INT NULL,
  `SyncID` VARCHAR(50) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_ActivateCardInfo` (
  `ComputerID` INT NOT NULL DEFAULT '0',
  `ActivateID` INT NOT NULL DEFAULT '0',
  `TransactionDate` DATETIME NULL,
  PRIMARY KEY (`ComputerID`, `ActivateID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_BuyECoupon` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL,
  `POS_SessionDate` DATETIME NULL,
  KEY (`POS_ComputerID`, `POS_TransactionID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_CouponSetting` (
  `TSC_CouponSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_IssueCouponDetail` (
  `ComputerID` INT NULL,
  `ReloadID` INT NULL,
  `TransactionID` INT NULL,
  `TSC_TransactionNo` VARCHAR(50) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_IssuePointDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  `TSC_TransactionNo` VARCHAR(50) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_PaymentTransaction` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_PayPurseDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_PurseReloadCancel` (
  `ComputerID` INT NULL,
  `TSC_TransactionNo` VARCHAR(50) NULL,
  `TransactionDate` DATETIME NULL,
  `ReloadID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_PurseReloadFill` (
  `ComputerID` INT NULL,
  `TransactionDate` DATETIME NULL,
  `ReloadID` INT NULL,
  `TSC_TransactionNo` VARCHAR(50) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_RedeemCouponDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  `TSC_TransactionNo` VARCHAR(50) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_RedeemPointDetail` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL,
  `TSC_TransactionNo` VARCHAR(50) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_SettlementHistory` (
  `ComputerID` INT NOT NULL DEFAULT '0',
  `SettlementID` INT NOT NULL DEFAULT '0',
  `SettlementDateTime` DATETIME NULL,
  PRIMARY KEY (`ComputerID`, `SettlementID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_Terminal` (
  `ComputerID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_TransactionFooter` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `TSC_VoidTransaction` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UDDProp` (
  `UDDPropID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UDDType` (
  `UDDTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UnitLarge` (
  `AddingFromBranch` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UnitRatio` (
  `AddingFromBranch` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UnitSmall` (
  `AddingFromBranch` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UpdateWebServiceDateTime` (
  `ShopID` INT NULL,
  `UpdateDate` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UserDefineData` (
  `UserDefineDataID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UserDefineDataGroup` (
  `UserDefineDataGroupID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UserDefineOption` (
  `UserDefineOptionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `UserDefineValue` (
  `HistoryGroupID` INT NULL,
  `MemberOrStaff` INT NULL,
  `MemberStaffID` INT NULL,
  `NumRecord` INT NULL,
  `OptionID` INT NULL,
  `UDDID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ValueDesign_APIResultCodeDescription` (
  `ValueDesign_APIResultCodeDescriptionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ValueDesign_CardNoDetail` (
  `CardNo` VARCHAR(50) NOT NULL DEFAULT '',
  `LastUseShopID` INT NULL,
  `MemberID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  `AlreadyExportToHQ` TINYINT NULL,
  PRIMARY KEY (`CardNo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ValueDesign_ComputerSetting` (
  `ComputerID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ComputerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ValueDesign_ConfigSetting` (
  `ValueDesign_ConfigSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ValueDesign_FunctionType` (
  `ValueDesign_FunctionTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `ValueDesign_LogInfo` (
  `ShopID` INT NOT NULL DEFAULT '0',
  `LogID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ShopID`, `LogID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VendorGroup` (
  `ShopID` INT NOT NULL DEFAULT '0',
  `VendorGroupID` INT NOT NULL DEFAULT '0',
  PRIMARY KEY (`ShopID`, `VendorGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Vendors` (
  `VendorID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`VendorID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Voucher_Header` (
  `IsVAT` TINYINT NULL,
  `VHShopID` INT NULL,
  `VoucherHeaderID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Voucher_SyncLogFront` (
  `InsertDateTime` DATETIME NULL,
  `LogUDID` VARCHAR(50) NULL,
  `NoSync` INT NULL,
  `ShopID` INT NULL,
  `SyncDateTime` DATETIME NULL,
  `SyncNote` TEXT NULL,
  `SyncStatus` INT NULL,
  `BrandID` INT NULL,
  `CardID` INT NULL,
  `ComputerID` INT NULL,
  `CustomerCode` VARCHAR(255) NULL,
  `CustomerName` VARCHAR(255) NULL,
  `LogType` INT NULL,
  `MemberID` INT NULL,
  `POSNote` VARCHAR(255) NULL,
  `ProcessStatus` INT NULL,
  `ReceiptAmount` DECIMAL(18,4) NULL,
  `ReceiptNo` VARCHAR(255) NULL,
  `SaleDate` DATE NULL,
  `SaleVoucherDiscount` DECIMAL(18,4) NULL,
  `SaleVoucherPrice` DECIMAL(18,4) NULL,
  `SaleVoucherVATType` INT NULL,
  `ShopCode` VARCHAR(255) NULL,
  `ShopName` VARCHAR(255) NULL,
  `StaffCode` VARCHAR(255) NULL,
  `StaffName` VARCHAR(255) NULL,
  `TranKey` VARCHAR(255) NULL,
  `TransactionID` INT NULL,
  `UseAmount` DECIMAL(18,4) NULL,
  `VShopID` INT NULL,
  `VoucherID` INT NULL,
  `VoucherSN` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Head quarters keeps the branches' e-voucher log rows as they were exported, with the brand.
CREATE TABLE IF NOT EXISTS `Voucher_SyncLog` LIKE `Voucher_SyncLogFront`;
ALTER TABLE `Voucher_SyncLog` ADD COLUMN IF NOT EXISTS `BrandName` VARCHAR(255) NULL;

CREATE TABLE IF NOT EXISTS `Voucher_VoucherNo` (
  `ActivateBy` INT NULL,
  `ActivateDate` DATETIME NULL,
  `ActivateStaffName` VARCHAR(255) NULL,
  `CancelBy` INT NULL,
  `CancelDate` DATETIME NULL,
  `CancelStaffName` VARCHAR(255) NULL,
  `CardID` INT NULL,
  `ComputerID` INT NULL,
  `CustomerCode` VARCHAR(255) NULL,
  `CustomerName` VARCHAR(255) NULL,
  `IsVAT` TINYINT NULL,
  `MemberID` INT NULL,
  `ReceiptAmount` DECIMAL(18,4) NULL,
  `ReceiptNo` VARCHAR(255) NULL,
  `ReserveDateTime` DATETIME NULL,
  `ReserveShopCode` VARCHAR(255) NULL,
  `ReserveShopName` VARCHAR(255) NULL,
  `ReserveStaffName` VARCHAR(255) NULL,
  `SaleBrandID` INT NULL,
  `SaleComputerID` INT NULL,
  `SaleDate` DATE NULL,
  `SaleDiscount` DECIMAL(18,4) NULL,
  `SalePrice` DECIMAL(18,4) NULL,
  `SaleReceiptAmount` DECIMAL(18,4) NULL,
  `SaleReceiptNo` VARCHAR(255) NULL,
  `SaleShopCode` VARCHAR(255) NULL,
  `SaleShopID` INT NULL,
  `SaleShopName` VARCHAR(255) NULL,
  `SaleTranKey` VARCHAR(255) NULL,
  `SaleTransactionID` INT NULL,
  `SaleVATType` INT NULL,
  `ShopCode` VARCHAR(255) NULL,
  `ShopID` INT NULL,
  `ShopName` VARCHAR(255) NULL,
  `TranKey` VARCHAR(255) NULL,
  `TransactionID` INT NULL,
  `UpdateBy` INT NULL,
  `UpdateDate` DATETIME NULL,
  `UpdateStaffName` VARCHAR(255) NULL,
  `UseAmount` DECIMAL(18,4) NULL,
  `UseBrandID` INT NULL,
  `UseBy` INT NULL,
  `UseDate` DATETIME NULL,
  `UseStaffName` VARCHAR(255) NULL,
  `VHShopID` INT NULL,
  `VoucherHeaderID` INT NULL,
  `VoucherID` INT NULL,
  `VoucherNote` VARCHAR(255) NULL,
  `VoucherSN` VARCHAR(255) NULL,
  `VoucherStatus` INT NULL,
  `VShopID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VoucherDetail` (
  `Activated` TINYINT NULL,
  `Deleted` TINYINT NULL,
  `ExpireDate` DATE NULL,
  `VoucherTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VoucherRange` (
  `VoucherTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `Vouchers` (
  `VoucherTypeID` INT NOT NULL DEFAULT '0',
  `VoucherID` INT NOT NULL DEFAULT '0',
  `ComputerID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`VoucherTypeID`, `VoucherID`, `ComputerID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_BatchDetail` (
  `MID` VARCHAR(50) NOT NULL DEFAULT '',
  `TID` VARCHAR(50) NOT NULL DEFAULT '',
  `BatchID` INT NOT NULL DEFAULT '0',
  `ShopID` INT NULL,
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`MID`, `TID`, `BatchID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_EarnPointByType` (
  `VSmart_EarnPointByTypeID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_Footer` (
  `VSmart_FooterID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_GenerateDataInfo` (
  `ProductLevelID` INT NOT NULL DEFAULT '0',
  `GenerateID` INT NOT NULL DEFAULT '0',
  `UpdateDate` DATETIME NULL,
  PRIMARY KEY (`ProductLevelID`, `GenerateID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_MappingPayment` (
  `VSmart_MappingPaymentID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_MerchantTerminalSetting` (
  `ComputerID` INT NULL,
  `ProductLevelID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_OrderDetail` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_OrderDiscountData` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_OrderMaster` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_OrderPaymentData` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_PayTypeNotCalculateLoyaltyPoint` (
  `VSmart_PayTypeNotCalculateLoyaltyPointID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_PromotionData` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_RedeemDetail` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_RedeemInfo` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_RedeemMaster` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_RedeemPointPaymentSetting` (
  `VSmart_RedeemPointPaymentSettingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_SlipAdInfo` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_SlipAdInfoDetail` (
  `POS_ComputerID` INT NULL,
  `POS_TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `VSmart_TenderTypeDiscountTypeMapping` (
  `VSmart_TenderTypeDiscountTypeMappingID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `WeeklyStockMaterial` (
  `ProductLevelID` INT NULL,
  `ShopID` INT NULL,
  KEY (`ShopID`, `ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `WelcomeImage` (
  `WelcomeImageID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS `WirelessOrderTransaction` (
  `ComputerID` INT NULL,
  `TransactionID` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;
