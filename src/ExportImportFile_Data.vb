Imports System.IO
Imports System.Globalization

''' <summary>
''' A transfer zip file, named RRR_DataType_FromShopID_ToShopID_ExportDateTime[_FileNo].zip, where RRR is
''' the region as three digits.
''' </summary>
Public Class ExportImportFile_Data

    Public FileFullName As String
    Public FileName As String
    Public RegionID As Integer
    Public ExportDateTime As Date

    Private Const DATETIME_FORMAT As String = "yyyyMMddHHmmss"

    ''' <summary>
    ''' The bare file name, without folder and ".zip". fileNo above 0 is added at the end, to tell apart
    ''' files written with the same time; includeMilliSecond adds the milliseconds to the time.
    ''' </summary>
    Public Shared Function GenerateExportFileName(ByVal regionID As Integer, ByVal dataType As Integer, ByVal fromShopID As Integer, ByVal toShopID As Integer,
                                                  ByVal exportDateTime As Date, ByVal fileNo As Integer, ByVal includeMilliSecond As Boolean) As String
        Dim fileName As String = regionID.ToString("000") & "_" & dataType & "_" & fromShopID & "_" & toShopID & "_" &
                                 exportDateTime.ToString(If(includeMilliSecond, DATETIME_FORMAT & "fff", DATETIME_FORMAT), CultureInfo.InvariantCulture)
        If fileNo > 0 Then
            fileName &= "_" & fileNo
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' False for a name that is not a transfer zip file.
    ''' </summary>
    Public Shared Function ExtractRegionIDFromImportFile(ByVal fileName As String, ByRef regionID As Integer) As Boolean
        Dim fileData As ExportImportFile_Data = ParseFileName(fileName, 0)
        If fileData Is Nothing Then Return False
        regionID = fileData.RegionID
        Return True
    End Function

    ''' <summary>
    ''' The transfer zip files of the folder, less those of the excluded data types, sorted by their
    ''' export time, oldest first when isAscending.
    ''' </summary>
    Public Shared Function RetrieveListOfImportFileInDateTimeOrder(ByVal folderName As String, ByVal excludeDataTypeID() As Integer, ByVal isAscending As Boolean) As List(Of ExportImportFile_Data)
        Dim fileList As New List(Of ExportImportFile_Data)
        Dim dataType As Integer
        For Each filePath As String In Directory.GetFiles(folderName, "*.zip")
            Dim fileData As ExportImportFile_Data = ParseFileName(Path.GetFileName(filePath), dataType)
            If fileData IsNot Nothing AndAlso Array.IndexOf(excludeDataTypeID, dataType) < 0 Then
                fileData.FileFullName = filePath
                fileList.Add(fileData)
            End If
        Next
        fileList.Sort(Function(x, y) If(isAscending, 1, -1) * Date.Compare(x.ExportDateTime, y.ExportDateTime))
        Return fileList
    End Function

    Private Shared Function ParseFileName(ByVal fileName As String, ByRef dataType As Integer) As ExportImportFile_Data
        If Not fileName.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim part() As String = Path.GetFileNameWithoutExtension(fileName).Split("_"c)
        Dim regionID, fromShopID, toShopID As Integer
        Dim exportDateTime As Date
        If part.Length < 5 OrElse part(0).Length <> 3 OrElse Not Integer.TryParse(part(0), NumberStyles.None, CultureInfo.InvariantCulture, regionID) OrElse
                Not Integer.TryParse(part(1), dataType) OrElse Not Integer.TryParse(part(2), fromShopID) OrElse
                Not Integer.TryParse(part(3), toShopID) OrElse
                Not Date.TryParseExact(part(4), {DATETIME_FORMAT, DATETIME_FORMAT & "fff"}, CultureInfo.InvariantCulture, DateTimeStyles.None, exportDateTime) Then
            Return Nothing
        End If
        Return New ExportImportFile_Data With {.FileName = fileName, .RegionID = regionID, .ExportDateTime = exportDateTime}
    End Function

End Class
