''' <summary>
''' Modes and data-type IDs of the transfer. The data-type values are the DataTypeID numbers listed at
''' the top of TransferImportExportModule.vb, since they go into SQL and into the transfer logs.
''' </summary>
Public Module ManageDataMode

    Public Enum ManageDataTypeMode
        NormalMode
        AutoExportToHQ
        CentralizeMode
        DirectImportDataSetToHQ
        FromWebService
        SyncData
        SyncPickTransactionData
        TransferSyncDataBetweenDBMode
    End Enum

    Public Enum ProgramFor
        Branch
        HeadQuarter
    End Enum

    Public Enum ProgramCommandData
        SynchronizeData
    End Enum

    Public Enum MoveFileStatus
        NotMove
        MoveToBackup
        MoveToReject
    End Enum

    Public Enum ImportStatus
        IncorrectDatabaseName
        IncorrectDestinationShop
        IncorrectDestinationComputer
        IncorrectImportType
        UnZipFileFailed
        TryToImportAutoImportFileWithNormalImport
        ConnectionToDBNameFailed
    End Enum

    Public Enum ManageDataType
        AccessMember = 5
        StaffRolePermission = 6
        Document = 9
        OrderTransaction = 12
        AutoExportToHQ = -99
    End Enum

    Public Enum TransferDataNewOrModify
        NewData = 1
    End Enum

    Public Enum AccessMode
        Shop = 1
        ShopGroup = 2
    End Enum

    ''' <summary>
    ''' Sync types of SyncDataLogFront, as GenerateDataSetForSyncData reads them: 1 and 2 members, 3 reward
    ''' point history, 5 prepaid card history.
    ''' </summary>
    Public Enum SyncFrontDataType
        InsertData = 1
        UpdateData = 2
        InsertWhenModifyData = 3
        InsertPrepaidCardInfo = 5
    End Enum

    Public Enum ExportDataTypeForHq
        BranchRewardPoint = -89
        BranchPrepaid = -88
    End Enum

    Public Enum ManageDataEnum
        MemberInfo = 5
        PrepaidCardInfo = 7
        RewardPointInfo = 14
        MakePromotionPackage = 31
    End Enum

    ''' <summary>
    ''' Days before the last transfer date that an export starts from.
    ''' </summary>
    Public Enum ConfigLastTransferDataDateType
        RangeFrom = 3
    End Enum

    Public Enum NormalImportDataMode
        AllDataMode = -99
        DataFromAnotherShopInSystem = 12
    End Enum

    Public Enum ManageDataTransactionType
        ExportTransactionHistory = 21
    End Enum

    Public Enum TransferTypeMode
        TransferData_Vendor = 19
    End Enum

    Public Enum ExportTableType
        CouponSetFromBranch = 4
        SmartcardSet = 7
        MaterialCostData = 10
        ExportExchangeCurrncyRate = 30
    End Enum

End Module
