' Holds the program-wide settings and state that the rest of the code reads and writes directly:
' the database target, working directories, backup and export file names, folder and log codes,
' and the identity of the logged-in staff member. Every member is a public module field, so any
' caller can reassign it at any time. The centralize import threads read IPAddress, DBName,
' LoginRegionID, LoginComputerID, strManageDataDirectory, strCurrentDirectory and
' maxNoDayForBackupFile when each thread starts, so these must be set before imports begin.
Imports System.Collections.Generic
Imports pRoMiSeProgramProperty
Imports AMS.Profile

Module GlobalVariable

    Public programType As ProgramFor
    Public strCurrentDirectory As String
    ''' <summary>
    ''' Callers append folder names straight onto this value, as in strManageDataDirectory &amp;
    ''' FOLDER_SEND &amp; DirectorySeparatorChar, so it has to end with a directory separator.
    ''' </summary>
    Public strManageDataDirectory As String
    Public strWriteDataDirectory As String
    Public maxNoDayForBackupFile As Integer

    ''' <summary>
    ''' These defaults apply until reassigned, and each centralize import thread passes both values
    ''' to its own process object.
    ''' </summary>
    Public IPAddress As String = "localhost"
    Public DBName As String = "POS"
    ''' <summary>
    ''' Created once when the module initializes, so every caller shares this single instance.
    ''' </summary>
    Public manageDBUtil As New POSMySQL.POSControl.CDBUtil

    Public POSManageDataType As ManageDataTypeMode

    Public manageDataPropertyList As List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data)

    Public strPWD As String = "YOUR_DB_PASSWORD"
    Public strZipPWD As String = "YOUR_ZIP_PASSWORD"
    Public strMySQLEncodePassword As String = "YOUR_ENCODE_PASSWORD"
    Public strXMLFileName As String = "backupData.xml"
    Public strXMLSchemaFileName As String = "backupSchema.xsd"
    Public strExportXMLFileName As String = "ExportData.xml"
    Public strExportXMLSchemaFileName As String = "ExportSchema.xsd"

    Public strExportBatchXMLFileName As String = "ExportBatchData.xml"
    Public strExportBatchXMLSchemaFileName As String = "ExportBatchSchema.xml"

    Public AutoExportDataToHQIncludeSaleData As Boolean = True
    Public WriteSQLLogWhenImportData As Boolean = False


    Public Const XML_DATABASENODENAME As String = "FrontDataSetting"
    Public Const XML_MANAGEDATANODENAME As String = "ManageDataSetting"

    ''' <summary>
    ''' These folder names sit under strManageDataDirectory; the centralize import looks for zip
    ''' files in FOLDER_SEND.
    ''' </summary>
    Public Const FOLDER_SEND As String = "Send"
    Public Const FOLDER_RECEIVE As String = "Recv"
    Public Const FOLDER_BACKUP As String = "Backup"
    Public Const FOLDER_LOG As String = "Log"
    Public Const FOLDER_ERROR As String = "Error"
    Public Const FOLDER_REJECT As String = "Reject"
    Public Const FOLDER_COPYTOREGION As String = "ExportFileByRegion"
    Public Const FOLDER_TOEACHTERMINAL As String = "ExportFileEachTerminal"

    Public Const TRANSFERDATA_LOGFILENAME As String = "TransferDataLog"
    Public Const SQLSTATEMENT_LOGFILENAME As String = "SQLStatementLog"

    ''' <summary>
    ''' Centralize mode uses its own group codes, 5 and 6, rather than reusing 1 and 2.
    ''' </summary>
    Public Const LOG_GROUPTYPE_EXPORTDATA As Integer = 1
    Public Const LOG_GROUPTYPE_IMPORTDATA As Integer = 2
    Public Const LOG_GROUPTYPE_EXPORTDATA_CENTRALIZEMODE As Integer = 5
    Public Const LOG_GROUPTYPE_IMPORTDATA_CENTRALIZEMODE As Integer = 6

    Public Const LOG_RESULTCODE_EXPORTSUCCESS As Integer = 1
    Public Const LOG_RESULTCODE_IMPORTSUCCESS As Integer = 2
    Public Const LOG_RESULTCODE_VALIDATEDATASUCCESS As Integer = 3
    Public Const LOG_RESULTCODE_IMPORTERROR As Integer = 99

    Public Const EXTRADATATYPE_THAISMARTCARD As Integer = 1009


    Public Const BACKOFFICE_USEPRODUCTPRICEGROUP As Integer = 14

    ''' <summary>
    ''' These option identifiers are distinct integers, so a new option needs a value not already
    ''' used here.
    ''' </summary>
    Public Const MANAGEDATA_EXPORTSALEDATA_VIA_WEBSERVICE As Integer = 1
    Public Const MANAGEDATA_STOPIMPORTDATA_FROM_WEBSERVICE As Integer = 2
    Public Const MANAGEDATA_CALCULATEPOINTFROM_REWARDCALCULATEMEMBER_FOR_WEBSERVICE As Integer = 3
    Public Const MANAGEDATA_EXPORTIMPORTADDITIONALDATATYPE As Integer = 4
    Public Const MANAGEDATA_WRITEXMLFILEFORAUTOIMPORTDATA As Integer = 5
    Public Const MANAGEDATA_SKIPIMPORTINVENTORY_FROM_WEBSERVICE As Integer = 6
    Public Const MANAGEDATA_EXPORTONLYALREADYEXPORTTOHQ0_WEBSERVICE As Integer = 7

    Public Const EXPORTADDITIONAL_NONE As Integer = 0
    Public Const EXPORTADDITIONAL_FOR_MELVILOR As Integer = 1

    Public Const TABLEORDERTRANSACTION_FORIMPORT As String = "_ForImport"

#Region "Login Information"
    ''' <summary>
    ''' These fields have no initializer, so they stay 0 or Nothing until login code assigns them.
    ''' </summary>
    Public LoginComputerID As Integer
    Public LoginStaffFirstName As String
    Public LoginStaffLastName As String
    Public LoginStaffCode As String
    Public LoginShopID As Integer
    Public LoginRegionID As Integer

    ''' <summary>
    ''' These two start at 1 rather than 0, so they already hold a value before any login sets them.
    ''' </summary>
    Public LoginLangID As Integer = 1
    Public LoginStaffID As Integer = 1

#End Region

End Module
